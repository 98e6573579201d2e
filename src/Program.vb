' Entry point that either runs one command-line task and exits, or starts the single resident
' instance. The install, uninstall and scan modes return before the single-instance mutex is
' created. The interactive path runs in order: mutex guard, network setup, clearing the stop flag
' and leftover *.old files, then a splash while signatures load and the service is ensured. The
' main form's handle is created before background workers start, and a formless message loop keeps
' the process alive. ExitApplication writes the stop flag before stopping workers and ending that
' loop.
Imports System.IO
Imports System.Net
Imports System.Threading

Public Module Program
    Private _mutex As Mutex

    Public ReadOnly Property StopFlagPath As String
        Get
            Return Path.Combine(AppPaths.BaseDir, "stop.flag")
        End Get
    End Property

    Public MainWindow As MainForm

    <STAThread()>
    Public Sub Main(args As String())
        ' ----- Modos no interactivos (tareas programadas) -----
        If args IsNot Nothing AndAlso args.Length > 0 Then
            ' Only the first argument is a command, and it is lowercased, so "/SCAN", "-scan" and
            ' "/scan" all match; any other first argument, such as "/startup", falls through to
            ' normal startup.
            Dim cmd As String = args(0).ToLowerInvariant()
            If cmd = "/installtask" OrElse cmd = "-installtask" Then
                ' Inscribe/actualiza el arranque con Windows (Registro del usuario)
                StartupManager.SetAutoStart(True)
                ' Clínica de USB: desactiva la ejecución automática de medios extraíbles.
                If Settings.Current.DisableWindowsAutorun Then
                    UsbGuard.ApplyWindowsAutorunPolicy(apply:=True)
                End If
                Return
            ElseIf cmd = "/uninstalltask" OrElse cmd = "-uninstalltask" Then
                UsbGuard.ApplyWindowsAutorunPolicy(apply:=False)
                StartupManager.CleanupOldArtifacts()
                Return
            ElseIf cmd = "/scan" OrElse cmd = "-scan" Then
                ' "/scan" with no path argument does nothing and exits.
                If args.Length >= 2 Then
                    RunScanMode(args(1))
                End If
                Return
            End If
        End If

        ' ----- Doble ejecución: si ya está abierto, avisar y salir -----
        Dim created As Boolean
        ' The created flag tells whether this process made the named mutex. Keeping it in a
        ' module-level field keeps it referenced for the life of the process.
        _mutex = New Mutex(True, "LannoRen_SingleInstance", created)
        If Not created Then
            MessageBox.Show("LannoRen ya se está ejecutando (ver ícono junto al reloj).",
                            "Ixdario", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' Habilita TLS 1.2 y TLS 1.3 (12288) y optimiza conexiones salientes
        ServicePointManager.SecurityProtocol =
            SecurityProtocolType.Tls12 Or SecurityProtocolType.Tls13
        ' Raises the per-host limit on simultaneous outgoing connections to 8.
        ServicePointManager.DefaultConnectionLimit = 8

        ' Limpia un posible flag de parada esperada.
        Try
            ' ExitApplication writes this flag; deleting it at launch keeps a flag left by an
            ' earlier deliberate exit from affecting this run.
            If File.Exists(StopFlagPath) Then File.Delete(StopFlagPath)
        Catch
        End Try

        ' Borra restos de actualizaciones anteriores (*.old)
        Try
            ' Each locked file is skipped on its own, while a failure listing the folder skips the
            ' whole cleanup.
            For Each f In Directory.GetFiles(Path.GetDirectoryName(AppPaths.ExePath), "*.old")
                Try
                    File.Delete(f)
                Catch
                End Try
            Next
        Catch
        End Try

        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)
        ' Exceptions on the UI thread are logged by this handler instead of ending the process.
        AddHandler Application.ThreadException,
            Sub(s, e) Logger.Write("Error no controlado: " & e.Exception.ToString())

        ' "/startup" may appear at any argument position; when present the main window starts
        ' hidden.
        Dim fromStartup As Boolean = args.Any(
            Function(a) a.Equals("/startup", StringComparison.OrdinalIgnoreCase))

        Dim cfg As Settings = Settings.Current

        ' --------- Splash + arranque del servicio ----------
        Using splash As New SplashForm()
            splash.Show()
            Application.DoEvents()
            splash.SetStatus("Cargando base de firmas...")
            SignatureDatabase.LoadFromDisk()
            ExclusionsFile.EnsureDefault()

            splash.SetStatus("Verificando el servicio...")
            Try
                ' Existence is checked before EnsureInstalledAndRunning, so serviceIsNew reflects
                ' the state before installation. Any failure in this block is swallowed and
                ' startup continues.
                Dim serviceIsNew As Boolean = Not ServiceManager.Exists()
                ServiceManager.EnsureInstalledAndRunning()
                StartupManager.CleanupOldArtifacts()
                ' Si el servicio se acaba de instalar, aplica la clínica de USB.
                If serviceIsNew AndAlso cfg.DisableWindowsAutorun Then
                    UsbGuard.ApplyWindowsAutorunPolicy(apply:=True)
                End If
            Catch
            End Try

            splash.SetStatus("Iniciando protección...")
            MainWindow = New MainForm()
            ' Fuerza la creación del HANDLE de la ventana aquí, con la UI todavía
            ' normal, para que más tarde BeginInvoke desde los hilos de fondo
            ' funcione correctamente.
            Dim handle As IntPtr = MainWindow.Handle

            SystemMonitor.Sample()
            ' The background scanner is tied to the real-time setting; when it is off, neither
            ' starts.
            If cfg.RealTimeProtection Then
                RealTimeProtection.Start()
                ' Escaneo en segundo plano adaptativo, ligado a esta misma
                ' opción (real‑time).
                BackgroundScanner.Start()
            End If

            ' Leaving the Using block disposes the splash before the main window is shown.
            splash.SetStatus("Listo")
            splash.WaitMinimum(2500)
        End Using

        ' Los USB que ya estén conectados se escanean en cuanto arranque
        UsbGuard.CheckAllRemovable()

        If Not fromStartup Then
            MainWindow.ShowWindow()
        End If
        MainWindow.StartBackgroundTasks()
        ' An empty ApplicationContext runs a message loop that no form owns, so closing the main
        ' window does not end the process; Application.Exit in ExitApplication does.
        Application.Run(New ApplicationContext())
    End Sub

    ''' <summary>
    ''' Runs in a separate process that holds no mutex, so it can run alongside the resident
    ''' instance; it loads the signature database itself.
    ''' </summary>
    Private Sub RunScanMode(filePath As String)
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)

        Try
            If Not File.Exists(filePath) Then
                MessageBox.Show("No se encontró el archivo:" & vbCrLf & filePath,
                                "LannoRen System", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            SignatureDatabase.LoadFromDisk()

            ' Escaneo manual del archivo indicado.
            Dim scanner As New Scanner() With {.ScanAllFiles = True}
            ' A Nothing result means no threat was found.
            Dim result As ScanResult = scanner.ScanFile(filePath)

            If result Is Nothing Then
                MessageBox.Show("El archivo está limpio." & vbCrLf & vbCrLf & Path.GetFileName(filePath),
                                "LannoRen System", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                ' The user's choice is applied first, and a follow-up message appears only when
                ' that choice was quarantine.
                Dim dec As ThreatDecision = ThreatAlertForm.Ask(result, ThreatSource.ManualScan)
                ThreatHandler.ApplyDecision(result, dec)
                If dec.Action = ThreatAction.Quarantine Then
                    MessageBox.Show(If(dec.Quarantined,
                                       "Amenaza enviada a cuarentena." & vbCrLf &
                                       "Si el programa estaba en ejecución, se cerró.",
                                       "No se pudo poner en cuarentena el archivo."),
                                    "LannoRen System", MessageBoxButtons.OK,
                                    If(dec.Quarantined, MessageBoxIcon.Information, MessageBoxIcon.Warning))
                End If
            End If
        Catch ex As Exception
            ' Any exception during the scan is shown in a dialog and does not crash the process.
            MessageBox.Show("Error al analizar: " & ex.Message,
                            "LannoRen System", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Public Sub ExitApplication()
        ' ACTIVA FLAG PARA EVITAR BUCLE
        Try
            ' The flag content is a timestamp; Main deletes the file on the next launch.
            File.WriteAllText(StopFlagPath, DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"))
        Catch
        End Try

        ' DETIENE TAREAS
        Try
            BackgroundScanner.Stop()
            RealTimeProtection.Stop()
            ' MainWindow is Nothing in command-line modes, hence the null-conditional call. All
            ' three stops share one Try, so an exception skips the remaining ones.
            MainWindow?.DisposeTray()
        Catch
        End Try

        ' Ends the message loop started by Application.Run in Main.
        Application.Exit()
    End Sub
End Module
