Imports System.IO
Imports System.Xml.Serialization

''' <summary>
''' Cuarentena: cifrado XOR reversible, índice XML, recuperación y exclusión.
''' Dos opciones explícitas para el usuario: Recuperar / Recuperar y excluir.
''' </summary>
Public Class QuarantineManager

    Public Shared Event Changed()

    ''' <summary>
    ''' XOR with one fixed byte undoes itself, so XorCopy both encodes into quarantine and decodes
    ''' out of it (x Xor k Xor k = x). The file length does not change.
    ''' </summary>
    Private Const XorKey As Byte = &H5A
    ''' <summary>
    ''' Serialises reads and writes of index.xml. SyncLock is re-entrant on the same thread.
    ''' </summary>
    Private Shared ReadOnly _lock As New Object
    Private Shared ReadOnly Property IndexFile As String
        Get
            Return Path.Combine(AppPaths.QuarantineDir, "index.xml")
        End Get
    End Property

    ''' <summary>
    ''' Returns an empty list if the index is missing or cannot be read. The read error is logged,
    ''' not thrown, and an unreadable index is renamed aside so the next save does not write over
    ''' its records.
    ''' </summary>
    Public Shared Function GetAll() As List(Of QuarantineEntry)
        SyncLock _lock
            Try
                If File.Exists(IndexFile) Then
                    Dim x As New XmlSerializer(GetType(List(Of QuarantineEntry)))
                    Using fs = File.OpenRead(IndexFile)
                        Return CType(x.Deserialize(fs), List(Of QuarantineEntry))
                    End Using
                End If
            Catch ex As Exception
                Logger.Write("Error leyendo índice de cuarentena: " & ex.Message)
                Try
                    File.Move(IndexFile, Path.ChangeExtension(IndexFile, DateTime.Now.ToString("yyyyMMddHHmmss") & ".dañado"))
                Catch
                End Try
            End Try
            Return New List(Of QuarantineEntry)
        End SyncLock
    End Function

    Private Shared Sub SaveAll(list As List(Of QuarantineEntry))
        SyncLock _lock
            Dim x As New XmlSerializer(GetType(List(Of QuarantineEntry)))
            Using fs = File.Create(IndexFile)
                x.Serialize(fs, list)
            End Using
        End SyncLock
        ' Raised after the file is closed and outside this lock, so handlers that call GetAll see
        ' the new index. Quarantine still holds the lock here; the main window's handler only
        ' queues its reload on the UI thread.
        RaiseEvent Changed()
    End Sub

    ''' <summary>Pone un archivo infectado en cuarentena (mueve y cifra).</summary>
    Public Shared Function Quarantine(r As ScanResult) As Boolean
        Try
            If Not File.Exists(r.FilePath) Then Return False
            ' Processes running from this path are stopped first, so the file can be read and
            ' deleted.
            ProcessKiller.KillByPath(r.FilePath)

            ' Hash, attributes and size come from the original, before it is removed. Restore and
            ' the length check rely on them.
            Dim entry As New QuarantineEntry With {
                .Id = Guid.NewGuid.ToString("N"),
                .OriginalPath = r.FilePath,
                .ThreatName = r.ThreatName,
                .Sha256 = If(String.IsNullOrEmpty(r.Sha256), Scanner.SafeHash(r.FilePath), r.Sha256),
                .QuarantinedAt = DateTime.Now,
                .VolumeSerial = UsbGuard.GetVolumeSerial(Path.GetPathRoot(r.FilePath)),
                .OriginalAttributes = CInt(File.GetAttributes(r.FilePath)),
                .SizeBytes = New FileInfo(r.FilePath).Length
            }
            ' An "N" GUID is 32 hex digits with no hyphens, which keeps each .qtn name unique.
            Dim dest = Path.Combine(AppPaths.QuarantineDir, entry.Id & ".qtn")
            XorCopy(r.FilePath, dest)
            ' Only the length is compared, which works because XOR keeps the size. The original is
            ' deleted only after this check passes.
            If Not File.Exists(dest) OrElse New FileInfo(dest).Length <> entry.SizeBytes Then
                Throw New IOException("La copia en cuarentena no se pudo verificar.")
            End If
            ' Clearing the attributes first lets File.Delete remove read-only files.
            File.SetAttributes(r.FilePath, FileAttributes.Normal)
            File.Delete(r.FilePath)

            ' Read, add and save under one lock, so a quarantine on another thread does not save
            ' over this entry.
            SyncLock _lock
                Dim list = GetAll()
                list.Add(entry)
                SaveAll(list)
            End SyncLock
            Logger.Write($"CUARENTENA: {r.ThreatName} -> {r.FilePath}")
            Return True
        Catch ex As Exception
            Logger.Write($"No se pudo poner en cuarentena {r.FilePath}: {ex.Message}")
            Return False
        End Try
    End Function

    ''' <summary>Restaura un elemento a su ubicación original (o a una alternativa).</summary>
    Public Shared Sub Restore(id As String, Optional alternatePath As String = Nothing)
        Dim list = GetAll()
        Dim e = list.FirstOrDefault(Function(x) x.Id = id)
        If e Is Nothing Then Throw New ArgumentException("Elemento no encontrado en cuarentena.")

        Dim src = Path.Combine(AppPaths.QuarantineDir, e.Id & ".qtn")
        Dim destPath = If(String.IsNullOrEmpty(alternatePath), e.OriginalPath, alternatePath)
        Dim destDir = Path.GetDirectoryName(destPath)
        If Not Directory.Exists(destDir) Then
            Throw New DirectoryNotFoundException("No existe la carpeta de destino: " & destDir & vbCrLf &
                                                 "¿Está conectado el pendrive? También podés restaurar en otra ubicación.")
        End If
        ' XorCopy opens with CreateNew, which would also fail on an existing file. This check
        ' gives a clearer message.
        If File.Exists(destPath) Then Throw New IOException("Ya existe un archivo en " & destPath)

        ' Order: copy, then attributes, then delete the .qtn, then the index. If the copy throws,
        ' the item stays in quarantine.
        XorCopy(src, destPath)
        Try
            ' Attribute restore is best effort. A failure here does not stop the restore.
            File.SetAttributes(destPath, CType(e.OriginalAttributes, FileAttributes))
        Catch
        End Try
        File.Delete(src)
        list.Remove(e)
        SaveAll(list)
        Logger.Write("RESTAURADO: " & destPath)
    End Sub

    ''' <summary>DOS CLICS – 1) RECUPERAR Y EXCLUIR: restaura el archivo y marca
    ''' su hash y ubicación como confiables (inmunes a futuros análisis).</summary>
    Public Shared Sub RestoreAndExclude(id As String, Optional alternatePath As String = Nothing)
        ' Exclusions are saved before Restore runs. If Restore throws, they stay saved.
        Dim e = GetAll().FirstOrDefault(Function(x) x.Id = id)
        If e IsNot Nothing Then
            Dim s = Settings.Current
            If Not String.IsNullOrEmpty(e.Sha256) AndAlso Not s.IsHashExcluded(e.Sha256) Then
                s.ExcludedHashes.Add(e.Sha256)
            End If
            Dim dest = If(String.IsNullOrEmpty(alternatePath), e.OriginalPath, alternatePath)
            ' The excluded path is the restore target, so an alternate path is excluded instead of
            ' the original. Duplicates are checked without regard to case.
            If Not s.ExcludedPaths.Contains(dest, StringComparer.OrdinalIgnoreCase) Then
                s.ExcludedPaths.Add(dest)
            End If
            s.Save()
            Restore(id, alternatePath)
            Logger.Write("EXCLUIDO: " & dest)
        End If
    End Sub

    ''' <summary>DOS CLICS – 2) ELIMINAR: destruye el archivo cifrado definitivamente.</summary>
    Public Shared Sub DeletePermanently(id As String)
        Dim list = GetAll()
        Dim e = list.FirstOrDefault(Function(x) x.Id = id)
        If e IsNot Nothing Then
            Dim src = Path.Combine(AppPaths.QuarantineDir, e.Id & ".qtn")
            ' A missing .qtn file is tolerated, and the index entry is still removed.
            If File.Exists(src) Then File.Delete(src)
            list.Remove(e)
            SaveAll(list)
            Logger.Write("ELIMINADO de cuarentena: " & e.OriginalPath)
        End If
    End Sub

    ''' <summary>Extrae un elemento a una carpeta temporal (para re-escaneo o VirusTotal).</summary>
    Public Shared Function ExtractToTemp(id As String) As String
        Dim e = GetAll().FirstOrDefault(Function(x) x.Id = id)
        If e Is Nothing Then Throw New ArgumentException("Elemento no encontrado en cuarentena.")
        ' Each entry gets its own subfolder, so the original file name is kept without clashing
        ' with other entries.
        Dim tmpDir = Path.Combine(AppPaths.BaseDir, "vt_tmp", e.Id)
        Directory.CreateDirectory(tmpDir)
        Dim tmp = Path.Combine(tmpDir, Path.GetFileName(e.OriginalPath))
        ' Any earlier extraction is removed because XorCopy refuses to overwrite.
        If File.Exists(tmp) Then File.Delete(tmp)
        XorCopy(Path.Combine(AppPaths.QuarantineDir, e.Id & ".qtn"), tmp)
        Return tmp
    End Function

    Public Shared Sub DeleteTemp(tempPath As String)
        Try
            If File.Exists(tempPath) Then File.Delete(tempPath)
            Dim d = Path.GetDirectoryName(tempPath)
            ' The folder is removed only when empty. All errors here are ignored.
            If Directory.Exists(d) AndAlso Not Directory.EnumerateFileSystemEntries(d).Any Then Directory.Delete(d)
        Catch
        End Try
    End Sub

    Private Shared Sub XorCopy(src As String, dest As String)
        ' VB sets the upper bound here, so the buffer holds 65536 bytes.
        Dim buf(65535) As Byte
        ' FileShare.ReadWrite lets the source be read while another process holds it open.
        ' CreateNew throws if the destination exists.
        Using fin As New FileStream(src, FileMode.Open, FileAccess.Read, FileShare.ReadWrite),
              fout As New FileStream(dest, FileMode.CreateNew, FileAccess.Write)
            Do
                Dim n = fin.Read(buf, 0, buf.Length)
                If n <= 0 Then Exit Do
                For i = 0 To n - 1
                    ' Only the n bytes actually read are transformed and written.
                    buf(i) = buf(i) Xor XorKey
                Next
                fout.Write(buf, 0, n)
            Loop
        End Using
    End Sub

End Class
