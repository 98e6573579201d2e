<Collection("Ixdario")>
Public Class SignatureTests
    <Fact>
    Public Sub Update_from_local_ClamAV_folder_and_custom_list_detects_the_listed_hashes()
        Dim work = ResetState()
        Dim clam = Path.Combine(work, "clamav") : Directory.CreateDirectory(clam)
        Dim a = WriteFile(work, "a.exe", "muestra A"), b = WriteFile(work, "b.dll", "muestra B")
        Dim c = WriteFile(work, "c.exe", "muestra C"), clean = WriteFile(work, "d.exe", "limpio")
        ' main.cvd is gzip-compressed with an MD5 .hdb entry, and daily.cvd is a plain tar with a
        ' SHA-256 .hsb entry plus an .ndb line that is not a hash.
        WriteCvd(Path.Combine(clam, "main.cvd"), True, "main.hdb", Md5Of(a) & ":9:Win.Test.A-1" & vbLf)
        WriteCvd(Path.Combine(clam, "daily.cvd"), False, "daily.hsb", Sha256Of(b) & ":9:Win.Test.B-2" & vbLf, "daily.ndb", "no:es:hash" & vbLf)
        ' Custom lines are "hash name" and are reported with the "Propia: " prefix.
        File.AppendAllText(SignatureDatabase.CustomFile, Sha256Of(c) & " Prueba C" & vbLf)
        Settings.Current.ClamAvEnabled = True
        Settings.Current.ClamAvLocalFolder = clam

        ' The progress callback may be Nothing, and success returns True.
        Assert.True(SignatureDatabase.UpdateFromInternet(Nothing))

        Assert.Equal("ClamAV: Win.Test.A-1", SignatureDatabase.Lookup(HexBytes(Md5Of(a)), Nothing))
        Assert.Equal("ClamAV: Win.Test.B-2", SignatureDatabase.Lookup(Nothing, HexBytes(Sha256Of(b))))
        Assert.Equal("Propia: Prueba C", SignatureDatabase.Lookup(Nothing, HexBytes(Sha256Of(c))))
        Assert.Null(SignatureDatabase.Lookup(HexBytes(Md5Of(clean)), HexBytes(Sha256Of(clean))))
        ' Three entries are A, B and C, so the .ndb line and the clean file add nothing.
        Assert.Equal(3L, SignatureDatabase.Count)
        Assert.Equal("ClamAV: Win.Test.A-1", New Scanner().ScanFile(a).ThreatName)
        Assert.Null(New Scanner().ScanFile(clean))
    End Sub

    <Fact>
    Public Sub Update_from_the_server_fills_the_tables_and_a_second_run_rebuilds_nothing()
        Dim work = ResetState()
        StartStubServer()
        Dim vs = WriteFile(work, "vs.exe", "bloque VirusShare"), cl = WriteFile(work, "cl.exe", "ClamAV espejo")
        Dim ex = WriteFile(work, "ex.exe", "lista extra")
        Directory.CreateDirectory(Path.Combine(StubRoot, "vs"))
        ' Block 0 mixes a comment line with one MD5, and block 1 holds one all-"a" MD5, so with cl
        ' and ex the total is 4.
        File.WriteAllText(Path.Combine(StubRoot, "vs", "VirusShare_00000.md5"), "# bloque 0" & vbLf & Md5Of(vs) & vbLf)
        File.WriteAllText(Path.Combine(StubRoot, "vs", "VirusShare_00001.md5"), New String("a"c, 32) & vbLf)
        Directory.CreateDirectory(Path.Combine(StubRoot, "clamav"))
        WriteCvd(Path.Combine(StubRoot, "clamav", "main.cvd"), True, "main.hdb", Md5Of(cl) & ":9:Win.Mirror" & vbLf)
        Using z = ZipFile.Open(Path.Combine(StubRoot, "extra.zip"), ZipArchiveMode.Create)
            Using w As New StreamWriter(z.CreateEntry("lista.csv").Open())
                w.WriteLine("# sha256_hash,nombre")
                ' The CSV quotes its fields and comments out its header, and its hits are reported
                ' as "Lista pública" rather than by the listed name.
                w.WriteLine("""" & Sha256Of(ex) & """,""Extra""")
            End Using
        End Using
        With Settings.Current
            .VirusShareEnabled = True
            .VirusShareBaseUrl = StubUrl & "vs"
            .ClamAvEnabled = True
            .ClamAvMirror = StubUrl & "clamav"
            .SignatureSources.Add(StubUrl & "extra.zip")
        End With

        Assert.True(SignatureDatabase.UpdateFromInternet(Nothing))
        Dim s As New Scanner()
        Assert.Equal("VirusShare", s.ScanFile(vs).ThreatName)
        Assert.Equal("ClamAV: Win.Mirror", s.ScanFile(cl).ThreatName)
        Assert.Equal("Lista pública", s.ScanFile(ex).ThreatName)
        Assert.Equal(4L, SignatureDatabase.Count)

        Dim built = File.GetLastWriteTimeUtc(Path.Combine(AppPaths.SignaturesDir, "md5.db"))
        Dim messages As New List(Of String)
        ' Waiting over a second makes any rewrite of md5.db show a later write time than built.
        Threading.Thread.Sleep(1100)
        SignatureDatabase.UpdateFromInternet(Sub(m) messages.Add(m))
        Assert.Equal(built, File.GetLastWriteTimeUtc(Path.Combine(AppPaths.SignaturesDir, "md5.db")))
        Assert.StartsWith("No hay firmas nuevas", messages.Last())

        ' A block page from the mirror leaves the last good database, and a list taken off the
        ' settings no longer counts.
        File.WriteAllText(Path.Combine(StubRoot, "clamav", "main.cvd"), "<html>bloqueado</html>")
        ' Clearing the last download time makes the mirror be fetched again.
        Settings.Current.LastClamAvDownload = Date.MinValue
        Settings.Current.SignatureSources.Clear()
        SignatureDatabase.UpdateFromInternet(Nothing, True)
        ' The unreadable main.cvd did not remove the Win.Mirror entry, while the extra list no
        ' longer counts once it is taken off the sources.
        Assert.Equal("ClamAV: Win.Mirror", s.ScanFile(cl).ThreatName)
        Assert.Null(s.ScanFile(ex))
    End Sub
End Class
