''' <summary>
''' Tests the quarantine store. Each quarantined file is kept as an id-named .qtn file in
''' AppPaths.QuarantineDir and listed in index.xml, and the tests restore it to its original or
''' another place, restore it with exclusions, delete it for good, and cope with an unreadable
''' index. QuarantineNew writes a file in the work folder, quarantines it with the threat name
''' Prueba and returns the single entry for that path. The other tests then act on that entry by its
''' id.
''' </summary>
<Collection("Ixdario")>
Public Class QuarantineTests
    Private ReadOnly _work As String

    Public Sub New()
        _work = ResetState()
    End Sub

    Private Function QuarantineNew(name As String, content As String) As QuarantineEntry
        Dim f = WriteFile(_work, name, content)
        Assert.True(QuarantineManager.Quarantine(New ScanResult With {.FilePath = f, .ThreatName = "Prueba"}))
        Return QuarantineManager.GetAll().Single(Function(x) x.OriginalPath = f)
    End Function

    <Fact>
    Public Sub Quarantine_encodes_the_file_and_restore_brings_back_the_same_bytes()
        Dim e = QuarantineNew("virus.exe", "contenido original")
        Assert.False(File.Exists(e.OriginalPath))
        Dim stored = File.ReadAllBytes(Path.Combine(AppPaths.QuarantineDir, e.Id & ".qtn"))
        ' "contenido original" is 18 ASCII bytes, so the stored file keeps the length while its
        ' bytes differ from the text.
        Assert.Equal(18, stored.Length)
        Assert.NotEqual("contenido original", Encoding.UTF8.GetString(stored))
        ' The volume serial is recorded as eight upper-case hex digits.
        Assert.Matches("^[0-9A-F]{8}$", e.VolumeSerial)

        QuarantineManager.Restore(e.Id)
        Assert.Equal("contenido original", File.ReadAllText(e.OriginalPath))
        ' The restored file's SHA-256 must equal the one recorded at quarantine time, and the
        ' entry must leave the list.
        Assert.Equal(Sha256Of(e.OriginalPath), e.Sha256)
        Assert.Empty(QuarantineManager.GetAll())
    End Sub

    <Fact>
    Public Sub Restore_into_a_missing_folder_throws_and_an_alternate_place_works()
        Dim e = QuarantineNew("en-pendrive.exe", "datos")
        Dim gone = Path.Combine(_work, "pendrive")
        e.OriginalPath = Path.Combine(gone, "en-pendrive.exe")
        ' The index is rewritten by hand so that the stored original path points into a folder
        ' that does not exist.
        Dim list = QuarantineManager.GetAll() : list(0).OriginalPath = e.OriginalPath
        Using fs = File.Create(Path.Combine(AppPaths.QuarantineDir, "index.xml"))
            Call New Xml.Serialization.XmlSerializer(GetType(List(Of QuarantineEntry))).Serialize(fs, list)
        End Using
        Assert.Throws(Of DirectoryNotFoundException)(Sub() QuarantineManager.Restore(e.Id))
        Dim other = Path.Combine(_work, "recuperado.exe")
        ' Restore with a second path writes the file there instead of to the missing folder.
        QuarantineManager.Restore(e.Id, other)
        Assert.Equal("datos", File.ReadAllText(other))
    End Sub

    <Fact>
    Public Sub Restore_and_exclude_adds_the_hash_and_the_path_to_the_exclusions()
        Dim e = QuarantineNew("confiable.exe", "herramienta")
        QuarantineManager.RestoreAndExclude(e.Id)
        Assert.True(File.Exists(e.OriginalPath))
        ' After RestoreAndExclude, the hash and path exclusions make the scanner return Nothing
        ' for the restored file.
        Assert.True(Settings.Current.IsHashExcluded(e.Sha256))
        Assert.True(Settings.Current.IsPathExcluded(e.OriginalPath))
        Assert.Null(New Scanner().ScanFile(e.OriginalPath))
    End Sub

    <Fact>
    Public Sub An_unreadable_index_is_kept_aside_and_not_written_over()
        Directory.CreateDirectory(AppPaths.QuarantineDir)
        ' The index is truncated XML. After a new quarantine, some index* file must still hold
        ' exactly this text.
        Dim broken = "<ArrayOfQuarantineEntry><QuarantineEntry><Id>cortado"
        File.WriteAllText(Path.Combine(AppPaths.QuarantineDir, "index.xml"), broken)
        QuarantineNew("despues.exe", "nuevo")
        Assert.Contains(Directory.GetFiles(AppPaths.QuarantineDir, "index*"), Function(f) File.ReadAllText(f) = broken)
    End Sub

    <Fact>
    Public Sub Delete_permanently_removes_the_file_and_the_entry()
        Dim e = QuarantineNew("borrar.exe", "basura")
        Dim changed = 0
        Dim handler As QuarantineManager.ChangedEventHandler = Sub() changed += 1
        AddHandler QuarantineManager.Changed, handler
        QuarantineManager.DeletePermanently(e.Id)
        RemoveHandler QuarantineManager.Changed, handler
        Assert.False(File.Exists(Path.Combine(AppPaths.QuarantineDir, e.Id & ".qtn")))
        Assert.Empty(QuarantineManager.GetAll())
        ' DeletePermanently must raise Changed exactly once.
        Assert.Equal(1, changed)
    End Sub
End Class
