Imports System.IO
Imports System.Threading

''' <summary>
''' Protección en tiempo real de Ixdario. Mientras la protección en tiempo
''' real y el escaneo de fondo están activos, analiza archivos de forma
''' gradual y silenciosa en dos formas:
'''   1. REACTIVO: vigila el perfil del usuario y los discos fijos con
'''      FileSystemWatcher y pone en cola las carpetas con archivos nuevos
'''      o modificados.
'''   2. PROACTIVO: los archivos que ya estaban antes no generan eventos,
'''      así que cada cierto número de días un trabajador de fondo recorre
'''      el sistema poco a poco.
''' Nunca compite con el trabajo del usuario: va más rápido cuando el PC
''' está libre y se aparta en cuanto detecta carga de CPU. Los archivos
''' detectados se pasan al gestor de amenazas.
''' </summary>
Public NotInheritable Class BackgroundScanner

    Public Shared Event StateChanged(text As String)

    Private Shared _thread As Thread
    Private Shared _stop As Boolean
    Private Shared ReadOnly _scanner As New Scanner()

    ' --- Cola de carpetas "calientes" (modificadas recientemente) a escanear ---
    Private Shared ReadOnly _hotFolders As New Queue(Of String)()
    ''' <summary>
    ''' Holds the same folders as _hotFolders, case-insensitively, so a folder is queued at most
    ''' once.
    ''' </summary>
    Private Shared ReadOnly _hotSet As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Private Shared ReadOnly _hotLock As New Object()

    ' --- Pila de carpetas pendientes en el recorrido completo periódico ---
    Private Shared ReadOnly _crawl As New Stack(Of String)()
    Private Shared _crawlActive As Boolean

    ' --- Marcas de archivos ya revisados (ruta + última escritura) ---
    Private Shared ReadOnly _seen As New Dictionary(Of String, Date)(StringComparer.OrdinalIgnoreCase)

    ' --- Observadores de carpetas (protección reactiva en tiempo real) ---
    Private Shared ReadOnly _watchers As New List(Of FileSystemWatcher)()

    ' --- Estado para mostrar en la interfaz (en tiempo real) ---
    Private Shared _state As String = "Detenido"

    Private Sub New()
    End Sub

    Public Shared ReadOnly Property State As String
        Get
            Return _state
        End Get
    End Property
    Public Shared Property FilesScannedTotal As Long
    Public Shared Property LastScannedFile As String = ""

    Private Shared Sub SetState(s As String)
        _state = s
        RaiseEvent StateChanged(s)
    End Sub

    ''' <summary>
    ''' True once Stop ran, or once a later Start gave the loop a new thread: a loop that Start
    ''' replaced while it slept ends instead of running beside the new one.
    ''' </summary>
    Private Shared ReadOnly Property Stopping As Boolean
        Get
            Return _stop OrElse _thread IsNot Thread.CurrentThread
        End Get
    End Property

    Public Shared ReadOnly Property IsRunning As Boolean
        Get
            Return _thread IsNot Nothing AndAlso _thread.IsAlive
        End Get
    End Property

    ''' <summary>
    ''' Pone en marcha la protección en tiempo real (si el escaneo de fondo
    ''' está activado): inicia los observadores de carpetas y el hilo de
    ''' análisis de fondo.
    ''' </summary>
    Public Shared Sub Start()
        ' Stops first so that repeated Start calls do not stack a second set of watchers.
        [Stop]()
        If Not Settings.Current.BackgroundScanEnabled Then
            SetState("Desactivado")
            Return
        End If
        _stop = False
        StartFolderWatchers()
        _thread = New Thread(AddressOf RunLoop) With {
            .IsBackground = True,
            .Priority = ThreadPriority.Lowest
        }
        _thread.Start()
        SetState("En espera")
    End Sub

    Public Shared Sub [Stop]()
        _stop = True
        StopFolderWatchers()
        _thread = Nothing
    End Sub

    ' --- Vigilancia de carpetas del usuario (protección reactiva) ---

    Private Shared Sub StartFolderWatchers()
        If Not Settings.Current.ScanOpenedFolders Then Return
        Dim roots As New List(Of String) From {
            Environment.GetFolderPath(Environment.SpecialFolder.UserProfile)
        }
        ' Añade también las raíces de los discos locales fijos (aunque el
        ' perfil de usuario no cubra alguna unidad secundaria).
        For Each d In IO.DriveInfo.GetDrives()
            Try
                If d.DriveType = IO.DriveType.Fixed AndAlso d.IsReady Then
                    roots.Add(d.RootDirectory.FullName)
                End If
            Catch
            End Try
        Next
        ' Distinct avoids a second watcher on a root listed twice. A root that fails to open is
        ' skipped.
        For Each r In roots.Distinct(StringComparer.OrdinalIgnoreCase)
            Try
                Dim w As New FileSystemWatcher(r) With {
                    .IncludeSubdirectories = True,
                    .NotifyFilter = NotifyFilters.FileName Or NotifyFilters.LastWrite,
                    .InternalBufferSize = 65536
                }
                AddHandler w.Created, Sub(s, e) MarkHot(e.FullPath)
                AddHandler w.Changed, Sub(s, e) MarkHot(e.FullPath)
                AddHandler w.Renamed, Sub(s, e) MarkHot(e.FullPath)
                w.EnableRaisingEvents = True
                _watchers.Add(w)
            Catch
            End Try
        Next
    End Sub

    Private Shared Sub StopFolderWatchers()
        For Each w In _watchers
            Try
                w.EnableRaisingEvents = False
                w.Dispose()
            Catch
            End Try
        Next
        _watchers.Clear()
    End Sub

    ''' <summary>
    ''' Recibe un aviso de archivo creado/modificado y guarda su carpeta en
    ''' la cola "caliente" para que el hilo de fondo la escanee pronto.
    ''' </summary>
    Private Shared Sub MarkHot(changedPath As String)
        Try
            Dim dir As String
            ' Create and rename events can name a directory. For a file, its containing folder is
            ' queued, so the whole folder gets scanned.
            If IO.Directory.Exists(changedPath) Then
                dir = changedPath
            Else
                dir = IO.Path.GetDirectoryName(changedPath)
            End If
            If String.IsNullOrEmpty(dir) Then Return

            ' Nunca escanear dentro de la propia carpeta de la aplicación.
            If dir.StartsWith(AppPaths.BaseDir, StringComparison.OrdinalIgnoreCase) Then Return

            SyncLock _hotLock
                ' Add returns False for a folder already waiting. Past 500 entries, the oldest is
                ' removed from both the queue and the set to bound memory.
                If _hotSet.Add(dir) Then
                    _hotFolders.Enqueue(dir)
                    If _hotFolders.Count > 500 Then
                        Dim old = _hotFolders.Dequeue()
                        _hotSet.Remove(old)
                    End If
                End If
            End SyncLock
        Catch
        End Try
    End Sub

    Private Shared Function NextHotFolder() As String
        SyncLock _hotLock
            If _hotFolders.Count = 0 Then Return Nothing
            Dim f = _hotFolders.Dequeue()
            ' Removing the folder from the set lets it be queued again if it changes later.
            _hotSet.Remove(f)
            Return f
        End SyncLock
    End Function

    ''' <summary>
    ''' Any exception is logged and the loop retries after 10 s. The loop ends when Stopping is
    ''' set.
    ''' </summary>
    Private Shared Sub RunLoop()
        While Not Stopping
            Try
                Dim s = Settings.Current
                If Not s.RealTimeProtection OrElse Not s.BackgroundScanEnabled Then
                    SetState("En pausa")
                    SleepMs(5000)
                    Continue While
                End If

                Dim avg = SystemMonitor.Cpu10MinAverage
                Dim inst = SystemMonitor.CpuPercent
                Dim idle = SystemMonitor.IdleSeconds
                ' Counts as free when the user has been idle for the configured minutes or when
                ' instant CPU is below 12%.
                Dim pcLibre = idle >= s.IdleMinutesForFullSpeed * 60 OrElse inst < 12

                ' The 10-minute average is checked first and backs off longest, 30 s. Instant CPU
                ' waits only 8 s.
                If avg > s.CpuAverageThreshold Then
                    SetState($"Pausado: CPU 10 min {avg:0}% > {s.CpuAverageThreshold}%")
                    SleepMs(30000)
                    Continue While
                End If

                If inst > s.CpuInstantThreshold Then
                    SetState($"Esperando: CPU {inst:0}%")
                    SleepMs(8000)
                    Continue While
                End If

                Dim gentleProfile = Not String.Equals(s.ScanProfile, "intenso", StringComparison.OrdinalIgnoreCase)

                Dim batchSize As Integer
                Dim pauseBetween As Integer
                Dim idlePause As Integer
                If gentleProfile Then
                    batchSize = If(pcLibre, 15, 4)
                    pauseBetween = If(pcLibre, 1200, 6000)
                    idlePause = If(pcLibre, 40, 250)
                Else
                    batchSize = If(pcLibre, 60, 12)
                    pauseBetween = If(pcLibre, 400, 3000)
                    idlePause = If(pcLibre, 10, 120)
                End If

                Dim batch = NextBatch(batchSize)
                If batch.Count = 0 Then
                    SetState(If(pcLibre, "Al día (PC libre)", "Al día"))
                    SleepMs(If(pcLibre, 5000, 15000))
                    Continue While
                End If

                SetState($"Escaneando en segundo plano ({(If(pcLibre, "PC libre", "ritmo mínimo"))})")
                Dim scanned = 0
                For Each f In batch
                    ' CPU is checked again before each file, so a batch stops as soon as load
                    ' rises above the threshold.
                    If Stopping OrElse SystemMonitor.CpuPercent > s.CpuInstantThreshold Then Exit For
                    ScanOne(f)
                    scanned += 1
                    SleepMs(idlePause)
                Next
                ' The folders of the files that a stopped batch left are queued again, so those
                ' files come back in a later batch.
                For Each f In batch.Skip(scanned)
                    MarkHot(f)
                Next
                SleepMs(pauseBetween)
            Catch ex As Exception
                Logger.Write("Escáner de fondo: " & ex.Message)
                SleepMs(10000)
            End Try
        End While
        ' A loop replaced by a later Start leaves the state to the new one.
        If _thread Is Nothing Then SetState("Detenido")
    End Sub

    Private Shared Sub ScanOne(f As String)
        Try
            Dim fi As New FileInfo(f)
            If Not fi.Exists Then Return
            ' A path is scanned again only when its last-write time differs from the one recorded.
            Dim lastWrite = fi.LastWriteTimeUtc
            Dim prev As Date
            If _seen.TryGetValue(f, prev) AndAlso prev = lastWrite Then Return
            _seen(f) = lastWrite
            ' Past 50,000 entries the whole map is dropped. After that, files are scanned again
            ' instead of the map growing further.
            If _seen.Count > 50000 Then _seen.Clear()

            Dim result = _scanner.ScanFile(f)
            FilesScannedTotal += 1
            LastScannedFile = f
            If result IsNot Nothing Then
                ThreatHandler.Handle(result, ThreatSource.Background, Nothing)
            End If
        Catch
        End Try
    End Sub

    Private Shared Function NextBatch(count As Integer) As List(Of String)
        ' Fills up to count paths. Hot folders come first, and the periodic crawl tops up the
        ' rest.
        Dim result As New List(Of String)()

        ' 1) Carpetas "calientes" recién modificadas: va primero el usuario.
        While result.Count < count
            Dim folder = NextHotFolder()
            If folder Is Nothing Then Exit While
            Try
                If IO.Directory.Exists(folder) Then
                    ' Only top-level files are taken, and those already scanned as they are now are
                    ' passed over. Subfolders of a hot folder are not entered here. When the batch
                    ' fills, the folder is queued again for the files that did not fit.
                    For Each fp In IO.Directory.EnumerateFiles(folder)
                        If result.Count >= count Then MarkHot(fp) : Exit For
                        Dim prev As Date
                        If _seen.TryGetValue(fp, prev) AndAlso prev = IO.File.GetLastWriteTimeUtc(fp) Then Continue For
                        result.Add(fp)
                    Next
                End If
            Catch
            End Try
        End While

        If result.Count >= count Then Return result

        ' 2) Recorrido completo periódico del sistema (lento, en segundo plano).
        Dim st = Settings.Current
        If Not _crawlActive Then
            ' A new crawl starts only when none is active and the interval since the last finished
            ' crawl has passed. Progress lives only in memory, so after a restart the crawl begins
            ' again from the drive roots.
            If (Date.Now - st.LastFullDiskScan).TotalDays >= st.FullDiskScanIntervalDays Then
                SeedCrawl()
            End If
        End If

        If _crawlActive Then
            While result.Count < count AndAlso _crawl.Count > 0
                Dim dir = _crawl.Pop()
                Try
                    ' A file that a full batch left on the stack is taken as it is.
                    If IO.File.Exists(dir) Then result.Add(dir) : Continue While
                    ' Subfolders are pushed before files are read, so the walk is depth-first and
                    ' the folder's children stay on the stack even if the batch fills.
                    For Each subDir In IO.Directory.EnumerateDirectories(dir)
                        Try
                            ' Reparse points such as junctions and symbolic links are not
                            ' followed, which avoids loops and double visits.
                            If (IO.File.GetAttributes(subDir) And IO.FileAttributes.ReparsePoint) = 0 Then
                                _crawl.Push(subDir)
                            End If
                        Catch
                        End Try
                    Next
                    ' Files past a full batch are pushed too, above the subfolders, so they come
                    ' first in the next batches.
                    For Each fp In IO.Directory.EnumerateFiles(dir)
                        If result.Count < count Then result.Add(fp) Else _crawl.Push(fp)
                    Next
                Catch
                End Try
            End While

            ' The finish date is saved only when the stack is fully empty. That date starts the
            ' next interval.
            If _crawl.Count = 0 Then
                _crawlActive = False
                st.LastFullDiskScan = Date.Now
                st.Save()
                Logger.Write("Recorrido completo del disco finalizado.")
            End If
        End If

        Return result
    End Function

    Private Shared Sub SeedCrawl()
        _crawl.Clear()
        For Each d In IO.DriveInfo.GetDrives()
            Try
                ' Only fixed, ready drives are seeded. With none, no crawl is active, and the
                ' interval check repeats on the next batch.
                If d.DriveType = IO.DriveType.Fixed AndAlso d.IsReady Then
                    _crawl.Push(d.RootDirectory.FullName)
                End If
            Catch
            End Try
        Next
        _crawlActive = _crawl.Count > 0
        If _crawlActive Then Logger.Write("Iniciando recorrido completo del disco (lento, en segundo plano).")
    End Sub

    Private Shared Sub SleepMs(ms As Integer)
        Dim waited = 0
        While waited < ms AndAlso Not Stopping
            ' Sleeps in slices of at most 500 ms, so Stop takes effect within about half a second.
            ' For example, 1200 ms runs as 500 + 500 + 200.
            Thread.Sleep(Math.Min(500, ms - waited))
            waited += 500
        End While
    End Sub
End Class
