Imports System.Net.Sockets
Imports System.Threading
Imports Xunit
Imports IngenicoEFT.cIngenicoEFT

'through the stand-in for ECRUtilATL.dll and the terminal (stubs/ECRUtilATL)
Public Class cIngenicoEFTTests

    <Fact>
    Public Sub SaleAndRefundAreAuthorized()
        Dim objEFT As New cIngenicoEFT
        ' 12.34 is under ECRUtil's floor limit of 100000 pence (1000.00). It is therefore
        ' authorised with a random six-digit code, which is why only a non-empty code is checked.
        Dim objSale As cIngenicoEFTResult = objEFT.IngenicoEFTRequest(eNumIngenicoEFTOperation.eTransaction, 12.34D, 5, False, False)
        Assert.Equal(eNumIngenicoResult.eOK, objSale.m_eResult)
        Assert.Equal("Authorized", objSale.TransactionStatusOut)
        Assert.NotEqual(String.Empty, objSale.AuthorizationCodeOut)
        ' ECRUtil formats the sequence number with "00", so 5 gives "05".
        Assert.Equal("05", objSale.ReferenceOut)
        Assert.Equal(12.34D, objSale.TotalValue)

        'a sequence number over 99 starts again at 1
        Dim objRefund As cIngenicoEFTResult = objEFT.IngenicoEFTRequest(eNumIngenicoEFTOperation.eTransaction, 5D, 150, True, False)
        Assert.Equal(eNumIngenicoResult.eOK, objRefund.m_eResult)
        ' 150 comes back as sequence 1, shown as "01".
        Assert.Equal("01", objRefund.ReferenceOut)
        Assert.Equal(-5D, objRefund.TotalValue)
        ' ECRUtil's message counter is Shared and goes up on every successful call, so two calls
        ' never share a number.
        Assert.NotEqual(objSale.MessageNumberOut, objRefund.MessageNumberOut)
    End Sub

    <Fact>
    Public Sub TransactionErrorsAreAnswered()
        Dim objEFT As New cIngenicoEFT
        ' 1000.01 is 100001 pence, one over the floor limit. ECRUtil answers "not authorised",
        ' which this class turns into eError with "Declined".
        Dim objDeclined As cIngenicoEFTResult = objEFT.IngenicoEFTRequest(eNumIngenicoEFTOperation.eTransaction, 1000.01D, 1, False, False)
        Assert.Equal(eNumIngenicoResult.eError, objDeclined.m_eResult)
        Assert.Equal("Declined", objDeclined.ErrorText)

        ' ECRUtil refuses a zero amount with call result "3" before it advances its counter or
        ' prints anything.
        Dim objNoAmount As cIngenicoEFTResult = objEFT.IngenicoEFTRequest(eNumIngenicoEFTOperation.eTransaction, 0D, 1, False, False)
        Assert.Equal(eNumIngenicoResult.eError, objNoAmount.m_eResult)
        Assert.Equal(eNumCallResult.eBadRequestFormat, objNoAmount.m_eNumCallResult)
        Assert.Equal("Bad Request Format", objNoAmount.ErrorText)

        ' A raw operation value of 1 is expected to be refused as "Invalid Request". Only the
        ' error text is checked.
        Dim objInvalid As cIngenicoEFTResult = objEFT.IngenicoEFTRequest(CType(1, eNumIngenicoEFTOperation), 1D, 1, False, False)
        Assert.Equal("Invalid Request", objInvalid.ErrorText)
    End Sub

    <Fact>
    Public Sub ThreadedRequestAnswersTheTransaction()
        Dim objResult As cIngenicoEFTResult = New cIngenicoEFT().IngenicoEFTRequestThreaded(eNumIngenicoEFTOperation.eTransaction, 2.5D, 7, False, False)
        Assert.Equal(eNumIngenicoResult.eOK, objResult.m_eResult)
        Assert.Equal("Authorized", objResult.TransactionStatusOut)
        ' The threaded call is expected to give the same answer as the direct one: sequence 7
        ' gives "07".
        Assert.Equal("07", objResult.ReferenceOut)
    End Sub

    <Fact>
    Public Sub CloseAnswersAHungThreadedRequestOnItsOwn()
        Dim objEFT As New cIngenicoEFT
        Dim objFirst As cIngenicoEFTResult = objEFT.IngenicoEFTRequestThreaded(eNumIngenicoEFTOperation.eTransaction, 2.5D, 7, False, False)
        'a print server that takes the receipt and never acknowledges it holds the terminal
        Dim objListener As New TcpListener(Net.IPAddress.Loopback, 5187)
        ' The listener is started but never accepts. Connections still complete through the listen
        ' backlog, so the terminal's send succeeds and its read then waits for an acknowledgement
        ' that never comes.
        objListener.Start()
        Try
            ' Runs on a task so that this thread stays free to call Close while the request is
            ' held.
            Dim objHung As Task(Of cIngenicoEFTResult) = Task.Run(Function() objEFT.IngenicoEFTRequestThreaded(eNumIngenicoEFTOperation.eTransaction, 3D, 8, False, True))
            ' Gives the request time to reach the receipt print where it blocks.
            Thread.Sleep(1000)
            objEFT.Close()
            ' Close is expected to make the held request return eError without waiting for the
            ' terminal to finish.
            Assert.Equal(eNumIngenicoResult.eError, objHung.Result.m_eResult)
            Assert.NotSame(objFirst, objHung.Result)
        Finally
            ' Frees port 5187 for the other tests even when an assertion fails.
            objListener.Stop()
        End Try
        ' The first result, taken before Close, must still read eOK.
        Assert.Equal(eNumIngenicoResult.eOK, objFirst.m_eResult)
    End Sub

    <Fact>
    Public Sub SendDateTimeSetsTheTerminalClock()
        Dim objEFT As New cIngenicoEFT
        Dim objResult As cIngenicoEFTResult = objEFT.SendDateTime()
        Assert.Equal(eNumIngenicoResult.eOK, objResult.m_eResult)
        Assert.Equal("OK", objResult.ErrorText)
        Dim objSale As cIngenicoEFTResult = objEFT.IngenicoEFTRequest(eNumIngenicoEFTOperation.eTransaction, 1D, 1, False, False)
        ' ECRUtil dates transactions with the current time plus the offset set by SendDateTime.
        ' Left unset, that date reads 01/01/2000, so today's date proves the clock was sent.
        Assert.StartsWith(DateTime.Now.ToString("dd/MM/yyyy"), objSale.DateTimeOut)
    End Sub

    <Fact>
    Public Sub GetStatusAnswersOK()
        ' ECRUtil's GetStatus always answers "0".
        Assert.Equal("OK", New cIngenicoEFT().GetStatus().Status)
    End Sub

    <Fact>
    Public Sub ReceiptIsPrintedOnThePrintServer()
        Dim objCatcher As New cPrintServerTests.cPrintCatcher
        Dim objEFT As New cIngenicoEFT
        Assert.False(objCatcher.m_objServer.StartServer().m_bError)
        Try
            ' The flag this sets in ECRUtil is Shared, so every later transaction in the process
            ' also prints a receipt.
            Assert.Equal(eNumIngenicoResult.eOK, objEFT.EnableReceiptPrinting().m_eResult)
            objEFT.IngenicoEFTRequest(eNumIngenicoEFTOperation.eTransaction, 3D, 2, False, False)
            Assert.True(objCatcher.WaitForPrint())
        Finally
            objCatcher.m_objServer.StopServer()
        End Try

        Dim objType As cPrintOutPut = objCatcher.m_arrLines(0)
        Assert.Equal("SALE", objType.m_szText)
        Assert.True(objType.m_bBold)
        Dim objStatus As cPrintOutPut = objCatcher.m_arrLines(2)
        Assert.Equal("AUTHORISED", objStatus.m_szText)
        Assert.True(objStatus.m_bDblWidth)
    End Sub

End Class
