Imports System.IO
Imports System.Net.NetworkInformation
Imports System.ServiceProcess
Imports Microsoft.Win32

''' <summary>
''' Checks the network adapters and repairs the usual causes of a lost internet connection. Each
''' member catches its own failures, so a missing Windows tool is a failure, never a crash.
''' </summary>
Module Module_FixNetwork

    ''' <summary>
    ''' (False, "") when an adapter other than loopback and tunnels is up. Otherwise (True, the text
    ''' that fits the first such adapter): disabled for one that is switched off, cable unplugged
    ''' when its medium is disconnected, disconnected or down for the rest.
    ''' </summary>
    Public Function CheckCableAndDisabledStatus(cableUnplugged As String, disabled As String, disconnected As String, down As String) As (Boolean, String)
        Try
            Dim adapters = NetworkInterface.GetAllNetworkInterfaces().Where(Function(adapter) adapter.NetworkInterfaceType <> NetworkInterfaceType.Loopback AndAlso adapter.NetworkInterfaceType <> NetworkInterfaceType.Tunnel).ToList()
            If adapters.Any(Function(adapter) adapter.OperationalStatus = OperationalStatus.Up) Then Return (False, "")
            Return (True, StatusText(adapters.Select(Function(adapter) adapter.OperationalStatus).FirstOrDefault(), DisabledAdapterNames().Count > 0, cableUnplugged, disabled, disconnected, down))
        Catch ex As Exception
            Return (True, ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' The text for an adapter that is not up. Windows reports an adapter whose cable is unplugged
    ''' (its medium disconnected) as Down, and one missing a component or a lower layer as NotPresent
    ''' or LowerLayerDown; a switched-off adapter is not listed at all, so netsh tells of it.
    ''' </summary>
    Friend Function StatusText(status As OperationalStatus, isDisabled As Boolean, cableUnplugged As String, disabled As String, disconnected As String, down As String) As String
        If isDisabled Then Return disabled
        Select Case status
            Case OperationalStatus.Down
                Return cableUnplugged
            Case OperationalStatus.NotPresent, OperationalStatus.LowerLayerDown
                Return down
            Case Else
                Return disconnected
        End Select
    End Function

    ''' <summary>
    ''' Names of the adapters that netsh lists as switched off.
    ''' </summary>
    Private Function DisabledAdapterNames() As List(Of String)
        Dim names As New List(Of String)
        Dim ok As Boolean
        Dim output = WMPCL.SystemCommandRunner.RunCmd("netsh interface show interface", ok)
        If Not ok Then Return names
        For Each line In output.Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
            Dim columns = line.Trim().Split(New Char() {" "c}, 4, StringSplitOptions.RemoveEmptyEntries)
            If columns.Length = 4 AndAlso columns(0).Equals("Disabled", StringComparison.OrdinalIgnoreCase) Then names.Add(columns(3).Trim())
        Next
        Return names
    End Function

    ''' <summary>
    ''' Enables each switched-off adapter; True when every one was enabled.
    ''' </summary>
    Public Function EnableDisabledNetworkAdapters() As Boolean
        Try
            Dim names = DisabledAdapterNames()
            If names.Count = 0 Then Return False
            Dim allEnabled = True
            For Each name In names
                Dim ok As Boolean
                WMPCL.SystemCommandRunner.RunCmd($"netsh interface set interface name=""{name}"" admin=enable", ok)
                allEnabled = allEnabled AndAlso ok
            Next
            Return allEnabled
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The usual Windows reset: Winsock, TCP/IP, a new DHCP lease and an empty DNS cache. True
    ''' when every step ran.
    ''' </summary>
    Public Function FixNetworkConnection() As Boolean
        Dim allRan = True
        For Each commandLine In {"netsh winsock reset", "netsh int ip reset", "ipconfig /release", "ipconfig /renew", "ipconfig /flushdns"}
            Dim ok As Boolean
            WMPCL.SystemCommandRunner.RunCmd(commandLine, ok)
            allRan = allRan AndAlso ok
        Next
        Return allRan
    End Function

    ''' <summary>
    ''' Restarts the DNS client, DHCP client and network location services.
    ''' </summary>
    Public Sub ResetNetworkServices()
        For Each name In {"Dnscache", "Dhcp", "NlaSvc"}
            Try
                Using service As New ServiceController(name)
                    If service.Status <> ServiceControllerStatus.Stopped Then
                        service.Stop()
                        service.WaitForStatus(ServiceControllerStatus.Stopped, TimeSpan.FromSeconds(15))
                    End If
                    service.Start()
                    service.WaitForStatus(ServiceControllerStatus.Running, TimeSpan.FromSeconds(15))
                End Using
            Catch
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Turns the user's proxy off.
    ''' </summary>
    Public Sub FixProxySettings()
        Try
            Using key = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Internet Settings")
                key.SetValue("ProxyEnable", 0, RegistryValueKind.DWord)
                key.DeleteValue("ProxyServer", False)
                key.DeleteValue("AutoConfigURL", False)
            End Using
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Puts the Windows hosts file back to its default content, keeping the old one as hosts.bak.
    ''' </summary>
    Public Sub FixHostsFile()
        Try
            Dim hostsPath = Path.Combine(Environment.SystemDirectory, "drivers\etc\hosts")
            If File.Exists(hostsPath) Then File.Copy(hostsPath, hostsPath & ".bak", True)
            File.WriteAllText(hostsPath, "# Copyright (c) 1993-2009 Microsoft Corp." & vbCrLf & "#" & vbCrLf & "# This is a sample HOSTS file used by Microsoft TCP/IP for Windows." & vbCrLf & "#" & vbCrLf & "# localhost name resolution is handled within DNS itself." & vbCrLf & "#	127.0.0.1       localhost" & vbCrLf & "#	::1             localhost" & vbCrLf)
        Catch
        End Try
    End Sub

End Module
