Imports System.IO
Imports System.Net.Sockets
Imports System.Threading
Imports Xunit
Imports IngenicoEFT.cIngenicoEFT

'the print server's port 5187 and the terminal's receipts are shared by every test
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drives cIngenicoPrintServer over loopback port 5187 as a terminal would, and checks the PPP
''' watch and cMonitorConnection.
''' </summary>
Public Class cPrintServerTests

    'a print server that collects what OnPrint brings
    Public Class cPrintCatcher
        ''' <summary>
        ''' Public, so that tests can start and stop the server. WithEvents wires OnPrint to its
        ''' events.
        ''' </summary>
        Public WithEvents m_objServer As New cIngenicoPrintServer
        ''' <summary>
        ''' Holds every event's lines in arrival order. Tests read it only after stopping the
        ''' server.
        ''' </summary>
        Public m_arrLines As New ArrayList
        ''' <summary>
        ''' Once set it stays set, so WaitForPrint waits only for the first event.
        ''' </summary>
        Private m_objPrinted As New ManualResetEvent(False)

        Private Sub OnPrint(ByVal sender As Object, ByVal e As cIngenicoPrintServer.IngenicoPrintServerEventArgs) Handles m_objServer.OnPrint
            m_arrLines.AddRange(e.PrintLines)
            m_objPrinted.Set()
        End Sub

        Public Function WaitForPrint() As Boolean
            Return m_objPrinted.WaitOne(5000)
        End Function
    End Class

    'sends one line as the terminal does and answers the server's acknowledgement
    Private Shared Function SendPrintLine(ByVal szLine As String) As Byte()
        ' Encodes the same header as ECRUtil's PrintLine, little-endian. For "ABC" that is the
        ' Int32 7, the Int16 256, the byte 4, the tag 0 and the length 3, then the text: 14 bytes
        ' in all. No linefeed is added, so callers append vbLf themselves.
        Dim bLine As Byte() = Text.Encoding.Latin1.GetBytes(szLine)
        Dim objMessage As New MemoryStream
        Dim objWriter As New BinaryWriter(objMessage)
        objWriter.Write(4 + bLine.Length)
        objWriter.Write(CShort(256))
        objWriter.Write(CByte(4))
        objWriter.Write(CShort(0))
        objWriter.Write(CShort(bLine.Length))
        objWriter.Write(bLine)
        Return SendPrintMessage(objMessage.ToArray)
    End Function

    Private Shared Function SendPrintMessage(ByVal bMessage As Byte()) As Byte()
        ' The acknowledgement is exactly 15 bytes. ReadExactly throws if the server closes the
        ' connection sooner, and the 5-second receive timeout bounds the wait.
        Dim bAck(0 To 14) As Byte
        Using objClient As New TcpClient("127.0.0.1", 5187)
            objClient.Client.Send(bMessage)
            objClient.ReceiveTimeout = 5000
            objClient.GetStream.ReadExactly(bAck, 0, bAck.Length)
        End Using
        Return bAck
    End Function

    <Fact>
    Public Sub PrintServerBringsLinesWithTheirFlags()
        Dim objCatcher As New cPrintCatcher
        Assert.False(objCatcher.m_objServer.StartServer().m_bError)
        Try
            ' A second start on a running server reports this error, and the first server keeps
            ' running.
            Assert.Equal("Server Already Running", objCatcher.m_objServer.StartServer().m_szError)
            Dim bAck As Byte() = SendPrintLine(Chr(27) & "TTOTAL 12.34" & vbLf)
            ' The acknowledgement must match this table byte for byte.
            Assert.Equal(New Byte() {9, 0, 0, 0, 0, 1, 6, 4, 0, 5, 1, 0, 0, 0, 1}, bAck)
            SendPrintLine(Chr(14) & "THANK YOU" & vbLf)
            SendPrintLine(Chr(18) & "TALL" & vbLf)
            ' ESC "a" followed by Chr(1) sets right justification, and the three control
            ' characters are removed from the text.
            SendPrintLine(Chr(27) & "a" & Chr(1) & "AB" & vbLf)
            Assert.True(objCatcher.WaitForPrint())
        Finally
            objCatcher.m_objServer.StopServer()
        End Try

        Assert.Equal(4, objCatcher.m_arrLines.Count)
        Dim objBold As cPrintOutPut = objCatcher.m_arrLines(0)
        Assert.Equal("TOTAL 12.34", objBold.m_szText)
        Assert.True(objBold.m_bBold)
        Assert.False(objBold.m_bDblWidth)
        Dim objWide As cPrintOutPut = objCatcher.m_arrLines(1)
        Assert.Equal("THANK YOU", objWide.m_szText)
        Assert.True(objWide.m_bDblWidth)
        Assert.False(objWide.m_bDblHeight)
        Dim objTall As cPrintOutPut = objCatcher.m_arrLines(2)
        Assert.True(objTall.m_bDblWidth AndAlso objTall.m_bDblHeight)
        Dim objRight As cPrintOutPut = objCatcher.m_arrLines(3)
        Assert.Equal("AB", objRight.m_szText)
        Assert.Equal(cPrintOutPut.enumjustify.eRight, objRight.m_eJustify)
    End Sub

    <Fact>
    Public Sub PrintServerOutlivesAResetAndKeepsLinesWithoutAHeader()
        Dim objCatcher As New cPrintCatcher
        Assert.False(objCatcher.m_objServer.StartServer().m_bError)
        Try
            'a terminal that drops the connection at once, before the acknowledgement
            For iCount As Integer = 1 To 3
                Using objClient As New TcpClient("127.0.0.1", 5187)
                    ' A linger of zero makes the close send a reset instead of an orderly
                    ' shutdown, so the server sees the connection reset mid-request.
                    objClient.LingerState = New LingerOption(True, 0)
                    objClient.Client.Send(Text.Encoding.Latin1.GetBytes("DROPPED" & vbLf))
                End Using
                ' Lets the server handle each reset before the next connection.
                Thread.Sleep(100)
            Next
            'a line sent with no protocol header is printed as it came
            SendPrintMessage(Text.Encoding.Latin1.GetBytes("PLAIN LINE" & vbLf))
            Assert.True(objCatcher.WaitForPrint())
        Finally
            objCatcher.m_objServer.StopServer()
        End Try

        ' Checks only the last line, since the dropped connections may or may not have produced
        ' lines of their own.
        Dim objLast As cPrintOutPut = objCatcher.m_arrLines(objCatcher.m_arrLines.Count - 1)
        Assert.Equal("PLAIN LINE", objLast.m_szText)
    End Sub

    <Fact>
    Public Sub PPPWatchPingsTheTerminalAddress()
        Dim objMonitorConnection As New cMonitorConnection
        ' Loopback is expected to answer the first ping.
        Assert.True(objMonitorConnection.PingOK("127.0.0.1", 1))
        'no device can be listed here, so no USB modem is taken as fitted
        Assert.Equal(0, objMonitorConnection.DeviceExists("ACM Communications Port"))
        objMonitorConnection.Close()

        Dim objServer As New cIngenicoPrintServer
        objServer.TERMINAL_ADDRESS = "127.0.0.1"
        objServer.CheckPPP()
        Assert.True(objServer.StartMonitorPPP())
        'the watch starts again while it runs and after it has stopped
        Assert.True(objServer.StartMonitorPPP())
        objServer.StopMonitorPPP()
        Thread.Sleep(1000)
        ' This restart follows a one-second pause after StopMonitorPPP.
        Assert.True(objServer.StartMonitorPPP())
        objServer.StopMonitorPPP()
    End Sub

End Class
