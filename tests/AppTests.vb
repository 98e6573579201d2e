''' <summary>
''' Checks program behaviour outside scanning: the password in settings, CPU and memory sampling,
''' the monthly activity log, installing and removing the watchdog service through sc.exe, and
''' exiting. The constructor runs ResetState before every test, because xUnit builds a new instance
''' for each one, and keeps the work folder it returns. The shared collection name makes xUnit run
''' these tests one after another with the other classes of that collection, since all of them
''' change the same static settings, logs and service.
''' </summary>
<Collection("Ixdario")>
Public Class AppTests
    Private ReadOnly _work As String

    Public Sub New()
        _work = ResetState()
    End Sub

    <Fact>
    Public Sub Password_is_set_verified_and_removed()
        ' When no password is set, any string passes. Verify rejects a wrong or Nothing password
        ' only after SetPassword has stored one, and setting the empty string turns the check off
        ' again.
        Assert.True(PasswordManager.Verify("cualquiera"))
        PasswordManager.SetPassword("1234")
        Assert.True(PasswordManager.IsEnabled)
        Assert.True(PasswordManager.Verify("1234"))
        Assert.False(PasswordManager.Verify("4321"))
        Assert.False(PasswordManager.Verify(Nothing))
        ' The settings file may not contain the password text itself.
        Assert.DoesNotContain("1234", File.ReadAllText(AppPaths.SettingsFile))
        PasswordManager.SetPassword("")
        Assert.False(PasswordManager.IsEnabled)
        Assert.True(PasswordManager.Verify("4321"))
    End Sub

    <Fact>
    Public Sub System_load_is_measured_from_two_samples()
        ' Two samples are taken around a busy loop of about 400 ms, so the CPU reading can reach
        ' the lower bound of 0.001 percent.
        SystemMonitor.Sample()
        Dim until = Date.Now.AddMilliseconds(400), x As Double
        Do While Date.Now < until
            x += Math.Sqrt(x + 1)
        Loop
        SystemMonitor.Sample()
        Assert.InRange(SystemMonitor.CpuPercent, 0.001, 100)
        Assert.InRange(SystemMonitor.Cpu10MinAverage, 0, 100)
        Assert.InRange(SystemMonitor.MemoryLoadPercent, 1, 100)
        Assert.True(SystemMonitor.TotalPhysicalMB > 0)
        Assert.InRange(SystemMonitor.UsedPhysicalMB, 1, SystemMonitor.TotalPhysicalMB)
        Assert.True(SystemMonitor.OwnMemoryMB > 0)
        Assert.True(SystemMonitor.IdleSeconds >= 0)
    End Sub

    <Fact>
    Public Sub Activity_log_goes_to_the_monthly_file_and_to_the_listeners()
        Dim seen As String = Nothing
        Dim handler As Logger.LogAddedEventHandler = Sub(l) seen = l
        AddHandler Logger.LogAdded, handler
        Logger.Write("prueba de registro")
        RemoveHandler Logger.LogAdded, handler
        Assert.EndsWith("  prueba de registro", seen)
        ' The log file name is the prefix plus the current year and month as six digits (yyyyMM),
        ' so the line must appear in this month's file.
        Assert.Contains(seen, File.ReadAllLines(Path.Combine(AppPaths.LogsDir, "ixdario_" & Date.Now.ToString("yyyyMM") & ".log")))
    End Sub

    <Fact>
    Public Sub Installtask_starts_the_watchdog_service_and_sets_the_autorun_policy()
        ' sc.exe is the stand-in of stubs/, on PATH through stubs/env.sh. Without a display, the
        ' LannoRen that the service opens ends at its splash, before it reaches the service.
        Dim display = Environment.GetEnvironmentVariable("DISPLAY")
        ' The previous DISPLAY value is put back in the Finally block, so later tests that open
        ' windows still see it.
        Environment.SetEnvironmentVariable("DISPLAY", Nothing)
        Dim policy = "Software\Microsoft\Windows\CurrentVersion\Policies\Explorer"
        Try
            ' /installtask must leave the service running and set both Explorer autorun policy
            ' values, and /uninstalltask must remove NoAutorun again.
            RunLannoRen("/installtask")
            Assert.Equal("En ejecución", ServiceManager.StatusText())
            Using k = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(policy)
                Assert.Equal(&HFF, k.GetValue("NoDriveTypeAutoRun"))
                Assert.Equal(1, k.GetValue("NoAutorun"))
            End Using
            RunLannoRen("/uninstalltask")
            Using k = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(policy)
                Assert.Null(k.GetValue("NoAutorun"))
            End Using
        Finally
            ' Cleanup runs even when an assertion fails. It removes the service, restores DISPLAY
            ' and kills any LannoRen the service left running, so the final check finds "No
            ' instalado".
            ServiceManager.Remove()
            Environment.SetEnvironmentVariable("DISPLAY", display)
            For Each pid In LannoRenPids()
                Process.GetProcessById(pid).Kill()
            Next
        End Try
        Assert.Equal("No instalado", ServiceManager.StatusText())
    End Sub

    ''' <summary>Runs a mode of the program from the tests' build folder, beside Dam32Service.exe.</summary>
    Private Shared Sub RunLannoRen(mode As String)
        ' A mode that has not exited within 60 seconds fails the test instead of hanging it.
        Using p = Process.Start(New ProcessStartInfo(Path.Combine(TestBin, "LannoRen.exe"), mode) With {.UseShellExecute = False})
            Assert.True(p.WaitForExit(60000))
        End Using
    End Sub

    ''' <summary>The LannoRen processes that the service started (their command line names the exe).</summary>
    Private Shared Function LannoRenPids() As IEnumerable(Of Integer)
        ' Numeric directory names under /proc are process ids. A process whose cmdline cannot be
        ' read, for example because it has just exited, is skipped by the Catch.
        Return Directory.GetDirectories("/proc").Where(Function(d) Integer.TryParse(Path.GetFileName(d), Nothing)).
            Where(Function(d)
                      Try
                          Return File.ReadAllText(Path.Combine(d, "cmdline")).Contains("LannoRen.exe")
                      Catch
                          Return False
                      End Try
                  End Function).Select(Function(d) CInt(Path.GetFileName(d))).ToList()
    End Function

    <Fact>
    Public Sub Exit_writes_the_stop_flag_and_stops_the_protection()
        Settings.Current.RealTimeFolders.Clear()
        Settings.Current.RealTimeFolders.Add(_work)
        RealTimeProtection.Start()
        Assert.True(RealTimeProtection.IsRunning)
        ' ExitApplication must both leave the stop flag file and stop the real-time protection
        ' started just above.
        Program.ExitApplication()
        Assert.True(File.Exists(Program.StopFlagPath))
        Assert.False(RealTimeProtection.IsRunning)
    End Sub
End Class
