''' <summary>
''' Stand-in for Windows' sc.exe (the service control manager's command line), for the commands
''' that ServiceManager sends: create, description, failure, start, stop, delete and query.
''' A service is a file in its own folder; "start" runs its binPath under Debian's mono-service,
''' whose lock file holds the process id that query and stop read.
''' </summary>
Module ScStub
    Private ReadOnly StateDir As String =
        Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "sc-stub")

    Function Main(args As String()) As Integer
        Directory.CreateDirectory(StateDir)
        If args.Length < 2 Then
            Console.WriteLine("Uso: sc <create|description|failure|start|stop|delete|query> servicio [opciones]")
            Return 1639
        End If
        Dim cmd = args(0).ToLowerInvariant(), name = args(1)
        Dim svcFile = Path.Combine(StateDir, name & ".svc"), lockFile = Path.Combine(StateDir, name & ".lock")
        If cmd <> "create" AndAlso Not File.Exists(svcFile) Then
            Console.WriteLine("[SC] OpenService FAILED 1060:" & vbCrLf & vbCrLf & "The specified service does not exist as an installed service.")
            Return 1060
        End If
        Select Case cmd
            Case "create"
                If File.Exists(svcFile) Then
                    Console.WriteLine("[SC] CreateService FAILED 1073:" & vbCrLf & vbCrLf & "The specified service already exists.")
                    Return 1073
                End If
                ' Options come as "key=" followed by the value, e.g. binPath= "C:\x.exe".
                Dim lines As New List(Of String)
                For i = 2 To args.Length - 2 Step 2
                    lines.Add(args(i).TrimEnd("="c).ToLowerInvariant() & "=" & args(i + 1))
                Next
                File.WriteAllLines(svcFile, lines)
                Console.WriteLine("[SC] CreateService SUCCESS")
            Case "description", "failure"
                Console.WriteLine("[SC] ChangeServiceConfig2 SUCCESS")
            Case "start"
                If Running(lockFile) > 0 Then
                    Console.WriteLine("[SC] StartService FAILED 1056:" & vbCrLf & vbCrLf & "An instance of the service is already running.")
                    Return 1056
                End If
                Dim binPath = File.ReadAllLines(svcFile).First(Function(l) l.StartsWith("binpath=")).Substring(8)
                Process.Start(New ProcessStartInfo("mono-service",
                    String.Format("-l:""{0}"" -d:""{1}"" -n:{2} ""{3}""", lockFile, Path.GetDirectoryName(binPath), name, binPath)) With {.UseShellExecute = False}).WaitForExit()
                ' mono-service goes to the background and writes its process id into the lock file.
                For i = 1 To 50
                    If Running(lockFile) > 0 Then Exit For
                    Threading.Thread.Sleep(100)
                Next
                Query(name, lockFile)
            Case "stop"
                Dim pid = Running(lockFile)
                If pid = 0 Then
                    Console.WriteLine("[SC] ControlService FAILED 1062:" & vbCrLf & vbCrLf & "The service has not been started.")
                    Return 1062
                End If
                Process.Start("kill", "-TERM " & pid).WaitForExit()
                For i = 1 To 50
                    If Running(lockFile) = 0 Then Exit For
                    Threading.Thread.Sleep(100)
                Next
                Query(name, lockFile)
            Case "delete"
                File.Delete(svcFile)
                Console.WriteLine("[SC] DeleteService SUCCESS")
            Case "query"
                Query(name, lockFile)
            Case Else
                Console.WriteLine("[SC] Comando no reconocido: " & cmd)
                Return 1639
        End Select
        Return 0
    End Function

    Private Sub Query(name As String, lockFile As String)
        Dim alive = Running(lockFile) > 0
        Console.WriteLine(vbCrLf & "SERVICE_NAME: " & name)
        Console.WriteLine("        TYPE               : 10  WIN32_OWN_PROCESS")
        Console.WriteLine("        STATE              : " & If(alive, "4  RUNNING", "1  STOPPED"))
    End Sub

    ''' <summary>The process id from the lock file while that process lives; 0 otherwise.</summary>
    Private Function Running(lockFile As String) As Integer
        Try
            Dim pid = CInt(File.ReadAllText(lockFile).Trim())
            If Directory.Exists("/proc/" & pid) Then Return pid
        Catch
        End Try
        Return 0
    End Function
End Module
