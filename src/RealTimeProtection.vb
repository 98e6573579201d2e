Imports System.Collections.Generic
Imports System.IO

Public Class RealTimeProtection

    ''' <summary>
    ''' These are the active watchers. IsRunning reports a non-empty list as running.
    ''' </summary>
    Private Shared ReadOnly _watchers As New List(Of FileSystemWatcher)()
    ''' <summary>
    ''' Records the last time each path was queued, compared case-insensitively. It is used to drop
    ''' repeat events for the same file within 3 seconds.
    ''' </summary>
    Private Shared ReadOnly _recent As New Dictionary(Of String, DateTime)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' A single scanner instance is shared by every work item queued from the watcher callbacks.
    ''' </summary>
    Private Shared ReadOnly _scanner As New Scanner()

    Public Shared Event ThreatBlocked(result As ScanResult)

    Public Shared ReadOnly Property IsRunning As Boolean
        Get
            Return _watchers.Count > 0
        End Get
    End Property

    ''' <summary>Activa la vigilancia de las carpetas configuradas.</summary>
    Public Shared Sub Start()
        ' Stopping first disposes any watchers left from an earlier call. Calling Start again
        ' therefore re-reads the folder list without doubling events.
        [Stop]()
        For Each folder In Settings.Current.RealTimeFolders
            ' Missing folders are skipped silently. A folder that exists but cannot be watched is
            ' only logged, and the remaining folders still start.
            If Not Directory.Exists(folder) Then Continue For
            Try
                Dim w As New FileSystemWatcher(folder) With {
                    .IncludeSubdirectories = True,
                    .NotifyFilter = NotifyFilters.FileName Or NotifyFilters.Size Or NotifyFilters.LastWrite,
                    .InternalBufferSize = 65536
                }
                AddHandler w.Created, AddressOf OnChanged
                AddHandler w.Changed, AddressOf OnChanged
                AddHandler w.Renamed, AddressOf OnRenamed
                w.EnableRaisingEvents = True
                _watchers.Add(w)
            Catch ex As Exception
                Logger.Write("No se pudo vigilar " & folder & ": " & ex.Message)
            End Try
        Next
        Logger.Write("Protección en tiempo real activa (" & _watchers.Count & " carpetas)")
    End Sub

    Public Shared Sub [Stop]()
        ' Disabling events before Dispose halts callbacks from this watcher. The list is then
        ' emptied, so IsRunning turns False.
        For Each w In _watchers
            w.EnableRaisingEvents = False
            w.Dispose()
        Next
        _watchers.Clear()
    End Sub

    Private Shared Sub OnRenamed(sender As Object, e As RenamedEventArgs)
        Queue(e.FullPath)
    End Sub

    Private Shared Sub OnChanged(sender As Object, e As FileSystemEventArgs)
        Queue(e.FullPath)
    End Sub

    Private Shared Sub Queue(p As String)
        ' Watcher callbacks can arrive on several threads at once, so the dictionary is locked. A
        ' file saved twice within 3 seconds is queued only once. Past 2000 entries the whole map
        ' is cleared, so the next event for any path is queued again.
        SyncLock _recent
            Dim last As DateTime
            If _recent.TryGetValue(p, last) AndAlso (DateTime.Now - last).TotalSeconds < 3 Then Return
            _recent(p) = DateTime.Now
            If _recent.Count > 2000 Then _recent.Clear()
        End SyncLock

        Threading.ThreadPool.QueueUserWorkItem(Sub()
                                                   ' Espera hasta que el archivo deje de estar bloqueado (máx ~7 s).
                                                   For i = 1 To 10
                                                       ' Polls up to 10 times, every 700 ms. If the file is
                                                       ' still locked after that, the scan is attempted
                                                       ' anyway as long as the file exists.
                                                       Threading.Thread.Sleep(700)
                                                       If IsReadable(p) Then Exit For
                                                   Next
                                                   ' Files deleted or renamed away during the wait are
                                                   ' dropped.
                                                   If Not File.Exists(p) Then Return

                                                   Dim r = _scanner.ScanFile(p)
                                                   ' When ScanFile returns Nothing, the work item ends
                                                   ' without consulting ThreatHandler.
                                                   If r Is Nothing Then Return

                                                   Dim dec = ThreatHandler.Handle(r, ThreatSource.RealTime, Nothing)
                                                   ' The event is raised only when the decision both
                                                   ' quarantined the file and did so automatically. It
                                                   ' fires on the pool thread, so handlers run off the
                                                   ' UI thread.
                                                   If dec.Quarantined AndAlso dec.Automatic Then
                                                       RaiseEvent ThreatBlocked(r)
                                                   End If
                                               End Sub)
    End Sub

    Private Shared Function IsReadable(p As String) As Boolean
        Try
            ' Opening for read with FileShare.Read fails while another process holds write access.
            ' That failure is the signal that the file is still being written.
            Using fs As New FileStream(p, FileMode.Open, FileAccess.Read, FileShare.Read)
                Return True
            End Using
        Catch
            Return False
        End Try
    End Function

End Class
