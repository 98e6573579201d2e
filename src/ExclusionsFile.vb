' Keeps a cached list of excluded paths from an ini file in the application folder and answers
' whether a given path is covered by one of them. IsExcluded calls GetPaths on every query.
' GetPaths rereads the file at most once every three seconds, and only when its last-write time
' has changed, so edits take effect without a restart. Parse turns the raw lines into usable
' paths. One lock guards all cached state, and callers get a copy of the list.
Imports System.IO

Public Module ExclusionsFile

    ''' <summary>
    ''' Guards _paths, _lastWriteUtc and _lastCheck, which GetPaths reads and replaces together.
    ''' </summary>
    Private ReadOnly _lock As New Object()
    Private _paths As New List(Of String)
    ''' <summary>
    ''' Date.MinValue means nothing has been read yet, so the first check that finds the file always
    ''' parses it.
    ''' </summary>
    Private _lastWriteUtc As Date = Date.MinValue
    ''' <summary>
    ''' Starting at MinValue makes the very first GetPaths call examine the file instead of waiting
    ''' three seconds.
    ''' </summary>
    Private _lastCheck As Date = Date.MinValue

    Public ReadOnly Property FilePath As String
        Get
            Return Path.Combine(AppPaths.BaseDir, "exclusiones.ini")
        End Get
    End Property

    ' Crea el archivo con instrucciones si no existe (nunca lo trata como amenaza).
    Public Sub EnsureDefault()
        Try
            ' An existing file is never rewritten, so the user's own entries survive every call.
            If File.Exists(FilePath) Then Return
            File.WriteAllText(FilePath,
                "; ============================================================" & vbCrLf &
                ";  LannoRen System - exclusiones.ini" & vbCrLf &
                ";  Carpetas y archivos que Ixdario NO analiza." & vbCrLf &
                ";" & vbCrLf &
                ";  - Una ruta por linea." & vbCrLf &
                ";  - Las lineas que empiezan con ; o # son comentarios." & vbCrLf &
                ";  - Se admiten carpetas (todo su contenido) y archivos sueltos." & vbCrLf &
                ";  - Se pueden usar variables de entorno, por ejemplo: %windir%\Temp" & vbCrLf &
                ";  - Los cambios se aplican solos." & vbCrLf &
                "; ============================================================" & vbCrLf &
                vbCrLf &
                "[Exclusiones]" & vbCrLf &
                "C:\Windows\tspc" & vbCrLf)
        Catch ex As Exception
            Logger.Write("No se pudo crear exclusiones.ini: " & ex.Message)
        End Try
    End Sub

    ' ¿Esta ruta queda excluida?
    Public Function IsExcluded(filePath As String) As Boolean
        ' Null or empty paths are reported as not excluded without reading the list.
        If String.IsNullOrEmpty(filePath) Then Return False
        Dim list = GetPaths()
        For Each entry In list
            ' Coincidencia exacta del archivo o de una carpeta superior
            If filePath.Equals(entry, StringComparison.OrdinalIgnoreCase) Then Return True
            ' The trailing separator makes "C:\Temp" cover "C:\Temp\a.exe" but not
            ' "C:\Temp2\a.exe"; exact file entries are matched just above.
            Dim dir = entry.TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
            If filePath.StartsWith(dir, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function

    Public Function GetPaths() As List(Of String)
        SyncLock _lock
            ' Calls within 3 seconds of the last check return the cached list, even if the file
            ' changed meanwhile. For example, checks at 0 s and 2 s share one read, and a check at
            ' 3 s looks at the file again.
            If (DateTime.UtcNow - _lastCheck).TotalSeconds >= 3 Then
                _lastCheck = DateTime.UtcNow
                ' Any I/O or parse error leaves the previous list in place; _lastCheck is already
                ' updated, so the next attempt comes three seconds later.
                Try
                    If File.Exists(FilePath) Then
                        Dim w = File.GetLastWriteTimeUtc(FilePath)
                        If w <> _lastWriteUtc Then
                            ' The write time is kept only after a good read, so a failed read is
                            ' tried again on the next check.
                            _paths = Parse(File.ReadAllLines(FilePath))
                            _lastWriteUtc = w
                        End If
                    Else
                        ' Deleting the file clears all exclusions, and resetting the write time
                        ' makes a re-created file parse on the next check.
                        _paths = New List(Of String)()
                        _lastWriteUtc = Date.MinValue
                    End If
                Catch
                End Try
            End If
            ' A copy is returned so callers can iterate outside the lock while another thread
            ' replaces _paths.
            Return New List(Of String)(_paths)
        End SyncLock
    End Function

    Private Function Parse(lines As String()) As List(Of String)
        Dim result As New List(Of String)()
        For Each raw In lines
            Dim line = If(raw, "").Trim()
            If line.Length = 0 Then Continue For
            If line(0) = ";"c OrElse line(0) = "#"c Then Continue For
            ' Section headers are skipped, so entries from every section are merged into one list.
            If line(0) = "["c Then Continue For
            ' Quita prefijos tipo "clave =" si existieran
            Dim eq = line.IndexOf("="c)
            ' The prefix is cut only when a backslash follows the '='. "dir = C:\Temp" becomes
            ' "C:\Temp", while "C:\a=b" keeps its '=' because its backslash comes first.
            If eq >= 0 AndAlso line.IndexOf("\"c) > eq Then line = line.Substring(eq + 1).Trim()
            Try
                ' Expands entries such as %windir%\Temp; if expansion throws, the line is kept as
                ' written.
                line = Environment.ExpandEnvironmentVariables(line)
            Catch
            End Try
            ' Removes surrounding double quotes, then any spaces that were inside them.
            line = line.Trim(""""c).Trim()
            If line.Length > 0 Then result.Add(line)
        Next
        Return result
    End Function

End Module
