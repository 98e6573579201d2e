''' <summary>
''' Checks Scanner.ScanFile against its rules: the double-extension heuristic, and custom signatures
''' in custom.txt that reach non-risky extensions only with ScanAllFiles. It also covers exclusions
''' by path, hash and folder from settings and from the exclusions file, the empty and size limits,
''' and the reading of shortcut targets. The constructor adds one listed file to the custom
''' signatures and calls UpdateFromInternet, so every test can scan that file. ShellLink builds the
''' small .lnk byte layout that WshShortcut parses.
''' </summary>
<Collection("Ixdario")>
Public Class ScannerTests
    Private ReadOnly _work As String
    Private ReadOnly _listed As String

    Public Sub New()
        _work = ResetState()
        ' A file whose hash is in custom.txt, with an extension outside the risky list.
        _listed = WriteFile(_work, "foto.jpg", "contenido listado")
        ' A custom line is the hash, then a name; the scanner reports it as "Propia: " plus that
        ' name.
        File.AppendAllText(SignatureDatabase.CustomFile, Sha256Of(_listed) & " Listado" & vbLf)
        SignatureDatabase.UpdateFromInternet(Nothing)
    End Sub

    <Fact>
    Public Sub Double_extension_is_reported_by_the_heuristic()
        Dim r = New Scanner().ScanFile(WriteFile(_work, "documento.pdf.exe", "MZ cualquiera"))
        Assert.Equal("Heur.DobleExtension", r.ThreatName)
        Assert.Equal(DetectionKind.Heuristic, r.Kind)
        ' A single .exe extension is not flagged, even with MZ content.
        Assert.Null(New Scanner().ScanFile(WriteFile(_work, "programa.exe", "MZ cualquiera")))
    End Sub

    <Fact>
    Public Sub Extension_outside_the_risky_list_is_scanned_only_with_ScanAllFiles()
        Assert.Null(New Scanner().ScanFile(_listed))
        Dim r = New Scanner() With {.ScanAllFiles = True}.ScanFile(_listed)
        Assert.Equal("Propia: Listado", r.ThreatName)
        Assert.Equal(DetectionKind.Signature, r.Kind)
        Assert.Equal(Sha256Of(_listed), r.Sha256)
    End Sub

    <Fact>
    Public Sub Excluded_paths_and_hashes_are_not_reported()
        Dim s As New Scanner() With {.ScanAllFiles = True}
        Dim a = WriteFile(_work, "a.pdf.exe", "uno"), b = WriteFile(_work, "b.pdf.exe", "dos")
        Settings.Current.ExcludedPaths.Add(a)
        ' The hash is stored in upper case and must still match, so the comparison ignores case.
        Settings.Current.ExcludedHashes.Add(Sha256Of(_listed).ToUpperInvariant())
        ' A folder entry covers the files inside it, not those of a sibling whose name starts the same.
        Dim folder = Directory.CreateDirectory(Path.Combine(_work, "excluida")).FullName
        Directory.CreateDirectory(folder & "2")
        ' The exclusions file takes one path per line. Here b is excluded as a file and folder as
        ' a folder.
        File.AppendAllText(ExclusionsFile.FilePath, b & vbCrLf & folder & vbCrLf)
        Assert.Null(s.ScanFile(a))
        Assert.Null(s.ScanFile(_listed))
        Assert.Null(s.ScanFile(b))
        Assert.Null(s.ScanFile(WriteFile(folder, "d.pdf.exe", "cuatro")))
        ' The name "excluida2" starts the same as "excluida" but belongs to a different folder, so
        ' its file is still reported.
        Assert.NotNull(s.ScanFile(WriteFile(folder & "2", "d.pdf.exe", "cuatro")))
        Assert.NotNull(s.ScanFile(WriteFile(_work, "c.pdf.exe", "tres")))
    End Sub

    <Fact>
    Public Sub Empty_and_oversize_files_are_skipped()
        Dim s As New Scanner()
        Assert.Null(s.ScanFile(WriteFile(_work, "vacio.pdf.exe", "")))
        Dim f = WriteFile(_work, "grande.pdf.exe", "algo")
        Assert.NotNull(s.ScanFile(f))
        ' With MaxFileSizeMB at 0, even the four-byte file counts as oversize.
        Settings.Current.MaxFileSizeMB = 0
        Assert.Null(s.ScanFile(f))
    End Sub

    <Fact>
    Public Sub Exclusion_file_is_created_and_reloaded_by_itself()
        ExclusionsFile.EnsureDefault()
        Dim f = WriteFile(_work, "x.pdf.exe", "x")
        Assert.False(ExclusionsFile.IsExcluded(f))
        ' EnsureDefault writes a default file that lists C:\Windows\tspc.
        Assert.Contains("C:\Windows\tspc", ExclusionsFile.GetPaths())
        ' A path in the file may be wrapped in double quotes.
        File.AppendAllText(ExclusionsFile.FilePath, """" & f & """" & vbCrLf)
        ' The file is looked at again after its 3-second pause.
        Threading.Thread.Sleep(3100)
        Assert.True(ExclusionsFile.IsExcluded(f))
        Assert.Null(New Scanner().ScanFile(f))
    End Sub

    <Fact>
    Public Sub Shortcut_target_and_arguments_are_read_from_a_lnk_file()
        Dim lnk = Path.Combine(_work, "fotos.lnk")
        File.WriteAllBytes(lnk, ShellLink("C:\Windows\System32\cmd.exe", "/c start x.vbs"))
        ' GetShortcutTarget joins target and arguments with a space. It gives an empty string for
        ' a file that is not a shell link.
        Assert.Equal("C:\Windows\System32\cmd.exe /c start x.vbs", Scanner.GetShortcutTarget(lnk))
        Assert.Equal("", Scanner.GetShortcutTarget(WriteFile(_work, "falso.lnk", "no es un acceso directo")))
    End Sub

    ''' <summary>A Shell Link file: header, an ID list, LinkInfo with a local base path, and the arguments.</summary>
    Private Shared Function ShellLink(target As String, arguments As String) As Byte()
        Dim ms As New MemoryStream(), w As New BinaryWriter(ms)
        ' The header size 0x4C comes first, then the shell link class id.
        w.Write(&H4C) : w.Write(New Guid("00021401-0000-0000-C000-000000000046").ToByteArray())
        ' HasLinkTargetIDList, HasLinkInfo, HasArguments, IsUnicode
        w.Write(&H1 Or &H2 Or &H20 Or &H80)
        ' The header so far holds 4 size bytes, 16 id bytes and 4 flag bytes, so 0x4C - 24 = 52
        ' zero bytes complete it. The array's upper bound is one less than that.
        w.Write(New Byte(&H4C - 24 - 1) {})
        ' An ID list of 4 bytes, which the reader skips as 2 + 4 bytes.
        w.Write(CShort(4)) : w.Write(New Byte() {2, 0, 0, 0})
        Dim basePath = Encoding.Default.GetBytes(target & ChrW(0))
        ' LinkInfo size = 28 header + 16 volume id + base path with its zero + 1 zero byte for the
        ' empty suffix. For C:\Windows\System32\cmd.exe that is 28 + 16 + 28 + 1 = 73; header size
        ' 28, flag 1 for a local base path.
        w.Write(28 + 16 + basePath.Length + 1) : w.Write(28) : w.Write(1)
        ' The volume id starts at 28 and the base path at 44; there is no network part, and the
        ' suffix sits right after the base path.
        w.Write(28) : w.Write(28 + 16) : w.Write(0) : w.Write(28 + 16 + basePath.Length)
        ' Volume id block: size 16, drive type 3, serial 0, label offset 16.
        w.Write(16) : w.Write(3) : w.Write(0) : w.Write(16)
        w.Write(basePath) : w.Write(CByte(0))
        ' Arguments are a character count followed by UTF-16 bytes, matching the IsUnicode flag:
        ' "/c start x.vbs" is 14 characters, 28 bytes.
        w.Write(CShort(arguments.Length)) : w.Write(Encoding.Unicode.GetBytes(arguments))
        Return ms.ToArray()
    End Function
End Class
