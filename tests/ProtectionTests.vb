''' <summary>Real-time protection, the background scanner and the manual scan of the main window.</summary>
<Collection("Ixdario")>
Public Class ProtectionTests
    Private ReadOnly _work As String

    Public Sub New()
        ' Each test starts from ResetState and the fresh work folder it returns.
        _work = ResetState()
    End Sub

    <Fact>
    Public Sub A_file_written_in_a_watched_folder_is_quarantined_and_notified()
        ' Only the work folder is watched while this test runs.
        Settings.Current.RealTimeFolders.Clear()
        Settings.Current.RealTimeFolders.Add(_work)
        Dim blocked As ScanResult = Nothing
        ' The test does not wait inside the handler; it only polls the captured result with
        ' WaitFor.
        Dim handler = Sub(r As ScanResult) blocked = r
        AddHandler RealTimeProtection.ThreatBlocked, handler
        Try
            RealTimeProtection.Start()
            ' A .pdf.exe name is caught by the double-extension heuristic whatever the content.
            ' The file must leave its place and become the only quarantine entry.
            Dim f = WriteFile(_work, "factura.pdf.exe", "descarga")
            Assert.True(WaitFor(Function() blocked IsNot Nothing, 20))
            Assert.Equal(f, blocked.FilePath)
            Assert.False(File.Exists(f))
            Assert.Single(QuarantineManager.GetAll())
        Finally
            RemoveHandler RealTimeProtection.ThreatBlocked, handler
            RealTimeProtection.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub Background_scanner_scans_a_hot_folder_and_shows_its_state()
        With Settings.Current
            ' Both CPU thresholds are set to 100 and the last full disk scan to now before the
            ' scanner starts.
            .CpuAverageThreshold = 100
            .CpuInstantThreshold = 100
            .LastFullDiskScan = Date.Now
        End With
        Dim states As New List(Of String)
        ' StateChanged may be raised from another thread than the test's, so each add locks the
        ' list.
        Dim handler = Sub(t As String)
                          SyncLock states
                              states.Add(t)
                          End SyncLock
                      End Sub
        AddHandler BackgroundScanner.StateChanged, handler
        Dim hot = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "ixdario-prueba-fondo")
        Directory.CreateDirectory(hot)
        Try
            Settings.Current.ScanOpenedFolders = False
            BackgroundScanner.Start()
            ' The private _thread field is read by reflection to keep the first loop's thread, so
            ' the test can later check that it ended.
            Dim first = CType(GetType(BackgroundScanner).GetField("_thread", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing), Threading.Thread)
            Threading.Thread.Sleep(1000)
            ' A second Start while the loop sleeps ends the first loop instead of running beside it.
            Settings.Current.ScanOpenedFolders = True
            ' A second Start, with ScanOpenedFolders now True, must end the first thread within
            ' the wait and bring the new loop to "En espera".
            BackgroundScanner.Start()
            Assert.True(WaitFor(Function() Not first.IsAlive, 5))
            Assert.True(WaitFor(Function() states.Contains("En espera"), 5))
            Threading.Thread.Sleep(1000)
            ' A .jpg.scr file in a folder under the user profile must be found by the background
            ' loop and quarantined, and a "Escaneando en segundo plano" state must have been
            ' announced.
            Dim f = WriteFile(hot, "juego.jpg.scr", "algo")
            Assert.True(WaitFor(Function() QuarantineManager.GetAll().Any(Function(e) e.OriginalPath = f), 40))
            Assert.True(BackgroundScanner.FilesScannedTotal > 0)
            Assert.Contains(states, Function(s) s.StartsWith("Escaneando en segundo plano"))
        Finally
            BackgroundScanner.Stop()
            RemoveHandler BackgroundScanner.StateChanged, handler
            ' The hot folder lives in the user profile, outside the work folder, so the test
            ' deletes it itself.
            Directory.Delete(hot, True)
        End Try
    End Sub

    <Fact>
    Public Sub Background_scanner_takes_every_file_of_large_folders_also_after_a_batch_stops_on_CPU()
        With Settings.Current
            .CpuAverageThreshold = 100
            .CpuInstantThreshold = 100
            .IdleMinutesForFullSpeed = 0
            .LastFullDiskScan = Date.Now
        End With
        ' More files than a batch of 15 in a folder of the full crawl and in a hot folder; the
        ' first batch, the 15 files of another crawl folder, stops at once on a rise in CPU, which
        ' passes while the loop waits.
        Dim crawl = Path.Combine(_work, "recorrido"), first = Path.Combine(_work, "lote")
        Dim hot = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "ixdario-prueba-lote")
        For Each d In {crawl, first, hot}
            Directory.CreateDirectory(d)
        Next
        ' The crawl and hot folders get 17 files each, more than a batch of 15, and the first
        ' folder gets 15. That gives 17 × 2 + 15 = 49 files to quarantine, and 50 once the extra
        ' file below is added.
        Dim files = Enumerable.Range(0, 17).SelectMany(Function(i) {WriteFile(crawl, $"c{i}.pdf.exe", "c" & i), WriteFile(hot, $"h{i}.pdf.exe", "h" & i)}).
            Concat(Enumerable.Range(0, 15).Select(Function(i) WriteFile(first, $"l{i}.pdf.exe", "l" & i))).ToList()
        ' The private crawl stack is filled by reflection. "first" is pushed last, so it comes off
        ' first and is the batch that the CPU trip interrupts.
        Dim stack = GetType(BackgroundScanner).GetField("_crawl", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)
        stack.Push(crawl) : stack.Push(first)
        ' The private crawl flag is set along with the stack, so the crawl is already under way
        ' when the loop starts.
        SetShared(GetType(BackgroundScanner), "_crawlActive", True)
        Dim tripped = False
        Dim handler = Sub(t As String)
                          ' On the first "Escaneando" state, the instant threshold drops to -1,
                          ' below any CPU reading, so the batch stops. On an "Esperando" state it
                          ' returns to 100 so scanning can go on.
                          If t.StartsWith("Escaneando") AndAlso Not tripped Then tripped = True : Settings.Current.CpuInstantThreshold = -1
                          If t.StartsWith("Esperando") Then Settings.Current.CpuInstantThreshold = 100
                      End Sub
        AddHandler BackgroundScanner.StateChanged, handler
        Try
            BackgroundScanner.Start()
            Threading.Thread.Sleep(1000)
            ' A file created after the start must also be picked up, which raises the expected
            ' count to 50.
            files.Add(WriteFile(hot, "nuevo.pdf.exe", "nuevo"))
            ' The assertion message shows how many of the expected files reached quarantine when
            ' the wait ran out.
            Assert.True(WaitFor(Function() QuarantineManager.GetAll().Count = files.Count, 60), QuarantineManager.GetAll().Count & " de " & files.Count)
        Finally
            BackgroundScanner.Stop()
            RemoveHandler BackgroundScanner.StateChanged, handler
            Directory.Delete(hot, True)
        End Try
    End Sub

    <Fact>
    Public Sub Manual_scan_from_the_main_window_quarantines_and_counts_the_threats()
        ' Three files are created, one of them in a subfolder. a.pdf.exe and b.doc.scr have double
        ' extensions, while limpio.exe has one extension, hence 3 analysed and 2 threats.
        WriteFile(_work, "a.pdf.exe", "uno")
        Directory.CreateDirectory(Path.Combine(_work, "sub"))
        WriteFile(Path.Combine(_work, "sub"), "b.doc.scr", "dos")
        WriteFile(_work, "limpio.exe", "tres")
        Using w As New MainForm()
            Dim handle = w.Handle
            ' The summary label is searched by name among nested controls too. The test waits for
            ' any text and then compares the whole sentence.
            Dim summary = w.Controls.Find("lblScanSummary", True).Single()
            w.StartScan({_work})
            Assert.True(WaitFor(Function() summary.Text <> "", 30))
            Assert.Equal("Análisis terminado: 3 archivos analizados, 2 amenazas (2 en cuarentena).", summary.Text)
            w.DisposeTray()
        End Using
        Assert.Equal(2, QuarantineManager.GetAll().Count)
    End Sub

    <Fact>
    Public Sub Threat_alert_returns_the_chosen_decision_for_the_rest_of_the_scan()
        ' c.pdf.exe gives a heuristic result to build the alert from. Show opens the form without
        ' blocking, so the click below returns at once.
        Dim r = New Scanner().ScanFile(WriteFile(_work, "c.pdf.exe", "tres"))
        Using alert As New ThreatAlertForm(r, ThreatSource.ManualScan)
            alert.Show()
            ' For a manual scan the "Aplicar a todas" box is visible. Ticking it and clicking
            ' quarantine must give Action Quarantine with ApplyToAll True and Remember False.
            Dim applyAll = alert.Controls.OfType(Of CheckBox)().Single(Function(c) c.Text.StartsWith("Aplicar a todas"))
            Assert.True(applyAll.Visible)
            applyAll.Checked = True
            alert.Controls.OfType(Of Button)().Single(Function(b) b.Text = "Enviar a cuarentena").PerformClick()
            Assert.Equal(ThreatAction.Quarantine, alert.Decision.Action)
            Assert.True(alert.Decision.ApplyToAll)
            Assert.False(alert.Decision.Remember)
        End Using
    End Sub
End Class
