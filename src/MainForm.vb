''' <summary>
''' Ventana principal de Ixdario: barra lateral con las páginas Estado, Análisis, Cuarentena,
''' Actualización y Configuración, más el ícono junto al reloj. Cerrarla solo la oculta; el
''' proceso sigue en el ApplicationContext de Program.Main.
''' </summary>
Public Class MainForm
    Inherits Form

    ''' <summary>
    ''' The sidebar button that is currently highlighted. The hover handlers leave it alone so its
    ''' active color stays, and ShowPage resets the previous one to the plain sidebar color before
    ''' switching.
    ''' </summary>
    Private _activeButton As Button
    ''' <summary>
    ''' Holds the scanner of the most recent manual scan; StartScan replaces it each time. The
    ''' Cancel handler reaches it with ?. so a click before any scan does nothing.
    ''' </summary>
    Private _scanner As Scanner
    ' Decision marked "Aplicar a todas" in the current manual scan; Nothing until then.
    Private _sessionDecision As ThreatDecision
    ''' <summary>
    ''' Counts the files quarantined in the current manual scan. StartScan resets it, OnScanThreat
    ''' increments it on the scan thread, and ScanFinished reports it.
    ''' </summary>
    Private _scanQuarantined As Integer
    ''' <summary>
    ''' True while a signature update runs. UpdateSignatures returns early while it is set, and the
    ''' automatic program check waits on it before saving settings. It is cleared through UI, on the
    ''' UI thread.
    ''' </summary>
    Private _updatingSignatures As Boolean
    ''' <summary>
    ''' Set while ShowPage copies the saved options into the checkboxes, so their CheckedChanged
    ''' handlers neither save settings nor start or stop anything for those assignments.
    ''' </summary>
    Private _loadingSettings As Boolean
    ''' <summary>
    ''' Counts OnTick calls. With Mod 15 the service state is read on the first tick and then on
    ''' every fifteenth; at 2000 ms that is every 30 s.
    ''' </summary>
    Private _ticks As Integer

    ''' <summary>
    ''' Builds the pages, sidebar and tray icon, subscribes to the static events, fills the first
    ''' data and creates both timers without starting them; StartBackgroundTasks starts them.
    ''' </summary>
    Public Sub New()
        Text = "LannoRen System"
        Icon = AppPaths.LoadAppIcon()
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(960, 620)
        MinimumSize = New Size(800, 520)
        BackColor = Theme.Background
        Font = Theme.NormalFont

        ' ----- Páginas -----
        _content = New Panel() With {.Dock = DockStyle.Fill, .Padding = New Padding(28, 20, 20, 20)}

        ' These labels start empty and are filled by RefreshStatus at the end of the constructor
        ' and on each tick.
        _pageStatus = NewPage("Estado", "Resumen de la protección de este equipo.")
        _lblProtection = AddInfo(_pageStatus, Theme.BoldFont)
        _lblBackground = AddInfo(_pageStatus)
        _lblSignatures = AddInfo(_pageStatus)
        _lblService = AddInfo(_pageStatus)
        AddHeading(_pageStatus, "Carga del sistema")
        ' AddMeter returns the bar and hands its value label back through the ByRef argument, so
        ' each call sets two fields; RefreshMeters writes both.
        _meterCpu = AddMeter(_pageStatus, "CPU", _lblCpu)
        _meterCpu10 = AddMeter(_pageStatus, "CPU (10 minutos)", _lblCpu10)
        _meterMemory = AddMeter(_pageStatus, "Memoria del equipo", _lblMemory)
        _meterOwn = AddMeter(_pageStatus, "Memoria de Ixdario", _lblOwn)
        AddHeading(_pageStatus, "Detecciones recientes")
        ' IntegralHeight False keeps the exact 64 px height instead of shrinking the list to whole
        ' rows.
        _lstDetections = New ListBox() With {.Size = New Size(680, 64), .IntegralHeight = False}
        _pageStatus.Controls.Add(_lstDetections)
        AddHeading(_pageStatus, "Registro de actividad")
        _lstLog = New ListBox() With {.Size = New Size(680, 130), .IntegralHeight = False, .HorizontalScrollbar = True}
        _pageStatus.Controls.Add(_lstLog)

        _pageScan = NewPage("Análisis", "Analizá las carpetas que elijas con la base de firmas y la heurística.")
        _btnScan = Theme.MakeButton("Elegir carpeta y analizar")
        _btnCancelScan = Theme.MakeButton("Cancelar", False)
        _btnCancelScan.Enabled = False
        AddHandler _btnScan.Click, Sub() ChooseAndScan()
        ' The ?. makes a click harmless while no scanner exists yet.
        AddHandler _btnCancelScan.Click, Sub() _scanner?.Cancel()
        _pageScan.Controls.Add(Row(_btnScan, _btnCancelScan))
        _lblScanProgress = AddInfo(_pageScan)
        _lblScanSummary = AddInfo(_pageScan, Theme.BoldFont)
        _lblScanSummary.Name = "lblScanSummary"

        _pageQuarantine = NewPage("Cuarentena", "Archivos aislados. Podés recuperarlos, excluirlos o eliminarlos definitivamente.")
        ' With MultiSelect off, SelectedEntry only needs the first selected item; HideSelection
        ' off keeps the chosen row visible while a button has the focus.
        _lvQuarantine = New ListView() With {.View = View.Details, .FullRowSelect = True, .MultiSelect = False, .HideSelection = False, .Size = New Size(680, 300)}
        _lvQuarantine.Columns.Add("Fecha", 130)
        _lvQuarantine.Columns.Add("Amenaza", 200)
        _lvQuarantine.Columns.Add("Ubicación original", 340)
        _pageQuarantine.Controls.Add(_lvQuarantine)
        Dim btnRestore = Theme.MakeButton("Recuperar")
        Dim btnRestoreExclude = Theme.MakeButton("Recuperar y excluir", False)
        Dim btnDelete = Theme.MakeButton("Eliminar", False)
        Dim btnVt = Theme.MakeButton("VirusTotal", False)
        AddHandler btnRestore.Click, Sub() RestoreSelected(False)
        AddHandler btnRestoreExclude.Click, Sub() RestoreSelected(True)
        AddHandler btnDelete.Click, Sub() DeleteSelected()
        ' SelectedEntry shows a message and returns Nothing when no row is chosen, so the
        ' VirusTotal window opens only for a real entry.
        AddHandler btnVt.Click, Sub()
                                    Dim e = SelectedEntry()
                                    If e IsNot Nothing Then VirusTotalForm.ShowForQuarantine(Me, e)
                                End Sub
        _pageQuarantine.Controls.Add(Row(btnRestore, btnRestoreExclude, btnDelete, btnVt))

        _pageUpdate = NewPage("Actualización", "Firmas, versión del programa y VirusTotal.")
        _btnUpdateSignatures = Theme.MakeButton("Actualizar firmas")
        AddHandler _btnUpdateSignatures.Click, Sub() UpdateSignatures()
        _pageUpdate.Controls.Add(_btnUpdateSignatures)
        _lblUpdateStatus = AddInfo(_pageUpdate)
        _btnCheckProgram = Theme.MakeButton("Buscar actualización", False)
        AddHandler _btnCheckProgram.Click, Sub() CheckProgramUpdate()
        _pageUpdate.Controls.Add(_btnCheckProgram)
        _lblProgramStatus = AddInfo(_pageUpdate)
        ' The label first shows the installed version; CheckProgramUpdate and ApplyProgramUpdate
        ' later overwrite it with their results.
        _lblProgramStatus.Text = "Versión instalada: " & SelfUpdater.CurrentVersion.ToString()
        AddHeading(_pageUpdate, "VirusTotal")
        ' The key is shown masked and is stored only when the save button is pressed, after
        ' trimming spaces.
        _txtVtKey = New TextBox() With {.Width = 420, .Text = Settings.Current.VirusTotalApiKey, .UseSystemPasswordChar = True}
        Dim btnSaveKey = Theme.MakeButton("Guardar API key", False)
        AddHandler btnSaveKey.Click, Sub()
                                         Settings.Current.VirusTotalApiKey = _txtVtKey.Text.Trim()
                                         Settings.Current.Save()
                                         MessageBox.Show(Me, "API key guardada.", "Ixdario", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                     End Sub
        _pageUpdate.Controls.Add(Row(New Label() With {.Text = "API key:", .AutoSize = True, .Margin = New Padding(0, 6, 6, 0)}, _txtVtKey, btnSaveKey))
        Dim lnkUpload As New LinkLabel() With {.Text = "Subir un archivo desde la web de VirusTotal", .AutoSize = True}
        AddHandler lnkUpload.LinkClicked, Sub() VirusTotalClient.OpenUploadPage()
        _pageUpdate.Controls.Add(lnkUpload)

        _pageSettings = NewPage("Configuración", "Opciones protegidas por la contraseña. El resto se guarda en settings.xml.")
        _chkRealTime = New CheckBox() With {.Text = "Protección en tiempo real y escaneo en segundo plano", .AutoSize = True, .Margin = New Padding(0, 0, 0, 8)}
        _chkAutoStart = New CheckBox() With {.Text = "Iniciar con Windows (servicio de vigilancia)", .AutoSize = True, .Margin = New Padding(0, 0, 0, 16)}
        ' SetRealTime itself returns early while _loadingSettings is set, whereas the auto-start
        ' handler below checks the flag inline.
        AddHandler _chkRealTime.CheckedChanged, Sub() SetRealTime(_chkRealTime.Checked)
        AddHandler _chkAutoStart.CheckedChanged, Sub()
                                                     If Not _loadingSettings Then StartupManager.SetAutoStart(_chkAutoStart.Checked)
                                                 End Sub
        Dim btnPassword = Theme.MakeButton("Contraseña...", False)
        AddHandler btnPassword.Click, Sub() PasswordForm.ChangePassword(Me)
        _pageSettings.Controls.AddRange(New Control() {_chkRealTime, _chkAutoStart, btnPassword})

        ' Each page is a child of _content; ShowPage makes exactly the chosen one visible.
        _content.Controls.AddRange(New Control() {_pageStatus, _pageScan, _pageQuarantine, _pageUpdate, _pageSettings})

        ' ----- Barra lateral -----
        _sidebar = New Panel() With {.Dock = DockStyle.Left, .Width = 200, .BackColor = Theme.Sidebar}
        ' Docked controls stack in reverse order of addition, so the list is added bottom-up.
        Dim pages = New Object()() {
            New Object() {"Estado", _pageStatus}, New Object() {"Análisis", _pageScan},
            New Object() {"Cuarentena", _pageQuarantine}, New Object() {"Actualización", _pageUpdate},
            New Object() {"Configuración", _pageSettings}}
        ' After the reverse loop it holds the button for index 0 (Estado), created last, which the
        ' constructor highlights at the end.
        Dim first As Button = Nothing
        For i = pages.Length - 1 To 0 Step -1
            ' page and b are declared inside the loop body, so each handler below captures its own
            ' button and page rather than those of the last iteration.
            Dim page = DirectCast(pages(i)(1), FlowLayoutPanel)
            Dim b As New Button() With {.Text = "   " & CStr(pages(i)(0)), .Dock = DockStyle.Top, .Height = 44, .FlatStyle = FlatStyle.Flat,
                                        .BackColor = Theme.Sidebar, .ForeColor = Color.White, .Font = Theme.BoldFont,
                                        .TextAlign = ContentAlignment.MiddleLeft, .Cursor = Cursors.Hand}
            b.FlatAppearance.BorderSize = 0
            AddHandler b.MouseEnter, Sub() If b IsNot _activeButton Then b.BackColor = Theme.SidebarHover
            AddHandler b.MouseLeave, Sub() If b IsNot _activeButton Then b.BackColor = Theme.Sidebar
            AddHandler b.Click, Sub()
                                    ' The password is asked on every click on Configuración; when
                                    ' Require returns False the current page stays as it is.
                                    If page Is _pageSettings AndAlso
                                       Not PasswordForm.Require(Me, "Ingresá la contraseña para abrir la configuración.") Then Return
                                    ShowPage(b, page)
                                End Sub
            _sidebar.Controls.Add(b)
            first = b
        Next
        ' Added after the buttons, so by the same reverse stacking the title label sits above
        ' them.
        _sidebar.Controls.Add(New Label() With {.Text = "Ixdario", .Dock = DockStyle.Top, .Height = 70, .ForeColor = Color.White,
                                                .Font = Theme.TitleFont, .TextAlign = ContentAlignment.MiddleCenter})
        ' _content fills and _sidebar docks left; the later-added sidebar is laid out first and
        ' takes its 200 px strip, and the filled panel takes the rest.
        Controls.Add(_content)
        Controls.Add(_sidebar)
        ' Opens on the status page with its sidebar button highlighted.
        ShowPage(first, _pageStatus)

        ' ----- Ícono junto al reloj -----
        Dim menu As New ContextMenuStrip()
        menu.Items.Add("Abrir", Nothing, Sub() ShowWindow())
        menu.Items.Add("Salir", Nothing, Sub()
                                             ' The program ends only when the password is
                                             ' accepted; otherwise the menu closes and protection
                                             ' goes on.
                                             If PasswordForm.Require(Me, "Ingresá la contraseña para salir de Ixdario.") Then Program.ExitApplication()
                                         End Sub)
        ' The tray icon is visible from construction on, so it stays while the window is hidden;
        ' DisposeTray removes it.
        _tray = New NotifyIcon() With {.Icon = Icon, .Text = "LannoRen System", .ContextMenuStrip = menu, .Visible = True}
        AddHandler _tray.DoubleClick, Sub() ShowWindow()

        ' These events come from worker threads; each handler hands its work to the UI thread.
        AddHandler RealTimeProtection.ThreatBlocked,
            Sub(r) UI(Sub() Balloon("Amenaza bloqueada", r.ThreatName & ": " & Path.GetFileName(r.FilePath) & " enviado a cuarentena.", True))
        AddHandler UsbGuard.UsbEvent, Sub(message, isThreat) UI(Sub() Balloon("Protección USB", message, isThreat))
        AddHandler Logger.LogAdded, Sub(line) UI(Sub() AddLine(_lstLog, line))
        ' The state argument is ignored; RefreshStatus rereads every status value itself.
        AddHandler BackgroundScanner.StateChanged, Sub(s) UI(Sub() RefreshStatus())
        AddHandler ThreatHandler.ThreatProcessed,
            Sub(r, source, d) UI(Sub() AddLine(_lstDetections, String.Format("{0:dd/MM HH:mm}  {1} - {2} ({3})", Date.Now, r.ThreatName, r.FilePath,
                                                                            If(d.Action = ThreatAction.Quarantine, "cuarentena", "permitido"))))
        ' Any change rebuilds the whole quarantine list.
        AddHandler QuarantineManager.Changed, Sub() UI(Sub() LoadQuarantine())

        ' The log of this month is shown from its last lines.
        Dim logFile = Logger.LogFilePath()
        If File.Exists(logFile) Then
            For Each l In File.ReadAllLines(logFile).Reverse().Take(100).Reverse()
                AddLine(_lstLog, l)
            Next
        End If
        ' Fills the pages once before the timers or events update them.
        LoadQuarantine()
        RefreshStatus()
        RefreshMeters()

        ' Drives OnTick every 2 s once StartBackgroundTasks starts it.
        _timer = New Timer() With {.Interval = 2000}
        AddHandler _timer.Tick, Sub() OnTick()
        ' Automatic updates are checked at start and then every 30 minutes.
        _updateTimer = New Timer() With {.Interval = 30 * 60 * 1000}
        AddHandler _updateTimer.Tick, Sub() CheckAutomaticUpdates()
    End Sub

    ' ----- Ventana e ícono -----

    Public Sub ShowWindow()
        ' Show first, then restore a minimized window to normal size, then Activate to bring it to
        ' the front.
        Show()
        If WindowState = FormWindowState.Minimized Then WindowState = FormWindowState.Normal
        Activate()
    End Sub

    Public Sub DisposeTray()
        ' Hidden before disposal so the icon leaves the notification area.
        _tray.Visible = False
        _tray.Dispose()
    End Sub

    ''' <summary>
    ''' Other close reasons, such as a system shutdown or a closing application, are not cancelled
    ''' and end the form.
    ''' </summary>
    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        ' Closing by the user only hides the window; protection goes on from the tray.
        If e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
            Hide()
        End If
        MyBase.OnFormClosing(e)
    End Sub

    Protected Overrides Sub WndProc(ByRef m As Message)
        ' Every message passes through UsbGuard first and then gets the normal handling unchanged.
        UsbGuard.HandleWndProc(m)
        MyBase.WndProc(m)
    End Sub

    ''' <summary>
    ''' Marshals work from worker threads to the UI thread. BeginInvoke does not wait, so the
    ''' raising thread is not blocked; the empty Catch also covers a handle destroyed between the
    ''' check and the call.
    ''' </summary>
    Private Sub UI(a As Action)
        Try
            ' Late events after the window is gone are dropped.
            If IsHandleCreated AndAlso Not IsDisposed Then BeginInvoke(a)
        Catch
        End Try
    End Sub

    Private Sub Balloon(title As String, text As String, isThreat As Boolean)
        ' Shown for 5000 ms, with a warning icon for threats and an info icon otherwise.
        _tray.ShowBalloonTip(5000, title, text, If(isThreat, ToolTipIcon.Warning, ToolTipIcon.Info))
    End Sub

    ''' <summary>
    ''' Newest first, capped at 200: inserting the 201st line pushes the oldest to index 200, which
    ''' is then removed.
    ''' </summary>
    Private Shared Sub AddLine(list As ListBox, line As String)
        list.Items.Insert(0, line)
        If list.Items.Count > 200 Then list.Items.RemoveAt(200)
    End Sub

    ' ----- Tareas de fondo -----

    Public Sub StartBackgroundTasks()
        ' Both timers start here, and the update check runs at once because the first Tick comes
        ' only after a full interval.
        _timer.Start()
        _updateTimer.Start()
        CheckAutomaticUpdates()
    End Sub

    Private Sub OnTick()
        ' SystemMonitor.Sample must be called repeatedly for the CPU figures.
        SystemMonitor.Sample()
        ' The meters show the values that Sample has just refreshed.
        RefreshMeters()
        RefreshStatus()
        ' The service state comes from sc.exe, so it is read off the UI thread every 30 s.
        If _ticks Mod 15 = 0 Then RunInBackground(Sub()
                                                      Dim t = ServiceManager.StatusText()
                                                      UI(Sub() _lblService.Text = "Servicio de vigilancia: " & t)
                                                  End Sub)
        ' Incremented after the test so the first tick already reads the service state.
        _ticks += 1
    End Sub

    Private Sub CheckAutomaticUpdates()
        Dim s = Settings.Current
        ' A never-updated base has LastSignatureUpdate = Date.MinValue, which gives a huge span
        ' and triggers at once. Example: interval 24 h, last update 25 h ago, 25 >= 24, so it
        ' updates.
        If s.AutoUpdateSignatures AndAlso (Date.Now - s.LastSignatureUpdate).TotalHours >= s.UpdateIntervalHours Then
            UpdateSignatures()
        End If
        If s.AutoUpdateProgram AndAlso (Date.Now - s.LastProgramUpdateCheck).TotalHours >= s.ProgramUpdateIntervalHours Then
            ' Stamped on the UI thread before the background work starts, so later ticks inside
            ' the interval do not start another check, even if this one fails.
            s.LastProgramUpdateCheck = Date.Now
            RunInBackground(Sub()
                                ' Settings.Save is not safe from two threads at once, so this waits
                                ' for the signature update to end.
                                Do While _updatingSignatures
                                    ' Polls once a second until the UI thread clears the flag.
                                    Threading.Thread.Sleep(1000)
                                Loop
                                ' Persists the new check time stamped above.
                                s.Save()
                                ' A Nothing result means no newer version; an exception ends the
                                ' thread and is logged by RunInBackground.
                                Dim info = SelfUpdater.CheckForUpdate()
                                If info IsNot Nothing Then
                                    Logger.Write("Actualización del programa encontrada: " & info.Version.ToString())
                                    ' Unlike the manual check, the automatic path applies the
                                    ' update without asking.
                                    UI(Sub() ApplyProgramUpdate(info))
                                End If
                            End Sub)
        End If
    End Sub

    ''' <summary>
    ''' Background threads do not keep the process alive. Exceptions are logged, and the inner
    ''' exception's message is preferred when there is one.
    ''' </summary>
    Private Shared Sub RunInBackground(work As Action)
        Dim t As New Threading.Thread(Sub()
                                          Try
                                              work()
                                          Catch ex As Exception
                                              Logger.Write("Tarea en segundo plano: " & If(ex.InnerException, ex).Message)
                                          End Try
                                      End Sub) With {.IsBackground = True}
        t.Start()
    End Sub

    ' ----- Páginas -----

    Private Function NewPage(title As String, subtitle As String) As FlowLayoutPanel
        ' Pages start hidden and stack their controls top-down without wrapping; AutoScroll adds a
        ' scroll bar when a page is taller than the window.
        Dim p As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown, .WrapContents = False,
                                             .AutoScroll = True, .Visible = False, .BackColor = Theme.Background}
        ' Every page starts with its title and subtitle, ahead of the controls added later.
        p.Controls.Add(Theme.MakeTitle(title))
        p.Controls.Add(Theme.MakeSubtitle(subtitle))
        Return p
    End Function

    Private Shared Sub AddHeading(page As FlowLayoutPanel, text As String)
        page.Controls.Add(New Label() With {.Text = text, .Font = Theme.BoldFont, .AutoSize = True, .Margin = New Padding(0, 12, 0, 6)})
    End Sub

    Private Shared Function AddInfo(page As FlowLayoutPanel, Optional font As Font = Nothing) As Label
        ' MaximumSize 700 x 0 makes the auto-sized label wrap at 700 px and grow only in height.
        Dim l As New Label() With {.AutoSize = True, .MaximumSize = New Size(700, 0), .ForeColor = Theme.TextDark,
                                   .Font = If(font, Theme.NormalFont), .Margin = New Padding(0, 0, 0, 8)}
        page.Controls.Add(l)
        Return l
    End Function

    Private Shared Function AddMeter(page As FlowLayoutPanel, caption As String, ByRef valueLabel As Label) As MeterBar
        Dim m As New MeterBar() With {.Width = 300, .Margin = New Padding(0, 2, 10, 0)}
        valueLabel = New Label() With {.AutoSize = True, .ForeColor = Theme.TextMuted}
        ' The fixed 170 px caption keeps the bars of all meters in one column.
        page.Controls.Add(Row(New Label() With {.Text = caption, .Width = 170, .ForeColor = Theme.TextDark}, m, valueLabel))
        Return m
    End Function

    Private Shared Function Row(ParamArray controls As Control()) As FlowLayoutPanel
        ' AutoSize with no wrapping keeps the controls on one line and sizes the row to them.
        Dim r As New FlowLayoutPanel() With {.AutoSize = True, .WrapContents = False, .Margin = New Padding(0, 0, 0, 6)}
        r.Controls.AddRange(controls)
        Return r
    End Function

    Private Sub ShowPage(button As Button, page As FlowLayoutPanel)
        ' Restores the previous button before highlighting the new one.
        If _activeButton IsNot Nothing Then _activeButton.BackColor = Theme.Sidebar
        _activeButton = button
        button.BackColor = Theme.SidebarActive
        For Each c As Control In _content.Controls
            c.Visible = c Is page
        Next
        ' The checkboxes are reread on each visit to the settings page, so they show the current
        ' saved state.
        If page Is _pageSettings Then
            _loadingSettings = True
            _chkRealTime.Checked = Settings.Current.RealTimeProtection
            _chkAutoStart.Checked = StartupManager.IsAutoStartEnabled()
            _loadingSettings = False
        End If
    End Sub

    Private Sub RefreshStatus()
        ' IsRunning is read for both the text and the color.
        _lblProtection.Text = If(RealTimeProtection.IsRunning, "Protección en tiempo real: activa", "Protección en tiempo real: desactivada")
        _lblProtection.ForeColor = If(RealTimeProtection.IsRunning, Theme.Ok, Theme.Danger)
        _lblBackground.Text = String.Format("Escaneo en segundo plano: {0} · {1:N0} archivos revisados{2}", BackgroundScanner.State,
                                            BackgroundScanner.FilesScannedTotal,
                                            If(BackgroundScanner.LastScannedFile = "", "", vbCrLf & "Último: " & BackgroundScanner.LastScannedFile))
        Dim last = Settings.Current.LastSignatureUpdate
        _lblSignatures.Text = String.Format("Firmas en la base: {0:N0} · última actualización: {1}", SignatureDatabase.Count,
                                            If(last = Date.MinValue, "nunca", last.ToString("dd/MM/yyyy HH:mm")))
    End Sub

    Private Sub RefreshMeters()
        Dim cpu = SystemMonitor.CpuPercent, cpu10 = SystemMonitor.Cpu10MinAverage
        Dim total = SystemMonitor.TotalPhysicalMB, own = SystemMonitor.OwnMemoryMB, load = SystemMonitor.MemoryLoadPercent
        _meterCpu.Value = cpu : _lblCpu.Text = $"{cpu:0}%"
        _meterCpu10.Value = cpu10 : _lblCpu10.Text = $"{cpu10:0}%"
        _meterMemory.Value = load
        _lblMemory.Text = $"{load:0}% ({SystemMonitor.UsedPhysicalMB:N0} de {total:N0} MB)"
        ' Ixdario's memory as a percentage of physical memory; a total of 0 shows 0 instead of
        ' dividing. Example: 512 MB of 8192 MB gives 6.25.
        _meterOwn.Value = If(total > 0, own * 100 / total, 0)
        _lblOwn.Text = $"{own:N0} MB"
    End Sub

    ' ----- Análisis manual -----

    Private Sub ChooseAndScan()
        Using dlg As New FolderBrowserDialog() With {.Description = "Elegí la carpeta a analizar"}
            ' One folder per scan from this dialog; StartScan itself accepts several.
            If dlg.ShowDialog(Me) = DialogResult.OK Then StartScan({dlg.SelectedPath})
        End Using
    End Sub

    Public Sub StartScan(folders As IEnumerable(Of String))
        ' The "apply to all" choice and the count last only for one scan.
        _sessionDecision = Nothing
        _scanQuarantined = 0
        _lblScanSummary.Text = ""
        _lblScanProgress.Text = "Analizando..."
        _btnScan.Enabled = False
        _btnCancelScan.Enabled = True
        ' Each scan gets a new Scanner, and its handlers are attached to that instance only.
        _scanner = New Scanner()
        AddHandler _scanner.FileScanning, Sub(p) UI(Sub() _lblScanProgress.Text = "Analizando: " & p)
        ' Attached directly, not through UI, so OnScanThreat runs on the thread that raises the
        ' event.
        AddHandler _scanner.ThreatFound, AddressOf OnScanThreat
        AddHandler _scanner.Finished, Sub(scanned, threats, cancelled) UI(Sub() ScanFinished(scanned, threats, cancelled))
        ' Returns at once; the end of the scan arrives through Finished.
        _scanner.ScanFoldersAsync(folders)
    End Sub

    Private Sub OnScanThreat(r As ScanResult)
        ' Runs on the scan thread; the alert, if any, is shown through ThreatHandler.
        Dim d = ThreatHandler.Handle(r, ThreatSource.ManualScan, _sessionDecision)
        If d.ApplyToAll Then _sessionDecision = d
        If d.Quarantined Then _scanQuarantined += 1
    End Sub

    Private Sub ScanFinished(scanned As Integer, threats As Integer, cancelled As Boolean)
        _btnScan.Enabled = True
        _btnCancelScan.Enabled = False
        _lblScanProgress.Text = ""
        _lblScanSummary.Text = String.Format("{0}: {1:N0} archivos analizados, {2} amenazas ({3} en cuarentena).",
                                             If(cancelled, "Análisis cancelado", "Análisis terminado"), scanned, threats, _scanQuarantined)
    End Sub

    ' ----- Cuarentena -----

    Private Sub LoadQuarantine()
        ' Rebuilt from scratch, newest entry first.
        _lvQuarantine.Items.Clear()
        For Each e In QuarantineManager.GetAll().OrderByDescending(Function(x) x.QuarantinedAt)
            ' The entry rides in Tag so that SelectedEntry can recover it from the selected row.
            Dim item As New ListViewItem(e.QuarantinedAt.ToString("dd/MM/yyyy HH:mm")) With {.Tag = e}
            item.SubItems.Add(e.ThreatName)
            item.SubItems.Add(e.OriginalPath)
            _lvQuarantine.Items.Add(item)
        Next
    End Sub

    Private Function SelectedEntry() As QuarantineEntry
        ' With no selection the user is told, and callers return on Nothing.
        If _lvQuarantine.SelectedItems.Count = 0 Then
            MessageBox.Show(Me, "Elegí un elemento de la lista.", "Ixdario", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return Nothing
        End If
        Return DirectCast(_lvQuarantine.SelectedItems(0).Tag, QuarantineEntry)
    End Function

    Private Sub RestoreSelected(exclude As Boolean)
        Dim e = SelectedEntry()
        If e Is Nothing Then Return
        ' One action covers both buttons; a Nothing argument restores to the original path, and a
        ' path restores there instead.
        Dim restore As Action(Of String) = Sub(alt)
                                               If exclude Then QuarantineManager.RestoreAndExclude(e.Id, alt) Else QuarantineManager.Restore(e.Id, alt)
                                           End Sub
        Try
            Try
                ' The first attempt goes to the original location.
                restore(Nothing)
            Catch ex As DirectoryNotFoundException
                ' The original folder is gone (for example, an unplugged pendrive): offer another place.
                If MessageBox.Show(Me, ex.Message & vbCrLf & vbCrLf & "¿Elegir otra ubicación?", "Ixdario",
                                   MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
                ' The dialog proposes the original file name, and the chosen full path becomes the
                ' new target.
                Using dlg As New SaveFileDialog() With {.FileName = Path.GetFileName(e.OriginalPath), .Title = "Recuperar en..."}
                    If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
                    ' If this second attempt fails, the outer Catch shows the error.
                    restore(dlg.FileName)
                End Using
            End Try
            ' Reached only after a restore returns without an exception; the Return paths above
            ' skip it.
            MessageBox.Show(Me, "Archivo recuperado.", "Ixdario", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "Ixdario", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub DeleteSelected()
        Dim e = SelectedEntry()
        If e Is Nothing Then Return
        If MessageBox.Show(Me, "Se eliminará definitivamente:" & vbCrLf & e.OriginalPath & vbCrLf & vbCrLf & "¿Continuar?", "Ixdario",
                           MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <> DialogResult.Yes Then Return
        Try
            ' LoadQuarantine is not called here; the list is refreshed only through the
            ' QuarantineManager.Changed handler.
            QuarantineManager.DeletePermanently(e.Id)
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "Ixdario", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ' ----- Actualización -----

    Private Sub UpdateSignatures()
        ' The flag is set and tested on the UI thread, so a second click, or the timer firing
        ' during an update, starts nothing.
        If _updatingSignatures Then Return
        _updatingSignatures = True
        _btnUpdateSignatures.Enabled = False
        _lblUpdateStatus.Text = "Actualizando firmas..."
        RunInBackground(Sub()
                            Try
                                ' Progress texts from the update are shown through UI.
                                SignatureDatabase.UpdateFromInternet(Sub(t) UI(Sub() _lblUpdateStatus.Text = t))
                            Finally
                                UI(Sub()
                                       _updatingSignatures = False
                                       _btnUpdateSignatures.Enabled = True
                                       RefreshStatus()
                                   End Sub)
                            End Try
                        End Sub)
    End Sub

    Private Sub CheckProgramUpdate()
        _btnCheckProgram.Enabled = False
        _lblProgramStatus.Text = "Buscando actualización..."
        RunInBackground(Sub()
                            ' Exceptions are caught here, not left to RunInBackground, so the
                            ' failure text reaches the label.
                            Dim info As UpdateInfo = Nothing, failure As String = Nothing
                            Try
                                info = SelfUpdater.CheckForUpdate()
                            Catch ex As Exception
                                failure = "No se pudo buscar la actualización: " & ex.Message
                            End Try
                            UI(Sub() ProgramUpdateChecked(info, failure))
                        End Sub)
    End Sub

    Private Sub ProgramUpdateChecked(info As UpdateInfo, failure As String)
        _btnCheckProgram.Enabled = True
        ' Three outcomes: a failure text, an up-to-date message, or a newer version with a prompt.
        If failure IsNot Nothing Then
            _lblProgramStatus.Text = failure
        ElseIf info Is Nothing Then
            _lblProgramStatus.Text = "Tenés la última versión (" & SelfUpdater.CurrentVersion.ToString() & ")."
        End If
        ' Both the failure and the up-to-date case end here, since info is Nothing in each.
        If info Is Nothing Then Return
        _lblProgramStatus.Text = "Hay una versión nueva: " & info.Version.ToString() & " " & info.Notes
        If MessageBox.Show(Me, _lblProgramStatus.Text & vbCrLf & vbCrLf & "¿Descargar e instalar ahora? Ixdario se cerrará.", "Ixdario",
                           MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
        ' Applied only when the user answers Yes.
        ApplyProgramUpdate(info)
    End Sub

    ' DownloadAndApply ends in Program.ExitApplication, which only ends the program from the UI thread.
    Private Sub ApplyProgramUpdate(info As UpdateInfo)
        _lblProgramStatus.Text = "Descargando la actualización..."
        ' Refresh repaints the label now, because DownloadAndApply runs on the UI thread and holds
        ' the message loop until it ends.
        _lblProgramStatus.Refresh()
        Try
            SelfUpdater.DownloadAndApply(info)
        Catch ex As Exception
            Logger.Write("Actualización fallida: " & ex.Message)
            ' On failure the program keeps running and shows the reason.
            _lblProgramStatus.Text = "No se pudo actualizar: " & ex.Message
        End Try
    End Sub

    ' ----- Configuración -----

    Private Sub SetRealTime(enable As Boolean)
        ' Skips the assignments that ShowPage makes while loading.
        If _loadingSettings Then Return
        Settings.Current.RealTimeProtection = enable
        ' Saved before the services change state.
        Settings.Current.Save()
        ' As in Program.Main, the background scanner follows the real-time option.
        If enable Then
            RealTimeProtection.Start()
            BackgroundScanner.Start()
        Else
            ' Stopped in the reverse order of starting.
            BackgroundScanner.Stop()
            RealTimeProtection.Stop()
        End If
        ' The status label reflects the new state at once.
        RefreshStatus()
    End Sub
End Class
