Imports System.Threading
Imports IngenicoEFT.cIngenicoEFT

'A small point-of-sale program: takes a card payment of the amount given, or a refund
Module Program

    ''' <summary>
    ''' Declared WithEvents so that the Handles clause on OnPrint receives this server's print
    ''' events. Main owns the server: it starts it, and it stops it at the end.
    ''' </summary>
    Private WithEvents m_objPrintServer As New cIngenicoPrintServer
    ''' <summary>
    ''' Starts unsignalled. OnPrint sets it, and Main waits on it so that a receipt arriving after
    ''' the transaction still gets written to the console before the server stops.
    ''' </summary>
    Private m_objPrinted As New ManualResetEvent(False)

    ''' <summary>
    ''' Returns 1 only for bad usage. A declined or failed transaction still returns 0; its outcome
    ''' appears only in the console output.
    ''' </summary>
    Function Main(ByVal arrArgs() As String) As Integer
        Dim dAmount As Decimal
        ' OrElse short-circuits, so arrArgs(0) is never read when no arguments were given.
        ' TryParse uses the current culture, so "12.34" parses where the decimal separator is a
        ' dot.
        If arrArgs.Length = 0 OrElse Decimal.TryParse(arrArgs(0), dAmount) = False Then
            Console.WriteLine("usage: example AMOUNT [refund]")
            Return 1
        End If
        ' The comparison is case-sensitive under the default binary compare, so only "refund"
        ' exactly makes a refund. Any other second argument gives a sale.
        Dim bRefund As Boolean = arrArgs.Length > 1 AndAlso arrArgs(1) = "refund"

        ' A start failure is only reported. The program carries on with the transaction, and the
        ' later wait simply runs out.
        Dim objStart As cIngenicoPrintServer.cStartServerResult = m_objPrintServer.StartServer()
        If objStart.m_bError Then
            Console.WriteLine("Print server: " & objStart.m_szError)
        End If
        m_objPrintServer.TERMINAL_ADDRESS = "127.0.0.1"
        m_objPrintServer.CheckPPP()

        Dim objEFT As New cIngenicoEFT
        Dim objDateTime As cIngenicoEFTResult = objEFT.SendDateTime()
        Console.WriteLine("Date and time: " & objDateTime.m_eResult.ToString & " " & objDateTime.ErrorText)
        Console.WriteLine("Status: " & objEFT.GetStatus().Status)

        Dim objResult As cIngenicoEFTResult = objEFT.IngenicoEFTRequest(eNumIngenicoEFTOperation.eTransaction, dAmount, 1, bRefund, True)
        Console.WriteLine("Result: " & objResult.m_eResult.ToString & " " & objResult.ErrorText)
        Console.WriteLine("Status: " & objResult.TransactionStatusOut)
        Console.WriteLine("Authorisation code: " & objResult.AuthorizationCodeOut)
        Console.WriteLine("Reference: " & objResult.ReferenceOut)
        Console.WriteLine("Message number: " & objResult.MessageNumberOut)
        Console.WriteLine("Date and time: " & objResult.DateTimeOut)
        ' The tests show a refund's total coming back negative: a refund of 5 prints "-5.00".
        Console.WriteLine("Total: " & objResult.TotalValue.ToString("0.00"))

        ' Waits only when the call succeeded. The 5-second timeout keeps the program from hanging
        ' when no receipt ever arrives, and the wait result is ignored.
        If objResult.m_eNumCallResult = eNumCallResult.eOK Then
            m_objPrinted.WaitOne(5000)
        End If
        m_objPrintServer.StopServer()
        Return 0
    End Function

    Private Sub OnPrint(ByVal sender As Object, ByVal e As cIngenicoPrintServer.IngenicoPrintServerEventArgs) Handles m_objPrintServer.OnPrint
        For Each objLine As cPrintOutPut In e.PrintLines
            ' PadRight(24) pads shorter text but never truncates longer text. For example, "AB"
            ' right-justified prints "AB" followed by 22 spaces, then " eRight".
            Console.WriteLine("Receipt: " & objLine.m_szText.PadRight(24) & _
                If(objLine.m_bBold, " bold", "") & If(objLine.m_bDblWidth, " double-width", "") & _
                If(objLine.m_bDblHeight, " double-height", "") & " " & objLine.m_eJustify.ToString)
        Next
        ' Set after the whole batch. A ManualResetEvent stays set, so Main's single wait ends at
        ' the first batch.
        m_objPrinted.Set()
    End Sub

End Module
