Imports System.Management
Imports System.Net.NetworkInformation
Imports System.ServiceProcess

'Watches the terminal's PPP link: its Plug and Play devices (WMI), pings
'and the Windows service that answers its dial-in (Routing and Remote Access)
Public Class cMonitorConnection

    Private Const PPP_SERVICE_NAME As String = "RemoteAccess"
    ''' <summary>
    ''' Bounds WaitForStatus. If the service has not reached the state within 30 seconds,
    ''' WaitForStatus throws, and SetService's catch swallows that too.
    ''' </summary>
    Private Const SERVICE_TIMEOUT_SECONDS As Integer = 30
    ''' <summary>
    ''' Applies to each attempt, so an unanswered PingOK takes about iTries seconds.
    ''' </summary>
    Private Const PING_TIMEOUT_MS As Integer = 1000

    ''' <summary>
    ''' One Ping is reused by every PingOK call until Close disposes it.
    ''' </summary>
    Private m_objPing As New Ping

    ''' <summary>
    ''' Counts Plug and Play devices whose name contains any of the given names. A result of 0 means
    ''' either no match or that devices could not be listed at all.
    ''' </summary>
    Public Function DeviceExists(ByVal ParamArray arrNames() As String) As Integer
        Try
            Return FindDevices(arrNames).Count
        Catch ex As Exception
            'devices can't be listed here (no WMI)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' With iTries of 0 or less the loop never runs, and the result is False. An exception, such as
    ''' an unresolvable address, counts as one failed try.
    ''' </summary>
    Public Function PingOK(ByVal szAddress As String, ByVal iTries As Integer) As Boolean
        Dim iCount As Integer
        For iCount = 1 To iTries
            Try
                If m_objPing.Send(szAddress, PING_TIMEOUT_MS).Status = IPStatus.Success Then
                    Return True
                End If
            Catch ex As Exception
                'no route: not answered
            End Try
        Next iCount
        Return False
    End Function

    Public Sub StopService()
        SetService(ServiceControllerStatus.Stopped)
    End Sub

    Public Sub StartService()
        SetService(ServiceControllerStatus.Running)
    End Sub

    ''' <summary>
    ''' Each matching device is disabled and then re-enabled. Because the catch is outside the loop,
    ''' the first failure skips all remaining devices.
    ''' </summary>
    Public Sub RefreshCOMDevice(ByVal szName As String)
        Try
            For Each objDevice As ManagementObject In FindDevices(New String() {szName})
                objDevice.InvokeMethod("Disable", Nothing)
                objDevice.InvokeMethod("Enable", Nothing)
            Next
        Catch ex As Exception
            'devices can't be reached here (no WMI)
        End Try
    End Sub

    Public Sub Close()
        m_objPing.Dispose()
    End Sub

    ''' <summary>
    ''' Contains is case-sensitive and ordinal. Devices with no Name are skipped. Exit For adds a
    ''' device only once, even when several names match it.
    ''' </summary>
    Private Function FindDevices(ByVal arrNames() As String) As ArrayList
        Dim arrDevices As New ArrayList
        Using objSearcher As New ManagementObjectSearcher("SELECT * FROM Win32_PnPEntity")
            For Each objDevice As ManagementObject In objSearcher.Get()
                Dim szDeviceName As String = CStr(objDevice("Name"))
                For Each szName As String In arrNames
                    If szDeviceName IsNot Nothing AndAlso szDeviceName.Contains(szName) Then
                        arrDevices.Add(objDevice)
                        Exit For
                    End If
                Next
            Next
        End Using
        Return arrDevices
    End Function

    ''' <summary>
    ''' Acts only when the current status differs from the one wanted: it starts or stops the
    ''' service, then waits for that state.
    ''' </summary>
    Private Sub SetService(ByVal eStatus As ServiceControllerStatus)
        Try
            Using objService As New ServiceController(PPP_SERVICE_NAME)
                If objService.Status <> eStatus Then
                    If eStatus = ServiceControllerStatus.Running Then
                        objService.Start()
                    Else
                        objService.Stop()
                    End If
                    objService.WaitForStatus(eStatus, TimeSpan.FromSeconds(SERVICE_TIMEOUT_SECONDS))
                End If
            End Using
        Catch ex As Exception
            'the service can't be reached here: left as it is
        End Try
    End Sub

End Class
