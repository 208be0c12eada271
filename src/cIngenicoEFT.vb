Imports System.Threading
Imports System.Net.Sockets
Imports System.Runtime.InteropServices

''' <summary>
''' Drives a payment terminal through the ECRUtilATL.ECRUtil COM object, and receives the receipt
''' text that the terminal sends back over TCP. Sales and refunds start at IngenicoEFTRequest or
''' IngenicoEFTRequestThreaded. These may first re-enable receipt printing, then store the amount,
''' sequence number and transaction type in instance fields, and then run DoTransaction.
''' DoTransaction passes those fields to the COM object and turns its codes into a
''' cIngenicoEFTResult. DiagRequest, DiagResultText and StatusText turn numeric codes into the text
''' placed in results. The nested cIngenicoPrintServer runs its own thread, which accepts one
''' connection per receipt line, parses and acknowledges it, and raises OnPrint with batches of
''' cPrintOutPut lines; it can also run a thread that pings TERMINAL_ADDRESS and resets a device and
''' service when the ping fails.
''' </summary>
Public Class cIngenicoEFT

#Region "Classes"
    ''' <summary>
    ''' Carries the text that GetStatus takes from DiagRequest's ErrorText; Status returns
    ''' String.Empty instead of Nothing, so callers can use it without a null check.
    ''' </summary>
    Public Class cIngenicoStatusResult
        Public Property Status() As String
            Get
                If m_szStatus Is Nothing Then
                    Return String.Empty
                Else
                    Return m_szStatus
                End If
            End Get
            Set(ByVal Value As String)
                m_szStatus = Value
            End Set
        End Property

        Private m_szStatus As String
    End Class

    ''' <summary>
    ''' Result of every terminal call. Each string property returns String.Empty when its field is
    ''' Nothing, so code such as the IndexOf on ErrorText in the request methods needs no null
    ''' check. The Out properties are filled by DoTransaction through the COM call's arguments.
    ''' </summary>
    Public Class cIngenicoEFTResult

        ''' <summary>
        ''' Public field with no initializer, so a freshly created result already holds eOK (value
        ''' 0) until some path sets eError.
        ''' </summary>
        Public m_eResult As eNumIngenicoResult
        Private m_szError As String


        Private m_dValue As Decimal
        Private m_szAcquirerMerchantIDOut As String
        Private m_szMerchantAddress1Out As String
        Private m_szMerchantAddress2Out As String
        Private m_szMerchantNameOut As String
        Private m_szAcquirerResponseCodeOut As String
        Private m_szAuthorizationCodeOut As String
        Private m_szCardSchemeNameOut As String
        Private m_szCurrencyOut As String
        Private m_szDateTimeOut As String
        Private m_szEntryMethodOut As String
        Private m_szExpiryDateOut As String
        Private m_szGemsReceiptIDOut As String
        Private m_szMessageNumberOut As String
        Private m_szPANOut As String
        Private m_szReceiptNumberOut As String
        Private m_szReferenceOut As String
        Private m_szTransactionStatusOut As String

        ''' <summary>
        ''' Set only by DoTransaction, to the raw code returned by the COM DoTransaction; other
        ''' paths leave it at eOK.
        ''' </summary>
        Public m_eNumCallResult As eNumCallResult

        Public Property AcquirerMerchantIDOut() As String
            Get
                If m_szAcquirerMerchantIDOut Is Nothing Then
                    Return String.Empty
                Else
                    Return m_szAcquirerMerchantIDOut
                End If
            End Get
            Set(ByVal Value As String)
                m_szAcquirerMerchantIDOut = Value
            End Set
        End Property

        Public Property MerchantAddress1Out() As String
            Get
                If m_szMerchantAddress1Out Is Nothing Then
                    Return String.Empty
                Else
                    Return m_szMerchantAddress1Out
                End If
            End Get
            Set(ByVal Value As String)
                m_szMerchantAddress1Out = Value
            End Set
        End Property

        Public Property MerchantAddress2Out() As String
            Get
                If m_szMerchantAddress2Out Is Nothing Then
                    Return String.Empty
                Else
                    Return m_szMerchantAddress2Out
                End If
            End Get
            Set(ByVal Value As String)
                m_szMerchantAddress2Out = Value
            End Set
        End Property

        Public Property MerchantNameOut() As String
            Get
                If m_szMerchantNameOut Is Nothing Then
                    Return String.Empty
                Else
                    Return m_szMerchantNameOut
                End If
            End Get
            Set(ByVal Value As String)
                m_szMerchantNameOut = Value
            End Set
        End Property

        Public Property AcquirerResponseCodeOut() As String
            Get
                If m_szAcquirerResponseCodeOut Is Nothing Then
                    Return String.Empty
                Else
                    Return m_szAcquirerResponseCodeOut
                End If
            End Get
            Set(ByVal Value As String)
                m_szAcquirerResponseCodeOut = Value
            End Set
        End Property

        Public Property AuthorizationCodeOut() As String
            Get
                If m_szAuthorizationCodeOut Is Nothing Then
                    Return String.Empty
                Else
                    Return m_szAuthorizationCodeOut
                End If
            End Get
            Set(ByVal Value As String)
                m_szAuthorizationCodeOut = Value
            End Set
        End Property

        Public Property CardSchemeNameOut() As String
            Get
                If m_szCardSchemeNameOut Is Nothing Then
                    Return String.Empty
                Else
                    Return m_szCardSchemeNameOut
                End If
            End Get
            Set(ByVal Value As String)
                m_szCardSchemeNameOut = Value
            End Set
        End Property

        Public Property CurrencyOut() As String
            Get
                If m_szCurrencyOut Is Nothing Then
                    Return String.Empty
                Else
                    Return m_szCurrencyOut
                End If
            End Get
            Set(ByVal Value As String)
                m_szCurrencyOut = Value
            End Set
        End Property

        Public Property DateTimeOut() As String
            Get
                If m_szDateTimeOut Is Nothing Then
                    Return String.Empty
                Else
                    Return m_szDateTimeOut
                End If
            End Get
            Set(ByVal Value As String)
                m_szDateTimeOut = Value
            End Set
        End Property

        Public Property EntryMethodOut() As String
            Get
                If m_szEntryMethodOut Is Nothing Then
                    Return String.Empty
                Else
                    Return m_szEntryMethodOut
                End If
            End Get
            Set(ByVal Value As String)
                m_szEntryMethodOut = Value
            End Set
        End Property

        Public Property ExpiryDateOut() As String
            Get
                If m_szExpiryDateOut Is Nothing Then
                    Return String.Empty
                Else
                    Return m_szExpiryDateOut
                End If
            End Get
            Set(ByVal Value As String)
                m_szExpiryDateOut = Value
            End Set
        End Property

        Public Property GemsReceiptIDOut() As String
            Get
                If m_szGemsReceiptIDOut Is Nothing Then
                    Return String.Empty
                Else
                    Return m_szGemsReceiptIDOut
                End If
            End Get
            Set(ByVal Value As String)
                m_szGemsReceiptIDOut = Value
            End Set
        End Property

        Public Property MessageNumberOut() As String
            Get
                If m_szMessageNumberOut Is Nothing Then
                    Return String.Empty
                Else
                    Return m_szMessageNumberOut
                End If
            End Get
            Set(ByVal Value As String)
                m_szMessageNumberOut = Value
            End Set
        End Property

        Public Property PANOut() As String
            Get
                If m_szPANOut Is Nothing Then
                    Return String.Empty
                Else
                    Return m_szPANOut
                End If
            End Get
            Set(ByVal Value As String)
                m_szPANOut = Value
            End Set
        End Property

        Public Property ReceiptNumberOut() As String
            Get
                If m_szReceiptNumberOut Is Nothing Then
                    Return String.Empty
                Else
                    Return m_szReceiptNumberOut
                End If
            End Get
            Set(ByVal Value As String)
                m_szReceiptNumberOut = Value
            End Set
        End Property

        Public Property ReferenceOut() As String
            Get
                If m_szReferenceOut Is Nothing Then
                    Return String.Empty
                Else
                    Return m_szReferenceOut
                End If
            End Get
            Set(ByVal Value As String)
                m_szReferenceOut = Value
            End Set
        End Property

        Public Property TransactionStatusOut() As String
            Get
                If m_szTransactionStatusOut Is Nothing Then
                    Return String.Empty
                Else
                    Return m_szTransactionStatusOut
                End If
            End Get
            Set(ByVal Value As String)
                m_szTransactionStatusOut = Value
            End Set
        End Property

        ''' <summary>
        ''' Holds the signed amount DoTransaction used, so a refund of 10.00 is reported as -10.00;
        ''' it stays 0 when the call fails.
        ''' </summary>
        Public Property TotalValue() As Decimal
            Get
                Return m_dValue
            End Get
            Set(ByVal Value As Decimal)
                m_dValue = Value
            End Set
        End Property

        Public Property ErrorText() As String
            Get
                If m_szError Is Nothing Then
                    Return String.Empty
                Else
                    Return m_szError
                End If
            End Get
            Set(ByVal Value As String)
                m_szError = Value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' One receipt line after PrintThread has removed the control bytes, with the formatting those
    ''' bytes requested.
    ''' </summary>
    Public Class cPrintOutPut
        Public Enum enumjustify
            eNone = 0
            eLeft = 1
            eRight = 2
            eCentre = 3
        End Enum

        Public m_szText As String = String.Empty
        Public m_bBold As Boolean
        Public m_bDblWidth As Boolean
        Public m_bDblHeight As Boolean
        ''' <summary>
        ''' Left is the default; PrintThread changes it only when an escape sequence with byte 97
        ''' arrives.
        ''' </summary>
        Public m_eJustify As enumjustify = enumjustify.eLeft
    End Class

    ''' <summary>
    ''' TCP server for receipt lines. StartServer opens the listener and starts PrintThread.
    ''' PrintThread accepts, parses and acknowledges one message per connection and collects lines.
    ''' WaitForPending flushes the collected lines through OnPrint once no new connection arrives in
    ''' time. StopServer tears all of this down. OnPrint is raised on the print thread, not on the
    ''' caller's thread.
    ''' </summary>
    Public Class cIngenicoPrintServer
        Public Event OnPrint(ByVal sender As Object, ByVal e As IngenicoPrintServerEventArgs)

#Region " IngenicoPrintServerEventArgs subclass "
        ''' <summary>
        ''' Carries one batch of lines to OnPrint handlers; the list holds cPrintOutPut objects.
        ''' </summary>
        Public Class IngenicoPrintServerEventArgs

            Inherits System.EventArgs
            Private m_arrPrintLines As ArrayList

            ''' <summary>
            ''' WaitForPending passes in a shallow clone and then clears its own list, so a handler
            ''' may keep this list after the event returns.
            ''' </summary>
            Public ReadOnly Property PrintLines() As ArrayList
                Get
                    Return m_arrPrintLines
                End Get
            End Property

            Public Sub New(ByVal arrPrintLines As ArrayList)
                m_arrPrintLines = arrPrintLines
            End Sub

        End Class
#End Region

        ''' <summary>
        ''' Non-Nothing while the server runs; StartServer refuses a second start until StopServer
        ''' sets it back to Nothing.
        ''' </summary>
        Private m_objPrintThread As Thread = Nothing
        Private m_objConnectionThread As Thread = Nothing
        ''' <summary>
        ''' Loop flag for PrintThread; PrintThread sets it True when it starts and StopServer sets
        ''' it False.
        ''' </summary>
        Private m_bThreadRunning As Boolean = False
        ''' <summary>
        ''' Lines collected since the last flush; only PrintThread and WaitForPending, which runs on
        ''' that thread, read or change it.
        ''' </summary>
        Private m_arrPrintLines As New ArrayList
        Private m_objServerSocket As TcpListener
        Private m_objCurrentClient As TcpClient

        ''' <summary>
        ''' Message layout assumed by the parser: a 4-byte size, a 2-byte version and a 1-byte type,
        ''' so TLV data begins at 4+2+1 = 7 (PROTOCOL_BEGIN_DATA_TLV). PROTOCOL_HEADER_SIZE (6)
        ''' counts only the size and version bytes, and it is also the offset of the type byte.
        ''' </summary>
        Public PROTOCOL_MESSAGE_SIZE As Byte = 4
        Public PROTOCOL_VERSION_SIZE As Byte = 2
        Public PROTOCOL_MSG_TYPE_SIZE As Byte = 1
        Public PROTOCOL_TLV_TAG_SIZE As Byte = 2
        Public PROTOCOL_TLV_LENGTH_SIZE As Byte = 2
        Public PROTOCOL_HEADER_SIZE As Byte = 6
        Public PROTOCOL_BEGIN_DATA_TLV As Byte = 7
        ''' <summary>
        ''' Compared with the byte at offset 6, which is the type byte, not the first TLV tag.
        ''' </summary>
        Public DO_PRINTREQUEST_TAG As Integer = 4
        ''' <summary>
        ''' Highest version ParseHeader accepts; a larger Int16 in the version bytes makes it return
        ''' -1.
        ''' </summary>
        Public PROTOCOL_VERSION As Integer = 256
        ''' <summary>
        ''' Address pinged by CheckPPP and MonitorPPP to decide whether the link is up.
        ''' </summary>
        Public TERMINAL_ADDRESS As String = "1.1.1.2"
        ''' <summary>
        ''' Loop flag for MonitorPPP; StartMonitorPPP sets it and StopMonitorPPP clears it, and the
        ''' thread stops only after its current pass.
        ''' </summary>
        Private m_bMonitorPPPRunning As Boolean = False
        Private m_objPPPMonitorThread As Thread = Nothing

#Region " Result class "
        Public Class cStartServerResult
            Public m_bError As Boolean
            Public m_szError As String = String.Empty
        End Class
#End Region

        ''' <summary>
        ''' Opens the listener before starting the thread, so PrintThread never runs without a
        ''' socket. On failure the result carries the exception message and m_objPrintThread stays
        ''' Nothing, so the call can be tried again.
        ''' </summary>
        Public Function StartServer() As cStartServerResult

            Dim objResult As New cStartServerResult
            If m_objPrintThread Is Nothing Then
                Try
                    ' Listens on every local interface, port 5187, with a backlog of 10 pending
                    ' connections.
                    m_objServerSocket = New TcpListener(System.Net.IPAddress.Any, 5187)
                    m_objServerSocket.Start(10)
                Catch ex As Exception
                    m_bThreadRunning = False
                    objResult.m_bError = True
                    objResult.m_szError = ex.Message
                    m_objServerSocket = Nothing
                    Return objResult
                End Try
                m_objPrintThread = New Thread(AddressOf PrintThread)
                m_objPrintThread.Name = "Ingenico Print Thread"
                m_objPrintThread.Start()
                objResult.m_bError = False
                objResult.m_szError = String.Empty
                Return objResult

            Else
                ' m_objPrintThread is only cleared by StopServer, so a second call without a stop
                ' always lands here.
                objResult.m_bError = True
                objResult.m_szError = "Server Already Running"
                Return objResult
            End If
        End Function

        ''' <summary>
        ''' Returns the message size from the first 4 bytes, or -1 when the version in bytes 4 and 5
        ''' is above PROTOCOL_VERSION. Data must hold at least 6 bytes; TLVFieldUnpack checks that
        ''' before calling.
        ''' </summary>
        Private Function ParseHeader(ByVal Data() As Byte) As Integer
            ' the format

            Dim iPosn As Integer = 0
            Dim iMessageSize As Integer = 0
            Dim iProtocolVersion As Int16 = 0
            Dim bMessageSize As Byte()
            Dim bProtocolVersion As Byte()
            bMessageSize = New Byte(0 To PROTOCOL_MESSAGE_SIZE - 1) {}   '0 to PROTOCOL_MESSAGE_SIZE-1
            bProtocolVersion = New Byte(0 To PROTOCOL_VERSION_SIZE - 1) {}  '0 to PROTOCOL_VERSION_SIZE-1

            ' This Array.Copy overload copies from index 0, so it takes bytes 0 to 3 as the size.
            Array.Copy(Data, bMessageSize, PROTOCOL_MESSAGE_SIZE)
            iPosn += PROTOCOL_MESSAGE_SIZE
            Array.Copy(Data, iPosn, bProtocolVersion, 0, PROTOCOL_VERSION_SIZE)

            ' BitConverter reads in the machine's byte order, so on little-endian hardware the
            ' bytes 0,1 give 256.
            iProtocolVersion = BitConverter.ToInt16(bProtocolVersion, 0)
            If iProtocolVersion > PROTOCOL_VERSION Then
                'wrong PED protocol version 
                Return -1
            Else
                'it's PED protocol version -- process it
                iMessageSize = BitConverter.ToInt32(bMessageSize, 0)
                Return iMessageSize
            End If
        End Function

        ''' <summary>
        ''' Returns the data of the single TLV in a print message, or sourceBuf unchanged when the
        ''' message does not fit the expected layout. The returned array is always avail long: the
        ''' data sits at the start and the rest stays zero, and PrintThread later turns those zeros
        ''' into spaces and trims them off.
        ''' </summary>
        Private Function TLVFieldUnpack(ByVal sourceBuf() As Byte, ByVal avail As Integer) As Byte()
            Dim iPosn As Integer
            Dim iMessageSize As Integer
            Dim bTag(0 To 1) As Byte, bLength(0 To 1) As Byte
            Dim bRespData As Byte()
            Dim iBytesLeft As Integer

            ' Sized to the whole message and zero-filled, so copying avail - iPosn bytes below
            ' always fits.
            ReDim bRespData(0 To avail - 1)

            ' Fewer than 6 bytes cannot hold size and version; the raw bytes go back and are
            ' printed as they are.
            If avail < PROTOCOL_HEADER_SIZE Then
                'preserve the whole message received so far in the buffer
                Return sourceBuf
            End If

            iMessageSize = ParseHeader(sourceBuf)

            ' The whole message must have arrived in one read. For example, a size field of 20
            ' requires avail = 7 + 20 = 27; a short or long read returns the raw buffer. A -1 from
            ' ParseHeader requires avail = 6, which the check above has already ruled out.
            If ((avail <> PROTOCOL_BEGIN_DATA_TLV + iMessageSize)) Then

                Return sourceBuf
            End If

            ' Currently there is only one TLV in a Ingenico Print message so we expect just one TLV to come in. The user needs to 
            'write own code to handle multiple TLVs
            If sourceBuf(PROTOCOL_HEADER_SIZE) = DO_PRINTREQUEST_TAG Then
                ' ONe TLV should exist, So if length of message is reported as less than a TLV, there is a problem
                If iMessageSize < PROTOCOL_TLV_TAG_SIZE + PROTOCOL_TLV_LENGTH_SIZE Then
                    Return sourceBuf
                End If
            Else
                Return sourceBuf
            End If
            ' Although written as a loop, it runs at most once because of the Exit Do below, which
            ' matches the single TLV handled here.
            iPosn = PROTOCOL_BEGIN_DATA_TLV
            iBytesLeft = iMessageSize
            Do While iBytesLeft >= PROTOCOL_TLV_TAG_SIZE + PROTOCOL_TLV_LENGTH_SIZE
                Array.Copy(sourceBuf, iPosn, bTag, 0, PROTOCOL_TLV_TAG_SIZE)
                iPosn += PROTOCOL_TLV_TAG_SIZE
                Array.Copy(sourceBuf, iPosn, bLength, 0, PROTOCOL_TLV_LENGTH_SIZE)
                iPosn += PROTOCOL_TLV_LENGTH_SIZE
                iBytesLeft -= (PROTOCOL_TLV_TAG_SIZE + PROTOCOL_TLV_LENGTH_SIZE)

                ' The length value only decides whether to copy. The copy takes every byte after
                ' the tag and length, so with avail = 27 it moves 27 - 11 = 16 bytes starting at
                ' offset 11.
                If BitConverter.ToInt16(bLength, 0) <> 0 Then
                    Array.Copy(sourceBuf, iPosn, bRespData, 0, avail - iPosn)
                End If
                Exit Do
            Loop
            Return bRespData

        End Function

        ''' <summary>
        ''' Builds a copy of msg with each character whose code is below 32 replaced by replaceWith;
        ''' for example, the NUL padding left by TLVFieldUnpack becomes spaces that the later Trim
        ''' removes.
        ''' </summary>
        Private Function ReplaceNonPrintableCharacters(ByVal msg As String, ByVal replaceWith As Char) As String
            Dim cCurrChar As Char
            Dim sbTemp As New System.Text.StringBuilder

            For Each cCurrChar In msg
                ' Note: 160 (Non breaking space) is printable as far as the filter is concerned
                If Asc(cCurrChar) < 32 Then
                    sbTemp.Append(replaceWith)
                Else
                    sbTemp.Append(cCurrChar)
                End If
            Next

            Return sbTemp.ToString

        End Function

        ''' <summary>
        ''' Polls the listener every 10 ms until a connection is pending or the timeout passes. If
        ''' none is pending, it hands the collected lines to OnPrint in one batch. Lines that arrive
        ''' less than the timeout apart therefore end up in the same event. Exceptions, such as a
        ''' stopped listener, are swallowed.
        ''' </summary>
        Private Sub WaitForPending(ByVal iMillisecTimeout As Integer, ByRef LineNbr As Integer)

            Dim dtTimeout As DateTime

            dtTimeout = DateTime.Now.AddMilliseconds(iMillisecTimeout)
            Try
                Do Until m_objServerSocket.Pending = True OrElse DateTime.Now >= dtTimeout
                    Thread.Sleep(10)
                Loop
                ' Checked again after the loop, so a connection that arrived exactly at the
                ' deadline still delays the flush.
                If m_objServerSocket.Pending = False Then
                    If m_arrPrintLines.Count > 0 Then
                        LineNbr = 0
                        ' A clone is sent because the list is cleared on the next line; handlers
                        ' get their own list object.
                        RaiseEvent OnPrint(Me, New IngenicoPrintServerEventArgs(CType(m_arrPrintLines.Clone, ArrayList)))
                        m_arrPrintLines.Clear()
                    End If
                End If

            Catch ex As Exception

            End Try

        End Sub

        ''' <summary>
        ''' Sets the flag first, so a monitor thread that is still alive keeps going instead of
        ''' ending. Returns True when a thread is running or was started, and False only when Start
        ''' throws.
        ''' </summary>
        Public Function StartMonitorPPP() As Boolean
            m_bMonitorPPPRunning = True
            ' A Thread object cannot be started a second time once it has finished, so a dead
            ' thread is replaced by a new one.
            If m_objPPPMonitorThread Is Nothing OrElse m_objPPPMonitorThread.IsAlive = False Then
                m_objPPPMonitorThread = New Thread(AddressOf MonitorPPP)
                m_objPPPMonitorThread.Name = "Ingenico_MonitorPPP"
            End If
            Try
                'a watch that is still running goes on, as m_bMonitorPPPRunning is set again
                If m_objPPPMonitorThread.IsAlive = False Then
                    m_objPPPMonitorThread.Start()
                End If
                StartMonitorPPP = True
            Catch ex As Exception
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Only clears the flag. MonitorPPP may still be inside a ping or its 12-step wait, and it
        ''' calls Close on its connection object only after that pass ends.
        ''' </summary>
        Public Sub StopMonitorPPP()
            m_bMonitorPPPRunning = False
        End Sub

        ''' <summary>
        ''' One-off form of the MonitorPPP check, run on the caller's thread. It can block for about
        ''' 12 seconds plus ping time when recovery is triggered, and it does nothing when a device
        ''' named "ACM Communications Port" is present.
        ''' </summary>
        Public Sub CheckPPP()
            Dim objMonitorConnection As New cMonitorConnection
            Dim iCount As Integer
            Dim bFoundSerialModem As Boolean = False
            If objMonitorConnection.DeviceExists("ACM Communications Port") > 0 Then
                bFoundSerialModem = True
            Else
                bFoundSerialModem = False
            End If
            If bFoundSerialModem = False Then
                ' The routine check calls PingOK with 4 as the second argument, and the recovery
                ' polls below pass 1.
                If objMonitorConnection.PingOK(TERMINAL_ADDRESS, 4) = False Then
                    If objMonitorConnection.DeviceExists("SAGEM Telium", "SAGEM MONETEL") > 0 Then
                        ' Order matters: the service is stopped before the device is refreshed and
                        ' started again afterwards.
                        objMonitorConnection.StopService()
                        objMonitorConnection.RefreshCOMDevice("SAGEM Telium")
                        objMonitorConnection.StartService()
                        ' Polls up to 12 times with a 1-second sleep between failures, giving the
                        ' link about 12 seconds to come back before this pass ends.
                        For iCount = 1 To 12
                            If objMonitorConnection.PingOK(TERMINAL_ADDRESS, 1) = True Then
                                Exit For
                            Else
                                Thread.Sleep(1000)
                            End If
                        Next iCount
                    Else
                        Thread.Sleep(500)
                    End If
                Else
                    Thread.Sleep(500)
                End If
            End If
        End Sub
        ''' <summary>
        ''' Thread body started by StartMonitorPPP. It repeats the ping check until
        ''' m_bMonitorPPPRunning is cleared, and it uses a single connection object that is closed
        ''' only when the loop ends.
        ''' </summary>
        Private Sub MonitorPPP()
            Dim objMonitorConnection As New cMonitorConnection
            Dim iCount As Integer
            Dim bFoundSerialModem As Boolean = False
            ' The device lookup runs once per thread start; a device added or removed later is not
            ' seen until the monitor is restarted.
            If objMonitorConnection.DeviceExists("ACM Communications Port") > 0 Then
                bFoundSerialModem = True
            Else
                bFoundSerialModem = False
            End If
            Do While m_bMonitorPPPRunning = True
                If objMonitorConnection.PingOK(TERMINAL_ADDRESS, 4) = False Then
                    ' When the named device exists, a failed ping triggers no reset and no sleep;
                    ' the loop goes straight to the next ping.
                    If bFoundSerialModem = False Then
                        If objMonitorConnection.DeviceExists("SAGEM Telium", "SAGEM MONETEL") > 0 Then
                            objMonitorConnection.StopService()
                            objMonitorConnection.RefreshCOMDevice("SAGEM Telium")
                            objMonitorConnection.StartService()
                            For iCount = 1 To 12
                                If objMonitorConnection.PingOK(TERMINAL_ADDRESS, 1) = True Then
                                    Exit For
                                Else
                                    Thread.Sleep(1000)
                                End If
                            Next iCount
                        Else
                            Thread.Sleep(500)
                        End If
                    End If
                Else
                    Thread.Sleep(500)
                End If
            Loop
            objMonitorConnection.Close()
        End Sub

        ''' <summary>
        ''' Polls every 10 ms for up to iTimeout seconds until the current client has bytes
        ''' available. It returns silently on timeout or on an exception, and the caller checks
        ''' Available again itself.
        ''' </summary>
        Private Sub WaitForData(ByVal iTimeout As Integer)
            Dim dtTimeout As DateTime
            dtTimeout = DateTime.Now.AddSeconds(iTimeout)
            Try
                Do Until m_objCurrentClient.Available > 0 OrElse DateTime.Now >= dtTimeout
                    Thread.Sleep(10)
                Loop
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Main loop of the print server. Each pass first flushes pending lines if no connection is
        ''' waiting. It then blocks to accept one connection, reads whatever has arrived within 3
        ''' seconds, and turns it into exactly one cPrintOutPut line. It acknowledges the message
        ''' and closes the connection. The loop ends only when m_bThreadRunning is False or the
        ''' thread is aborted.
        ''' </summary>
        Private Sub PrintThread()
            m_bThreadRunning = True

            Dim bBuffer As Byte()
            Dim bOutBuffer As Byte()
            Dim iBufferPosn As Integer = 0
            Dim iOutBufferPosn As Integer = 0

            Dim iBytesAvail As Integer = 0

            ' Write position in AckBytes. It is shared across passes, so it is reset to 0 after
            ' every acknowledgement and in the Catch below; otherwise the next acknowledgement
            ' would write past the 16-byte array.
            Dim iHeaderChars As Integer = 0
            Do While m_bThreadRunning = True
                Dim bFirstChar, bSecondChar As Byte
                ' Declared with an initializer inside the loop, so it is 0 again on every pass.
                Dim iMessageNo As Integer = 0
                'Wait for at least 500mSec for another connection before printing any lines that there are
                WaitForPending(500, iMessageNo)
                Try
                    'accept incoming connection
                    m_objCurrentClient = m_objServerSocket.AcceptTcpClient
                Catch ex As Exception
                    m_objCurrentClient = Nothing
                End Try

                'Client is now connected
                If m_objCurrentClient Is Nothing = False Then
                    'Client is now connected

                    'Wait for data upto 3 seconds for input
                    WaitForData(3)

                    ' Only bytes that have already arrived are read. If nothing comes within 3
                    ' seconds, the connection is closed with no line added and no acknowledgement
                    ' sent.
                    Try
                        If m_objCurrentClient.Available > 0 Then
                            iBytesAvail = m_objCurrentClient.Available
                            iBufferPosn = 0
                            iOutBufferPosn = 0

                            ' Both buffers are the size of the read. The output can never be
                            ' longer than the input, so bOutBuffer never overflows.
                            ReDim bBuffer(0 To iBytesAvail - 1)
                            ReDim bOutBuffer(0 To iBytesAvail - 1)

                            m_objCurrentClient.Client.Receive(bBuffer, bBuffer.Length, SocketFlags.None)

                            'just adjusting message for fixing protocol version problem in CCV 7.03 on 09/26/2006
                            Try
                                ' If unpacking throws, the loop below is skipped because
                                ' iBytesAvail is 0. An empty line is still added and acknowledged.
                                bBuffer = TLVFieldUnpack(bBuffer, iBytesAvail)
                            Catch ex As Exception
                                iBytesAvail = 0
                            End Try

                            ' Every message yields one line. Any bytes after the first line feed
                            ' (10) are dropped.
                            Dim objPrintLine As New cPrintOutPut
                            Do While iBufferPosn < iBytesAvail
                                ' A line feed ends the line. If it comes before any text, a single
                                ' space is stored, which the Trim below reduces to an empty line.
                                If bBuffer(iBufferPosn) = 10 Then
                                    If iOutBufferPosn <> 0 Then
                                        Exit Do
                                    Else
                                        bOutBuffer(iOutBufferPosn) = CByte(Asc(" "c))
                                        Exit Do
                                    End If
                                ElseIf bBuffer(iBufferPosn) >= 14 AndAlso bBuffer(iBufferPosn) <= 31 Then
                                    ' Bytes 14 to 31 are never copied to the text. 14 sets double
                                    ' width, 18 sets double width and height, 27 starts an escape
                                    ' sequence, and the other values are skipped.
                                    Select Case bBuffer(iBufferPosn)
                                        Case 14
                                            objPrintLine.m_bDblWidth = True
                                        Case 18
                                            objPrintLine.m_bDblWidth = True
                                            objPrintLine.m_bDblHeight = True
                                        ' Reads up to two bytes after the escape byte, using 0 for
                                        ' any that fall past the end of the buffer. The first byte
                                        ' is always consumed. The second is consumed only when it
                                        ' is 49. For example, 27,97,49 sets centre justify and
                                        ' uses all three bytes, while 27,97,1 sets right justify
                                        ' and leaves the byte 1 to be copied as text and later
                                        ' blanked.
                                        Case 27
                                            If bBuffer.Length > (iBufferPosn + 1) Then
                                                bFirstChar = bBuffer(iBufferPosn + 1)
                                            Else
                                                bFirstChar = 0
                                            End If
                                            If bBuffer.Length > (iBufferPosn + 2) Then
                                                bSecondChar = bBuffer(iBufferPosn + 2)
                                            Else
                                                bSecondChar = 0
                                            End If

                                            iBufferPosn += 1
                                            Select Case bFirstChar
                                                Case 84  'Bold
                                                    objPrintLine.m_bBold = True
                                                Case 31 'Dbl Height
                                                    objPrintLine.m_bDblHeight = True
                                                Case 97 'justify
                                                    If bSecondChar = 1 Then
                                                        objPrintLine.m_eJustify = cPrintOutPut.enumjustify.eRight
                                                    Else
                                                        objPrintLine.m_eJustify = cPrintOutPut.enumjustify.eCentre
                                                    End If
                                                Case 15

                                            End Select
                                            ' Checked for every escape sequence, whatever its
                                            ' first byte, so 27,84,49 sets bold and also skips the
                                            ' 49.
                                            If bSecondChar = 49 Then
                                                iBufferPosn += 1
                                            End If

                                    End Select
                                    iBufferPosn += 1
                                Else
                                    ' Printable bytes and the control bytes below 14 other than 10
                                    ' are copied; the low control bytes become spaces in
                                    ' ReplaceNonPrintableCharacters.
                                    bOutBuffer(iOutBufferPosn) = bBuffer(iBufferPosn)
                                    iOutBufferPosn += 1
                                    iBufferPosn += 1
                                End If
                            Loop
                            Try
                                ' Decodes the whole buffer, including its unused zero tail, using
                                ' the system default encoding; those zeros become spaces in the
                                ' next step and are trimmed off.
                                objPrintLine.m_szText = System.Text.Encoding.Default.GetString(bOutBuffer)
                            Catch
                                objPrintLine.m_szText = String.Empty
                            End Try
                            objPrintLine.m_szText = ReplaceNonPrintableCharacters(objPrintLine.m_szText, " "c)
                            objPrintLine.m_szText = Trim(objPrintLine.m_szText)
                            m_arrPrintLines.Add(objPrintLine)
                            ' Because iMessageNo was reset at the top of this pass, the number
                            ' sent in the acknowledgement is always 1 here.
                            iMessageNo += 1
                            Dim AckBytes As Byte()
                            ' Sixteen bytes hold the 6-byte header plus the 9 body bytes;
                            ' iHeaderChars ends at 15.
                            ReDim AckBytes(0 To 15)

                            ' Header in the same layout ParseHeader reads: size bytes 9,0,0,0
                            ' (nine body bytes) and version bytes 0,1, which read as 256
                            ' (PROTOCOL_VERSION) on little-endian hardware.
                            AckBytes(iHeaderChars) = 9
                            iHeaderChars += 1
                            AckBytes(iHeaderChars) = 0
                            iHeaderChars += 1

                            AckBytes(iHeaderChars) = 0
                            iHeaderChars += 1
                            AckBytes(iHeaderChars) = 0
                            iHeaderChars += 1

                            AckBytes(iHeaderChars) = 0
                            iHeaderChars += 1
                            AckBytes(iHeaderChars) = 1
                            iHeaderChars += 1

                            ' The header is sent on its own first, and the body follows only if
                            ' all 6 header bytes were accepted.
                            If m_objCurrentClient.Client.Send(AckBytes, iHeaderChars, SocketFlags.None) = iHeaderChars Then
                                AckBytes(iHeaderChars) = 6
                                iHeaderChars += 1
                                AckBytes(iHeaderChars) = 4
                                iHeaderChars += 1
                                AckBytes(iHeaderChars) = 0
                                iHeaderChars += 1
                                AckBytes(iHeaderChars) = 5
                                iHeaderChars += 1
                                ' The message number is written into bytes 10 to 13 in machine
                                ' byte order.
                                Array.Copy(BitConverter.GetBytes(iMessageNo), 0, AckBytes, iHeaderChars, 4)
                                iHeaderChars += 4
                                AckBytes(iHeaderChars) = 1
                                iHeaderChars += 1
                                ' Sends from offset 6 for iHeaderChars - 6 = 9 bytes, which
                                ' matches the size of 9 declared in the header.
                                m_objCurrentClient.Client.Send(AckBytes, PROTOCOL_HEADER_SIZE, iHeaderChars - PROTOCOL_HEADER_SIZE, SocketFlags.None)
                            End If

                            iHeaderChars = 0

                        End If
                    Catch ex As Exception
                        'the terminal dropped the connection: the next acknowledgement starts afresh
                        iHeaderChars = 0
                    End Try

                End If
                ' Each connection carries one message, so it is closed on every pass, including
                ' when no data arrived.
                If m_objCurrentClient Is Nothing = False Then
                    m_objCurrentClient.Close()
                End If
            Loop


        End Sub

        ''' <summary>
        ''' Closing the client and stopping the listener first makes a blocked AcceptTcpClient or
        ''' Receive throw, so the thread can see the cleared flag. It then waits 200 ms before
        ''' aborting the thread. Setting m_objPrintThread to Nothing lets StartServer run again.
        ''' </summary>
        Public Sub StopServer()

            If m_objPrintThread Is Nothing = False Then

                If m_objCurrentClient Is Nothing = False Then
                    m_objCurrentClient.Close()
                End If
                If m_objServerSocket Is Nothing = False Then
                    m_objServerSocket.Stop()
                End If
                m_bThreadRunning = False
                Thread.Sleep(200)
                ThreadAbort(m_objPrintThread)
                m_objPrintThread = Nothing
            End If

        End Sub

        ''' <summary>
        ''' Aborts the thread if there is one and ignores any exception from Abort.
        ''' </summary>
        Public Shared Sub ThreadAbort(ByRef objThread As Thread)
            If objThread Is Nothing = False Then
                Try
                    objThread.Abort()
                Catch ex As Exception

                End Try
            End If
        End Sub

    End Class


#End Region

#Region "Local enumerations"
    ''' <summary>
    ''' Values are passed to the COM DoTransaction as integers, so their order and values must not
    ''' change.
    ''' </summary>
    Private Enum eNumTransType As Integer
        eSale = 0
        eRefund
        eVoid
        eDUPLICATA
        eCASHADVANCE
        ePWCB
        ePREAUTH
        eCOMPLETION
        eVERIFYCARDHOLDER
        eVERIFYACCOUNT
        eREVERSAL
    End Enum

    ''' <summary>
    ''' DoTransaction converts the terminal's status string to this enum by number, so "0" means
    ''' eAuthorized and "1" means eNotauthorized.
    ''' </summary>
    Private Enum eNumTransStatus As Integer
        eAuthorized = 0
        eNotauthorized = 1
        eNotprocessed = 2
        eUnabletoauthorize = 3
        eUnabletoprocess = 4
        eUnabletoconnect = 5
        eVoid = 6
        eCancelled = 7
    End Enum

    Public Enum eNumIngenicoResult As Integer
        eOK = 0
        eError = 1
    End Enum

    ''' <summary>
    ''' Numeric codes returned by the COM calls; DiagRequest compares raw integers against these
    ''' values, so they must keep their order.
    ''' </summary>
    Public Enum eNumCallResult As Integer
        eOK = 0
        eUnableToConnect
        eUnknown
        eBadRequestFormat
        eReceptionTimeout
        eReceptionError
        eBadResponseFormat
        eBadResponseSize
        ePEDNotAuthenticated
        eNonNumericValue
    End Enum

    Public Enum eNumIngenicoEFTOperation As Integer
        eTransaction
    End Enum


#End Region

    ''' <summary>
    ''' Inputs shared between the request methods and DoTransaction; they are set before each
    ''' transaction and read on the worker thread in the threaded path.
    ''' </summary>
    Private m_dValue As Decimal
    Private m_bIsRefund As Boolean
    Private m_lSeqNo As Long
    Private m_eTransType As eNumTransType

    ''' <summary>
    ''' Shared by all instances. It starts at class load time, so the first request in the process
    ''' always sends EnableReceiptPrinting, and later requests resend it only after an hour unless
    ''' the caller asks.
    ''' </summary>
    Shared m_dtNextPrintSend As DateTime = DateTime.Now

    ''' <summary>
    ''' Asks the COM object to enable receipt printing and maps the returned code through
    ''' DiagRequest. Only a code of eOK makes the result eOK.
    ''' </summary>
    Public Function EnableReceiptPrinting() As cIngenicoEFTResult
        Dim objResult As New cIngenicoEFTResult
        objResult.m_eResult = cIngenicoEFT.eNumIngenicoResult.eOK
        Dim szBuf As String = String.Empty
        Dim objECR As New ECRUtilATL.ECRUtil
        szBuf = objECR.EnableReceiptPrinting()
        objResult = DiagRequest(szBuf)
        Return objResult
    End Function

    ''' <summary>
    ''' Sends the local clock to the terminal with a two-digit year. m_eResult is decided by the
    ''' status the COM call puts in iInPacketStatus, or forced to eError when the code is
    ''' ePEDNotAuthenticated. ErrorText keeps the text from DiagRequest.
    ''' </summary>
    Public Function SendDateTime() As cIngenicoEFTResult
        Dim objResult As New cIngenicoEFTResult
        objResult.m_eResult = cIngenicoEFT.eNumIngenicoResult.eOK
        Dim iDiagResult As Integer = 0
        Dim iInPacketStatus As Int16
        Dim szBuf As String = String.Empty
        Dim iYear As Integer
        Dim dtNow As DateTime = DateTime.Now

        iYear = dtNow.Year
        ' For example, 2024 becomes 24; a year of 2000 or earlier is passed as it is.
        If iYear > 2000 Then
            iYear = iYear - 2000
        End If
        Dim objECR As New ECRUtilATL.ECRUtil
        szBuf = objECR.SendDateTime(iYear, dtNow.Month, dtNow.Day, dtNow.Hour, dtNow.Minute, dtNow.Second, iInPacketStatus)

        ' iDiagResult is still 0 here, so this block always runs.
        If iDiagResult <> -1 Then
            Try
                ' Text that is not a number becomes -1, which DiagRequest sends to its Case Else.
                iDiagResult = Int32.Parse(szBuf)
            Catch Ex As Exception
                iDiagResult = -1
            End Try
            objResult = DiagRequest(iDiagResult)

            ' For all other codes the outcome follows iInPacketStatus alone and replaces the
            ' result DiagRequest set.
            If iDiagResult = eNumCallResult.ePEDNotAuthenticated Then
                objResult.m_eResult = cIngenicoEFT.eNumIngenicoResult.eError
            ElseIf iInPacketStatus = 0 Then
                objResult.m_eResult = cIngenicoEFT.eNumIngenicoResult.eOK
            Else
                objResult.m_eResult = cIngenicoEFT.eNumIngenicoResult.eError
            End If

        End If
        Return objResult
    End Function

    ''' <summary>
    ''' Ends the wait in DoTransactionThreaded when called from another thread. It does not stop the
    ''' worker thread itself.
    ''' </summary>
    Public Sub Close()
        m_bDoTransactionThreadRunning = False
    End Sub

    ''' <summary>
    ''' Shared between DoTransactionThreaded and its worker thread. The worker replaces it with
    ''' DoTransaction's result, or writes the error into it.
    ''' </summary>
    Private m_objThreadResult As New cIngenicoEFTResult
    Private m_bDoTransactionThreadRunning As Boolean = False

    ''' <summary>
    ''' Runs DoTransaction on a separate thread and checks every 500 ms whether it has finished or
    ''' Close was called. If Close stopped the wait first, the shared result is marked eError and
    ''' returned while the worker goes on running, and the worker may replace m_objThreadResult
    ''' later.
    ''' </summary>
    Private Function DoTransactionThreaded() As cIngenicoEFTResult
        m_bDoTransactionThreadRunning = True
        ' A fresh object per call, so an old result is never returned. Until the worker assigns
        ' one, this object reads as eOK.
        m_objThreadResult = New cIngenicoEFTResult
        Dim objDoTransactionThread As New Thread(AddressOf DoTransactionThreadedProc)
        objDoTransactionThread.Start()
        Do While objDoTransactionThread.IsAlive = True
            'check if need to kill thread
            If m_bDoTransactionThreadRunning = False Then
                Exit Do
            End If
            Thread.Sleep(500)
        Loop

        If objDoTransactionThread.IsAlive = True Then
            'Thread is hung
            m_objThreadResult.m_eResult = cIngenicoEFT.eNumIngenicoResult.eError
        End If
        'else thread has already completed
        'objResult already contains result
        Return m_objThreadResult
    End Function

    ''' <summary>
    ''' Catching here keeps an exception on the worker thread from ending the process; the message
    ''' goes into the shared result.
    ''' </summary>
    Private Sub DoTransactionThreadedProc()
        Try
            m_objThreadResult = DoTransaction()
        Catch ex As Exception
            m_objThreadResult.m_eResult = eNumIngenicoResult.eError
            m_objThreadResult.ErrorText = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Uses m_dValue, m_lSeqNo and m_eTransType, which the request methods must set first. It
    ''' returns eOK only when the COM call returns eOK and the status maps to "Authorized".
    ''' Otherwise ErrorText holds the status text or the call error text.
    ''' </summary>
    Private Function DoTransaction() As cIngenicoEFTResult
        Dim objResult As New cIngenicoEFTResult
        Dim eInterpretedResult As eNumCallResult
        Dim objECR As New ECRUtilATL.ECRUtil

        Select Case m_eTransType
            Case eNumTransType.eSale, eNumTransType.eRefund
        End Select

        ' Converts to whole minor units. 12.34 becomes 1234, and a refund, already negated by the
        ' caller, becomes -1234; CLng rounds halves to the nearest even value.
        Dim lAmount As Long = CLng(m_dValue * 100)


        ' Keeps the sequence number in 1 to 99: 100 or 0 becomes 1, and 57 stays 57.
        If m_lSeqNo > 99 Then
            m_lSeqNo = 1
        End If
        If m_lSeqNo < 1 Then
            m_lSeqNo = 1
        End If

        With objResult
            ' When these parameters are ByRef, VB passes a temporary copy of each property and
            ' writes the new value back through its setter after the call; this is how the Out
            ' fields get filled.
            eInterpretedResult = objECR.DoTransaction(lAmount, m_eTransType, m_lSeqNo, .AcquirerMerchantIDOut, _
                .MerchantAddress1Out, .MerchantAddress2Out, .MerchantNameOut, .AcquirerResponseCodeOut, _
                .AuthorizationCodeOut, .CardSchemeNameOut, .CurrencyOut, .DateTimeOut, .EntryMethodOut, _
                .ExpiryDateOut, .GemsReceiptIDOut, .MessageNumberOut, .PANOut, .ReceiptNumberOut, _
                .ReferenceOut, .TransactionStatusOut)
        End With
        objResult.m_eNumCallResult = eInterpretedResult
        If eInterpretedResult = eNumCallResult.eOK Then
            objResult.TotalValue = m_dValue
            ' Turns the numeric status into text by implicit conversion, for example "1" becomes
            ' "Declined". A value outside 0 to 7 gives "UNKNOWN", and text that is not a number
            ' throws, to be caught by the caller's Try.
            objResult.TransactionStatusOut = StatusText(objResult.TransactionStatusOut)
            If objResult.TransactionStatusOut = StatusText(eNumTransStatus.eAuthorized) Then
                objResult.m_eResult = eNumIngenicoResult.eOK
            Else
                objResult.m_eResult = eNumIngenicoResult.eError
                objResult.ErrorText = objResult.TransactionStatusOut
            End If
        Else
            objResult.m_eResult = eNumIngenicoResult.eError
            objResult.ErrorText = DiagResultText(eInterpretedResult)
        End If
        Return objResult

    End Function


    ''' <summary>
    ''' Returns only the text for the code from the COM GetStatus, for example 0 gives "OK" and 1
    ''' gives "Unable To Connect".
    ''' </summary>
    Public Function GetStatus() As cIngenicoStatusResult
        Dim objIngenicoResult As New cIngenicoEFTResult
        Dim objStatusResult As New cIngenicoStatusResult
        Dim objECR As New ECRUtilATL.ECRUtil
        objIngenicoResult = DiagRequest(objECR.GetStatus())
        objStatusResult.Status = objIngenicoResult.ErrorText
        Return objStatusResult
    End Function

    ''' <summary>
    ''' Maps a raw call code to text. Only eOK gives an eOK result; every other value, including
    ''' eUnknown, leaves eError set.
    ''' </summary>
    Private Function DiagRequest(ByVal DiagRequestOut As Int32) As cIngenicoEFTResult
        Dim objResult As New cIngenicoEFTResult
        objResult.m_eResult = eNumIngenicoResult.eError

        Select Case DiagRequestOut
            Case cIngenicoEFT.eNumCallResult.eOK
                objResult.ErrorText = "OK"
                objResult.m_eResult = eNumIngenicoResult.eOK
            Case cIngenicoEFT.eNumCallResult.eUnableToConnect
                objResult.ErrorText = "Unable To Connect"
            Case cIngenicoEFT.eNumCallResult.eBadRequestFormat
                objResult.ErrorText = "Bad Request Format"
            Case cIngenicoEFT.eNumCallResult.eReceptionTimeout
                objResult.ErrorText = "Reception Timeout"
            Case cIngenicoEFT.eNumCallResult.eReceptionError
                objResult.ErrorText = "Reception Error"
            Case cIngenicoEFT.eNumCallResult.eBadResponseFormat
                objResult.ErrorText = "Bad Response Format"
            Case cIngenicoEFT.eNumCallResult.eBadResponseSize
                objResult.ErrorText = "Bad Response Size"
            Case cIngenicoEFT.eNumCallResult.ePEDNotAuthenticated
                objResult.ErrorText = "PED Not Authenticated"
            Case cIngenicoEFT.eNumCallResult.eNonNumericValue
                objResult.ErrorText = "No Received Data"
            Case Else
                objResult.ErrorText = "Non numeric value"
        End Select
        Return objResult

    End Function


    ''' <summary>
    ''' Text for an eNumCallResult; any value not listed gives "UNKNOWN".
    ''' </summary>
    Private ReadOnly Property DiagResultText(ByVal eDiagResult As eNumCallResult) As String
        Get
            Dim szResult As String = String.Empty
            Select Case eDiagResult

                Case eNumCallResult.eOK
                    szResult = "OK"
                Case eNumCallResult.eBadRequestFormat
                    szResult = "Bad Request Format"
                Case eNumCallResult.eBadResponseFormat
                    szResult = "Bad Response Format"
                Case eNumCallResult.eBadResponseSize
                    szResult = "Bad Response Size"
                Case eNumCallResult.eNonNumericValue
                    szResult = "Non Numeric Value"
                Case eNumCallResult.ePEDNotAuthenticated
                    szResult = "PED Not Authenticated"
                Case eNumCallResult.eReceptionError
                    szResult = "Reception Error"
                Case eNumCallResult.eReceptionTimeout
                    szResult = "Reception Timeout"
                Case eNumCallResult.eUnableToConnect
                    szResult = "Unable To Connect"
                Case eNumCallResult.eUnknown
                    szResult = "UNKNOWN"
                Case Else
                    szResult = "UNKNOWN"
            End Select
            Return szResult

        End Get
    End Property

    ''' <summary>
    ''' Text for a transaction status. DoTransaction compares the result with the text for
    ''' eAuthorized to decide success.
    ''' </summary>
    Private ReadOnly Property StatusText(ByVal eStatus As eNumTransStatus) As String
        Get
            Dim szResult As String = String.Empty
            Select Case eStatus
                Case eNumTransStatus.eAuthorized
                    szResult = "Authorized"
                Case eNumTransStatus.eCancelled
                    szResult = "Cancelled"
                Case eNumTransStatus.eNotauthorized
                    szResult = "Declined"
                Case eNumTransStatus.eNotprocessed
                    szResult = "Not Processed"
                Case eNumTransStatus.eUnabletoauthorize
                    szResult = "Unable To Authorize"
                Case eNumTransStatus.eUnabletoconnect
                    szResult = "Unable To Connect"
                Case eNumTransStatus.eUnabletoprocess
                    szResult = "Unable To Process"
                Case eNumTransStatus.eVoid
                    szResult = "Void"
                Case Else
                    szResult = "UNKNOWN"
            End Select
            Return szResult
        End Get
    End Property

    ''' <summary>
    ''' Same steps as IngenicoEFTRequest, except that the transaction runs under
    ''' DoTransactionThreaded, so Close can end the wait. Only eTransaction is handled, and any
    ''' other operation returns "Invalid Request".
    ''' </summary>
    Public Function IngenicoEFTRequestThreaded(ByVal eOperation As eNumIngenicoEFTOperation, _
                        ByVal dValue As Decimal, _
                        ByVal lSeqNo As Long, _
                        ByVal bRefund As Boolean, _
                        ByVal bSentPrintReceipt As Boolean) As cIngenicoEFTResult

        Dim objResult As New cIngenicoEFTResult
        ' The hourly re-send is forced here even when the caller passed False.
        If DateTime.Now >= m_dtNextPrintSend Then
            bSentPrintReceipt = True
        End If

        ' AndAlso means receipt printing is only sent when needed. The next send time moves on
        ' only after success, so a failed enable is retried on the next request.
        If bSentPrintReceipt = True AndAlso EnableReceiptPrinting.m_eResult = eNumIngenicoResult.eOK Then
            m_dtNextPrintSend = DateTime.Now.AddHours(1)
        End If

        m_lSeqNo = lSeqNo
        m_dValue = dValue
        m_bIsRefund = bRefund
        Select Case eOperation
            Case eNumIngenicoEFTOperation.eTransaction

                If m_bIsRefund = True Then
                    m_eTransType = eNumTransType.eRefund
                    ' The caller passes a positive amount and refund mode makes it negative; a
                    ' negative dValue with bRefund True would become positive.
                    m_dValue = m_dValue * -1
                Else
                    m_eTransType = eNumTransType.eSale
                End If

                Try
                    objResult = DoTransactionThreaded()
                Catch ex As Exception
                    objResult.m_eResult = eNumIngenicoResult.eError
                    objResult.ErrorText = ex.Message
                End Try
                ' ErrorText contains this text when creating the COM object failed. regsvr32 then
                ' runs hidden and is given up to 5000 ms, but this request still returns its error
                ' and only a later call can benefit.
                If objResult.ErrorText.IndexOf("Retrieving the COM class factory for component") > -1 Then
                    'try and register the dll
                    Try
                        Shell("regsvr32  " & "ECRUtilATL.dll", AppWinStyle.Hide, True, 5000)
                    Catch ex As Exception
                        'Not an error as a separate thread will most likely have registered the dll
                    End Try
                End If
            Case Else
                objResult.m_eResult = eNumIngenicoResult.eError
                objResult.ErrorText = "Invalid Request"
        End Select
        Return objResult
    End Function

    ''' <summary>
    ''' Runs the transaction on the caller's thread, so the call blocks until the COM DoTransaction
    ''' returns. Apart from that it follows the same receipt, type and registration steps as
    ''' IngenicoEFTRequestThreaded.
    ''' </summary>
    Public Function IngenicoEFTRequest(ByVal eOperation As eNumIngenicoEFTOperation, _
                        ByVal dValue As Decimal, _
                        ByVal lSeqNo As Long, _
                        ByVal bRefund As Boolean, _
                        ByVal bSentPrintReceipt As Boolean) As cIngenicoEFTResult

        Dim objResult As New cIngenicoEFTResult
        If DateTime.Now >= m_dtNextPrintSend Then
            bSentPrintReceipt = True
        End If

        If bSentPrintReceipt = True AndAlso EnableReceiptPrinting.m_eResult = eNumIngenicoResult.eOK Then
            m_dtNextPrintSend = DateTime.Now.AddHours(1)
        End If

        m_lSeqNo = lSeqNo
        m_dValue = dValue
        m_bIsRefund = bRefund
        Select Case eOperation
            Case eNumIngenicoEFTOperation.eTransaction

                If m_bIsRefund = True Then
                    m_eTransType = eNumTransType.eRefund
                    m_dValue = m_dValue * -1
                Else
                    m_eTransType = eNumTransType.eSale
                End If

                Try
                    ' Any exception, including a failure to create the COM object, becomes an
                    ' eError result with the exception message. The registration check below
                    ' relies on that message.
                    objResult = DoTransaction()
                Catch ex As Exception
                    objResult.m_eResult = eNumIngenicoResult.eError
                    objResult.ErrorText = ex.Message
                End Try
                If objResult.ErrorText.IndexOf("Retrieving the COM class factory for component") > -1 Then
                    'try and register the dll
                    Try
                        Shell("regsvr32  " & "ECRUtilATL.dll", AppWinStyle.Hide, True, 5000)
                    Catch ex As Exception
                        'Not an error as a separate thread will most likely have registered the dll
                    End Try
                End If
            Case Else
                objResult.m_eResult = eNumIngenicoResult.eError
                objResult.ErrorText = "Invalid Request"
        End Select
        Return objResult
    End Function


End Class
