''' <summary>VirusTotal and the program update, against the HTTP stand-in server.</summary>
<Collection("Ixdario")>
Public Class NetworkTests
    Private ReadOnly _work As String

    Public Sub New()
        ' Each test resets state and then points the VirusTotal client at the local HTTP server
        ' with the key that server accepts.
        _work = ResetState()
        StartStubServer()
        Settings.Current.VirusTotalBaseUrl = StubUrl & "api/v3/"
        Settings.Current.VirusTotalApiKey = StubKey
    End Sub

    <Fact>
    Public Sub VirusTotal_report_by_hash_upload_and_analysis()
        ' The EICAR test text in eicar.com gives the server a file with known detections, and
        ' limpio.txt covers the case of zero malicious results.
        Dim eicar = WriteFile(_work, "eicar.com", "X5O!P%@AP[4\PZX54(P^)7CC)7}$EICAR-STANDARD-ANTIVIRUS-TEST-FILE!$H+H*")
        Dim clean = WriteFile(_work, "limpio.txt", "nada raro")
        ' Before any upload the hash is unknown, so Found is False and Summary carries the
        ' not-yet-known message.
        Assert.False(VirusTotalClient.GetFileReport(Sha256Of(eicar)).Found)
        Assert.Equal("VirusTotal no conoce este archivo todavía.", VirusTotalClient.GetFileReport(Sha256Of(eicar)).Summary)

        ' The result of UploadFile goes straight to GetAnalysis, and the server reports a
        ' completed analysis with 62 malicious out of 70 engines.
        Dim analysis = VirusTotalClient.GetAnalysis(VirusTotalClient.UploadFile(eicar))
        Assert.True(analysis.Completed)
        Assert.Equal(62, analysis.Malicious)
        Assert.Equal(70, analysis.Total)

        ' After the upload the same hash gives a Found report, and its Summary begins with the
        ' same two numbers, 62 and 70.
        Dim report = VirusTotalClient.GetFileReport(Sha256Of(eicar))
        Assert.True(report.Found)
        Assert.Equal("virus.eicar/test", report.PopularName)
        Assert.StartsWith("62 de 70 motores", report.Summary)
        VirusTotalClient.UploadFile(clean)
        Assert.Equal(0, VirusTotalClient.GetFileReport(Sha256Of(clean)).Malicious)

        ' With a key the server does not accept, the next request fails with an
        ' InvalidOperationException carrying the Spanish message.
        Settings.Current.VirusTotalApiKey = "otra"
        Dim ex = Assert.Throws(Of InvalidOperationException)(Sub() VirusTotalClient.GetFileReport(Sha256Of(eicar)))
        Assert.Equal("La API key de VirusTotal no es válida.", ex.Message)
    End Sub

    <Fact>
    Public Sub Update_check_by_version_xml_and_by_installer_hash()
        Directory.CreateDirectory(Path.Combine(StubRoot, "update"))
        Dim setup = Path.Combine(StubRoot, "update", "Ixdario_Setup.exe")
        File.Copy(Path.Combine(TestBin, "Ixdario_Setup.exe"), setup)
        Dim manifest = Path.Combine(StubRoot, "update", "version.xml")
        Settings.Current.UpdateManifestUrl = StubUrl & "update/version.xml"
        Settings.Current.UpdateExeUrl = StubUrl & "update/Ixdario_Setup.exe"

        File.WriteAllText(manifest, "<update><version>99.1.0.0</version><sha256>" & Sha256Of(setup) & "</sha256><notes>Mejoras</notes></update>")
        Dim info = SelfUpdater.CheckForUpdate()
        Assert.Equal(New Version(99, 1, 0, 0), info.Version)
        Assert.Equal(Settings.Current.UpdateExeUrl, info.Url)
        Assert.False(info.ByHash)
        File.WriteAllText(manifest, "<update><version>0.0.0.1</version></update>")
        Assert.Null(SelfUpdater.CheckForUpdate())

        ' With no manifest URL the check falls back to the hash of the installer at UpdateExeUrl.
        ' Once LastAppliedExeHash equals that hash, no update is reported.
        Settings.Current.UpdateManifestUrl = ""
        Dim byHash = SelfUpdater.CheckForUpdate()
        Assert.True(byHash.ByHash)
        Assert.Equal(Sha256Of(setup), byHash.Sha256)
        Settings.Current.LastAppliedExeHash = byHash.Sha256
        Assert.Null(SelfUpdater.CheckForUpdate())
    End Sub

    <Fact>
    Public Sub Main_window_updates_signatures_and_the_program_when_they_are_due()
        Dim listed = WriteFile(_work, "listado.exe", "firma propia")
        ' A custom signature line with only a hash and no name is reported below as "Firma
        ' propia".
        File.AppendAllText(SignatureDatabase.CustomFile, Sha256Of(listed) & vbLf)
        File.Copy(Path.Combine(TestBin, "Ixdario_Setup.exe"), Path.Combine(StubRoot, "Ixdario_Setup.exe"))
        File.WriteAllText(Path.Combine(StubRoot, "version.xml"), "<update><version>99.0.0.0</version><sha256>" & Sha256Of(Path.Combine(StubRoot, "Ixdario_Setup.exe")) & "</sha256></update>")
        Dim record = Path.Combine(Path.GetTempPath(), "installer-args.txt")
        ' The installer appends its arguments to this record, so deleting the record first lets
        ' its later existence show that the installer ran.
        If File.Exists(record) Then File.Delete(record)
        With Settings.Current
            .UpdateManifestUrl = StubUrl & "version.xml"
            .UpdateExeUrl = StubUrl & "Ixdario_Setup.exe"
            ' A program check made today is not yet due. The first window must load the signature
            ' but leave the installer unstarted.
            .LastProgramUpdateCheck = Date.Now
        End With
        Using w As New MainForm()
            ' Reading Handle forces the window handle to be created before the background tasks
            ' start.
            Dim handle = w.Handle
            w.StartBackgroundTasks()
            Assert.True(WaitFor(Function() SignatureDatabase.Count = 1, 20))
            Assert.Equal("Firma propia", New Scanner().ScanFile(listed).ThreatName)
            Assert.False(File.Exists(record))
            w.DisposeTray()
        End Using

        ' Date.MinValue makes the program check overdue, so the second window starts the
        ' installer. Afterwards the saved settings must hold today's date as the last check.
        Settings.Current.LastProgramUpdateCheck = Date.MinValue
        Using w As New MainForm()
            Dim handle = w.Handle
            w.StartBackgroundTasks()
            Assert.True(WaitFor(Function() File.Exists(record), 20))
            w.DisposeTray()
        End Using
        Assert.Equal(Date.Now.Date, Settings.Load().LastProgramUpdateCheck.Date)
    End Sub

    <Fact>
    Public Sub Download_and_apply_checks_the_hash_and_starts_the_installer_silently()
        Dim setup = Path.Combine(StubRoot, "Ixdario_Setup.exe")
        File.Copy(Path.Combine(TestBin, "Ixdario_Setup.exe"), setup)
        Dim record = Path.Combine(Path.GetTempPath(), "installer-args.txt")
        If File.Exists(record) Then File.Delete(record)
        ' The first call gives a hash that is not the installer's, so it must throw
        ' InvalidDataException before anything runs.
        Dim info As New UpdateInfo With {.Url = StubUrl & "Ixdario_Setup.exe", .Sha256 = New String("0"c, 64)}
        Assert.Throws(Of InvalidDataException)(Sub() SelfUpdater.DownloadAndApply(info))
        ' Without a hash from the manifest, only a valid digital signature lets the installer run.
        Assert.Throws(Of InvalidDataException)(Sub() SelfUpdater.DownloadAndApply(New UpdateInfo With {.Url = info.Url}))
        ' Like the call with no hash, a by-hash update has no hash from the manifest, so the
        ' matching hash alone does not let the installer run. None of the three calls creates the
        ' record.
        Assert.Throws(Of InvalidDataException)(Sub() SelfUpdater.DownloadAndApply(New UpdateInfo With {.Url = info.Url, .Sha256 = Sha256Of(setup), .ByHash = True}))
        Assert.False(File.Exists(record))

        info.Sha256 = Sha256Of(setup)
        ' With the right hash, the installer starts with the four silent arguments, the stop flag
        ' is written and the applied hash is saved. The saved hash is what later makes the by-hash
        ' check report nothing.
        SelfUpdater.DownloadAndApply(info)
        Assert.True(WaitFor(Function() File.Exists(record), 20))
        Assert.Equal("/VERYSILENT /SUPPRESSMSGBOXES /NORESTART /FORCECLOSEAPPLICATIONS", File.ReadAllText(record).Trim())
        Assert.True(File.Exists(Program.StopFlagPath))
        Assert.Equal(info.Sha256, Settings.Current.LastAppliedExeHash)
    End Sub
End Class
