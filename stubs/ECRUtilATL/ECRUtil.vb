'STAND-IN for the terminal maker's COM library ECRUtilATL.dll and the card terminal behind it,
'which can't be had here. One terminal for the whole process: its clock, its receipt setting
'and its message counter are Shared. Each call answers its result as the number of an
'eNumCallResult ("0" is OK). Receipts are printed to the print server on 127.0.0.1:5187.
Imports System.IO
Imports System.Net.Sockets
Imports System.Text

Public Class ECRUtil

    Private Const CALL_OK As String = "0"
    Private Const CALL_BAD_REQUEST_FORMAT As String = "3"
    Private Const STATUS_AUTHORIZED As String = "0"
    Private Const STATUS_NOT_AUTHORIZED As String = "1"
    Private Const FLOOR_LIMIT_PENCE As Long = 100000
    Private Const PRINT_SERVER_ADDRESS As String = "127.0.0.1"
    Private Const PRINT_SERVER_PORT As Integer = 5187
    Private Const PROTOCOL_VERSION As Short = 256
    Private Const PRINT_REQUEST As Byte = 4
    Private Const ACK_SIZE As Integer = 15

    'a terminal whose clock was never set starts at 01/01/2000
    Private Shared m_tsClockOffset As TimeSpan = New DateTime(2000, 1, 1) - DateTime.Now
    Private Shared m_bPrintReceipts As Boolean = False
    Private Shared m_iMessageNumber As Integer = 0
    Private Shared m_objRandom As New Random

    Public Function DoTransaction(ByVal lAmount As Long, ByVal iTransType As Integer, ByVal lSeqNo As Long, _
                        ByRef szAcquirerMerchantIDOut As String, ByRef szMerchantAddress1Out As String, _
                        ByRef szMerchantAddress2Out As String, ByRef szMerchantNameOut As String, _
                        ByRef szAcquirerResponseCodeOut As String, ByRef szAuthorizationCodeOut As String, _
                        ByRef szCardSchemeNameOut As String, ByRef szCurrencyOut As String, _
                        ByRef szDateTimeOut As String, ByRef szEntryMethodOut As String, _
                        ByRef szExpiryDateOut As String, ByRef szGemsReceiptIDOut As String, _
                        ByRef szMessageNumberOut As String, ByRef szPANOut As String, _
                        ByRef szReceiptNumberOut As String, ByRef szReferenceOut As String, _
                        ByRef szTransactionStatusOut As String) As String
        If lAmount = 0 Then
            Return CALL_BAD_REQUEST_FORMAT
        End If

        If Math.Abs(lAmount) > FLOOR_LIMIT_PENCE Then
            szTransactionStatusOut = STATUS_NOT_AUTHORIZED
        Else
            szTransactionStatusOut = STATUS_AUTHORIZED
            szAuthorizationCodeOut = m_objRandom.Next(100000, 1000000).ToString
        End If
        m_iMessageNumber += 1
        szMessageNumberOut = m_iMessageNumber.ToString
        szReferenceOut = lSeqNo.ToString("00")
        szDateTimeOut = (DateTime.Now + m_tsClockOffset).ToString("dd/MM/yyyy HH:mm:ss")

        If m_bPrintReceipts = True Then
            PrintLine(Chr(27) & "T" & If(iTransType = 1, "REFUND", "SALE"))
            PrintLine("AMOUNT " & (lAmount / 100).ToString("0.00"))
            PrintLine(Chr(14) & If(szTransactionStatusOut = STATUS_AUTHORIZED, "AUTHORISED", "DECLINED"))
            PrintLine("AUTH CODE " & szAuthorizationCodeOut)
        End If
        Return CALL_OK
    End Function

    Public Function SendDateTime(ByVal iYear As Integer, ByVal iMonth As Integer, ByVal iDay As Integer, _
                        ByVal iHour As Integer, ByVal iMinute As Integer, ByVal iSecond As Integer, _
                        ByRef iPacketStatus As Int16) As String
        m_tsClockOffset = New DateTime(2000 + iYear, iMonth, iDay, iHour, iMinute, iSecond) - DateTime.Now
        iPacketStatus = 0
        Return CALL_OK
    End Function

    Public Function EnableReceiptPrinting() As String
        m_bPrintReceipts = True
        Return CALL_OK
    End Function

    Public Function GetStatus() As String
        Return CALL_OK
    End Function

    'one print request a connection: size, version, message type 4, TLV tag and length, the line
    Private Sub PrintLine(ByVal szLine As String)
        Dim bLine As Byte() = Encoding.Latin1.GetBytes(szLine & vbLf)
        Dim bAck(0 To ACK_SIZE - 1) As Byte
        Dim objMessage As New MemoryStream
        Dim objWriter As New BinaryWriter(objMessage)

        objWriter.Write(4 + bLine.Length)
        objWriter.Write(PROTOCOL_VERSION)
        objWriter.Write(PRINT_REQUEST)
        objWriter.Write(CShort(0))
        objWriter.Write(CShort(bLine.Length))
        objWriter.Write(bLine)
        Try
            Using objClient As New TcpClient(PRINT_SERVER_ADDRESS, PRINT_SERVER_PORT)
                objClient.Client.Send(objMessage.ToArray)
                objClient.ReceiveTimeout = 5000
                objClient.GetStream.ReadExactly(bAck, 0, ACK_SIZE)
            End Using
        Catch ex As SocketException
            'nothing listens on the print server: the receipt is left unprinted
        End Try
    End Sub

End Class
