Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' Each job run through the main window's Start, as a user runs it.
''' </summary>
Public Class JobTests

    ''' <summary>
    ''' Deletes every subkey under the given hive but leaves the hive's own values. The tests call
    ''' it before the driver opens the window, so the job starts from a registry with no keys there.
    ''' </summary>
    Private Shared Sub EmptyKey(root As RegistryKey)
        For Each name In root.GetSubKeyNames()
            root.DeleteSubKeyTree(name)
        Next
    End Sub

    ''' <summary>
    ''' On an emptied classes root, the first run must repair ten associations, log the one for LNK,
    ''' and leave an explorer.exe entry in calls.log. A second run on the same driver must then find
    ''' all associations healthy, so the check has to read back what the repair wrote.
    ''' </summary>
    <Fact>
    Public Sub FileAssociationsAreRepairedOnAnEmptyRegistryThenHealthy()
        EmptyKey(Registry.ClassesRoot)
        Using driver As New FormDriver()
            driver.RunOnly("checkfileassociations")
            Assert.Equal("Fixed 10 file association error(s)", driver.Result("checkfileassociations"))
            Assert.Contains("File association repaired: LNK", driver.Logs())
            Assert.Contains("explorer.exe", driver.Calls())
            driver.RunOnly("checkfileassociations")
            Assert.Equal("File associations are healthy", driver.Result("checkfileassociations"))
        End Using
    End Sub

    <Fact>
    Public Sub WmiIsHealthyWhenWmicAnswersElseRepaired()
        Using driver As New FormDriver()
            driver.Answer("wmic", "Caption" & vbLf & "Microsoft Windows 11 Pro" & vbLf)
            driver.RunOnly("rebuildwmi")
            Assert.Equal("WMI is healthy", driver.Result("rebuildwmi"))
            Assert.DoesNotContain("winmgmt", driver.Calls())

            ' An empty answer with exit code 1 must lead to all three winmgmt repository steps.
            ' Each is checked in calls.log by its switch; their order is not checked.
            driver.Answer("wmic", "", 1)
            driver.RunOnly("rebuildwmi")
            Assert.Equal("Repair completed. Please restart.", driver.Result("rebuildwmi"))
            Assert.Contains("winmgmt /verifyrepository", driver.Calls())
            Assert.Contains("winmgmt /salvagerepository", driver.Calls())
            Assert.Contains("winmgmt /resetrepository", driver.Calls())

            ' A wmic that answers but never ends, as its exit code comes through a pipe that no one
            ' writes, is unhealthy once its 15 seconds are over.
            driver.Answer("wmic", "Caption" & vbLf & "Microsoft Windows 11 Pro" & vbLf)
            ' Even with winmgmt failing, the expected result is still the completed repair. So
            ' after a wmic that does not end, the result does not depend on winmgmt's exit code.
            driver.Answer("winmgmt", "", 1)
            Dim neverEnds = Path.Combine(driver.State, "wmic.exit")
            File.Delete(neverEnds)
            ' mkfifo cannot create a path that already exists, hence the delete first. The test
            ' waits for mkfifo to finish before it starts the run.
            Process.Start("mkfifo", $"""{neverEnds}""").WaitForExit()
            driver.RunOnly("rebuildwmi")
            Assert.Equal("Repair completed. Please restart.", driver.Result("rebuildwmi"))
            ' Opening a FIFO for writing blocks until some process has it open for reading. The 0
            ' written here releases any reader still waiting on wmic.exit before the driver
            ' deletes the folder.
            File.WriteAllText(neverEnds, "0")
        End Using
    End Sub

    <Fact>
    Public Sub AllVolumesRepairsTheUnhealthyOnes()
        Using driver As New FormDriver()
            ' Three volumes: C is Healthy, D is in Warning, and one Warning volume has no letter.
            ' Only D is counted, which gives "1 volume(s) Repaired" and a chkdsk D: /f /x run
            ' through cmd.exe.
            driver.Answer("powershell.exe", "[{""DriveLetter"":""C"",""HealthStatus"":""Healthy""},{""DriveLetter"":""D"",""HealthStatus"":""Warning""},{""DriveLetter"":null,""HealthStatus"":""Warning""}]")
            driver.RunOnly("checkallvolumeshealth")
            Assert.Equal("1 volume(s) Repaired", driver.Result("checkallvolumeshealth"))
            Assert.Contains("cmd.exe /c chkdsk D: /f /x", driver.Calls())

            ' The PowerShell answer still lists D as unhealthy, but cmd.exe now exits with 2. The
            ' single repair fails, and the result takes the form repaired/found: 0/1.
            driver.Answer("cmd.exe", "", 2)
            driver.RunOnly("checkallvolumeshealth")
            Assert.Equal("0/1 volume(s) Repaired", driver.Result("checkallvolumeshealth"))

            ' With only healthy volumes in the answer, the result must be the healthy message.
            driver.Answer("powershell.exe", "[{""DriveLetter"":""C"",""HealthStatus"":""Healthy""}]")
            driver.RunOnly("checkallvolumeshealth")
            Assert.Equal("All volumes are healthy", driver.Result("checkallvolumeshealth"))
        End Using
    End Sub

    <Fact>
    Public Sub ConsoleJobsEndWithTheirErrorWhereNoPseudoConsoleExists()
        Using driver As New FormDriver()
            ' Each of the three console jobs must end with some text in its result cell. Neither
            ' an image nor a hosted control may be left in that cell, and the log must hold one
            ' failure line per tool.
            driver.RunOnly("scanrestorehealth", "scanrepairsystemfiles", "checkdisk")
            For Each tag In {"scanrestorehealth", "scanrepairsystemfiles", "checkdisk"}
                Assert.NotEqual("", driver.Result(tag))
                Assert.Null(driver.Row(tag).Cells(1).Images.Image)
                Assert.Null(driver.Row(tag).Cells(1).HostedControl)
            Next
            For Each failure In {"DISM failed: ", "SFC failed: ", "CHKDSK failed: "}
                Assert.Contains(failure, driver.Logs())
            Next
        End Using
    End Sub

    <Fact>
    Public Sub InternetIsHealthyWithALocalServerElseProxyAndHostsAreRepaired()
        ' CLICKFIXER_NET_HOST sends every ping and web request of InternetConnectionCheck to this
        ' loopback port, where the listener below answers.
        Dim port = FreePort()
        Environment.SetEnvironmentVariable("CLICKFIXER_NET_HOST", $"127.0.0.1:{port}")
        Using driver As New FormDriver(), listener As New HttpListener()
            listener.Prefixes.Add($"http://127.0.0.1:{port}/")
            listener.Start()
            ' Answers every request with status 200 until listener.Stop makes GetContext throw,
            ' which ends the loop. The thread runs in the background, so it cannot keep the test
            ' process alive.
            Dim server = New Thread(Sub()
                                        Try
                                            Do
                                                Dim context = listener.GetContext()
                                                context.Response.StatusCode = 200
                                                context.Response.Close()
                                            Loop
                                        Catch
                                        End Try
                                    End Sub) With {.IsBackground = True}
            server.Start()
            driver.RunOnly("checknetwork")
            Assert.Equal("Internet connection is healthy", driver.Result("checknetwork"))
            ' Once the listener stops, nothing answers on the port, so the next run finds no
            ' connection.
            listener.Stop()

            ' With ProxyEnable set to 1 and no server, the job must report no connection and log
            ' its proxy and HOSTS repair. It must also leave ProxyEnable at 0.
            Registry.SetValue("HKEY_CURRENT_USER\Software\Microsoft\Windows\CurrentVersion\Internet Settings", "ProxyEnable", 1)
            driver.RunOnly("checknetwork")
            Assert.Equal("No internet connection", driver.Result("checknetwork"))
            Assert.Contains("Repairing proxy and HOSTS settings", driver.Logs())
            Assert.Equal(0, Registry.GetValue("HKEY_CURRENT_USER\Software\Microsoft\Windows\CurrentVersion\Internet Settings", "ProxyEnable", Nothing))
        End Using
    End Sub

    ''' <summary>
    ''' Binding to port 0 lets the system pick a free loopback port, which is read back from
    ''' LocalEndpoint. Assigning to FreePort sets the return value, and stopping the probe frees the
    ''' port for HttpListener.
    ''' </summary>
    Private Shared Function FreePort() As Integer
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        FreePort = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
    End Function

    <Fact>
    Public Sub PermissionJobsAreHealthyOnAnOrdinaryHome()
        Using driver As New FormDriver()
            ' Under the test run's own home and registry, both permission checks must find
            ' nothing. The next test breaks this baseline on purpose.
            driver.RunOnly("checkfolderpermissions", "checkregistrypermissions")
            Assert.Equal("System folder permissions are healthy", driver.Result("checkfolderpermissions"))
            Assert.Equal("Registry key permissions are healthy", driver.Result("checkregistrypermissions"))
        End Using
    End Sub

    ''' <summary>
    ''' Even root may not create a file in /sys/kernel, so a Documents folder that leads there is
    ''' refused; Mono keeps no access control lists, so its repair fails.
    ''' </summary>
    <Fact>
    Public Sub AFolderThatRefusesAccessIsFoundAndItsFailedRepairCounted()
        Dim documents = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "Documents")
        ' Makes Documents a symbolic link to /sys/kernel. The folder then resolves but refuses
        ' file creation.
        Dim link = Process.Start("ln", $"-s /sys/kernel ""{documents}""")
        link.WaitForExit()
        Try
            Using driver As New FormDriver()
                driver.RunOnly("checkfolderpermissions")
                ' One issue found and one failed repair give this combined result. The log must
                ' name the folder in both the detection line and the failure line.
                Assert.Equal("Detected 1 permission error(s), but repair failed", driver.Result("checkfolderpermissions"))
                Assert.Contains($"Folder permission issue detected: {documents}", driver.Logs())
                Assert.Contains($"Folder permission repair failed: {documents}", driver.Logs())
            End Using
        Finally
            ' Deleting the path removes only the link, not /sys/kernel. Because it sits in
            ' Finally, this happens even when an assertion fails.
            File.Delete(documents)
        End Try
    End Sub

    <Fact>
    Public Sub ExplorerShellIsRestoredOnAnEmptyRegistryAndEachCheckFindsAndRepairs()
        ' With both the classes root and the local machine hive emptied, the first run must report
        ' Repaired. The second run on the same driver must then find everything healthy.
        EmptyKey(Registry.ClassesRoot)
        EmptyKey(Registry.LocalMachine)
        Using driver As New FormDriver()
            driver.RunOnly("checkexplorershell")
            Assert.Equal("Repaired", driver.Result("checkexplorershell"))
            driver.RunOnly("checkexplorershell")
            Assert.Equal("File Explorer and Shell settings are healthy", driver.Result("checkexplorershell"))

            Const advanced = "HKEY_CURRENT_USER\Software\Microsoft\Windows\CurrentVersion\Explorer\Advanced"
            Const explorerIfeo = "HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows NT\CurrentVersion\Image File Execution Options\explorer.exe"
            ' Three tampered settings: LaunchTo set to 7, a Debugger under explorer.exe's Image
            ' File Execution Options, and a Directory\shell default of cmd. One run must log each
            ' of them and restore LaunchTo to 1, remove the Debugger and set the default to none.
            Registry.SetValue(advanced, "LaunchTo", 7)
            Registry.SetValue(explorerIfeo, "Debugger", "C:\evil.exe")
            Registry.SetValue("HKEY_CLASSES_ROOT\Directory\shell", "", "cmd")
            driver.RunOnly("checkexplorershell")
            Assert.Equal("Repaired", driver.Result("checkexplorershell"))
            Assert.Contains("Invalid LaunchTo: 7", driver.Logs())
            Assert.Contains("IFEO hijack on explorer.exe: Debugger = C:\evil.exe", driver.Logs())
            Assert.Contains("HKEY_CLASSES_ROOT\Directory\shell (Default) is ""cmd""", driver.Logs())
            Assert.Equal(1, Registry.GetValue(advanced, "LaunchTo", Nothing))
            Assert.Null(Registry.GetValue(explorerIfeo, "Debugger", Nothing))
            Assert.Equal("none", Registry.GetValue("HKEY_CLASSES_ROOT\Directory\shell", "", Nothing))

            ' An empty file named Broken.lnk among the pinned taskbar shortcuts must count as one
            ' issue that needs manual action. The Finally deletes it so that it does not stay in
            ' the home the tests share.
            Dim pinned = Directory.CreateDirectory(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Microsoft", "Internet Explorer", "Quick Launch", "User Pinned", "TaskBar")).FullName
            File.WriteAllText(Path.Combine(pinned, "Broken.lnk"), "")
            Try
                driver.RunOnly("checkexplorershell")
                Assert.Equal("Detected 1 issue(s); manual action may be required (see log)", driver.Result("checkexplorershell"))
            Finally
                File.Delete(Path.Combine(pinned, "Broken.lnk"))
            End Try
        End Using
    End Sub

End Class
