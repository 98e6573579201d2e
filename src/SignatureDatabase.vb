Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Text
Imports System.Threading

''' <summary>
''' Mantiene las firmas de hash malicioso —MD5 y SHA256— en tablas binarias
''' ordenadas, consultables directamente desde el disco. Las fuentes son:
'''   · VirusShare: listas de hashes MD5 (millones), una firma por línea.
'''   · ClamAV: firmas de hash leídas de las bases main y daily.
'''   · Fuentes extra configuradas y la lista de firmas propias del usuario.
'''
''' Todo se reconstruye en segundo plano y se aplica al final con un intercambio
''' bajo un cerrojo, de modo que el escaneo no espera ni se interrumpe.
''' </summary>
Public NotInheritable Class SignatureDatabase
    Private Shared _md5 As HashTableFile
    Private Shared _sha As HashTableFile
    Private Shared _names As NameTable
    ''' <summary>
    ''' Guards the three tables: Lookup and Count read under it, and loading or swapping tables
    ''' writes under it. Recursion is allowed, so Rebuild can reopen the tables through
    ''' LoadFromDisk before it releases the lock.
    ''' </summary>
    Private Shared ReadOnly _rw As New ReaderWriterLockSlim(LockRecursionPolicy.SupportsRecursion)

    ' Identificadores fijos de nombre en la tabla de nombres.
    Private Const ID_VIRUSSHARE As Integer = 0
    Private Const ID_CUSTOM As Integer = 1
    Private Const ID_EXTRA As Integer = 2

    Private Sub New()
    End Sub

    Private Shared Function SignaturePath(name As String) As String
        Return Path.Combine(AppPaths.SignaturesDir, name)
    End Function

    ''' <summary>
    ''' This is the user's own list, read by every rebuild. Editing it triggers a rebuild on the
    ''' next update, because its write time is compared with that of md5.db.
    ''' </summary>
    Public Shared ReadOnly Property CustomFile As String
        Get
            Return SignaturePath("custom.txt")
        End Get
    End Property

    ''' <summary>
    ''' The cache getters create their folder on every access, so callers can write into it
    ''' directly.
    ''' </summary>
    Private Shared ReadOnly Property CacheDir As String
        Get
            Dim d = SignaturePath("cache")
            Directory.CreateDirectory(d)
            Return d
        End Get
    End Property

    Private Shared ReadOnly Property VirusShareDir As String
        Get
            Dim d = Path.Combine(CacheDir, "virusshare")
            Directory.CreateDirectory(d)
            Return d
        End Get
    End Property

    Private Shared ReadOnly Property ClamDir As String
        Get
            Dim d = Path.Combine(CacheDir, "clamav")
            Directory.CreateDirectory(d)
            Return d
        End Get
    End Property

    Public Shared ReadOnly Property Count As Long
        Get
            _rw.EnterReadLock()
            Try
                ' An absent table counts as zero, so this is 0 before any database exists.
                Return (If(_md5 Is Nothing, 0L, _md5.Count)) + (If(_sha Is Nothing, 0L, _sha.Count))
            Finally
                _rw.ExitReadLock()
            End Try
        End Get
    End Property

    ''' <summary>Abre las tablas vigentes (si existen) y crea el archivo de firmas propias si no existe.</summary>
    Public Shared Sub LoadFromDisk()
        _rw.EnterWriteLock()
        Try
            ' The previous tables are closed first so reopening does not leave them open. If
            ' any Open fails, the error is only logged, and tables opened before it stay in
            ' use.
            CloseTables()
            _md5 = HashTableFile.Open(SignaturePath("md5.db"))
            _sha = HashTableFile.Open(SignaturePath("sha256.db"))
            _names = NameTable.Open(SignaturePath("names.dat"), SignaturePath("names.idx"))
        Catch ex As Exception
            Logger.Write("Error abriendo la base de firmas: " & ex.Message)
        Finally
            _rw.ExitWriteLock()
        End Try

        If Not File.Exists(CustomFile) Then
            File.WriteAllText(CustomFile,
                "# Firmas propias: un hash SHA256 o MD5 por línea, opcionalmente seguido de un nombre" & Environment.NewLine &
                "# ejemplo: 44d88612fea8a8f36de82e1278abb02f EICAR-Test" & Environment.NewLine)
        End If
        ' Count takes the read lock, so it is read after the write lock above is released
        ' (Rebuild still holds its own write lock here, which the recursion policy allows).
        Logger.Write("Firmas cargadas: " & Count.ToString("N0"))
    End Sub

    Private Shared Sub CloseTables()
        _md5?.Dispose() : _md5 = Nothing
        _sha?.Dispose() : _sha = Nothing
        _names?.Dispose() : _names = Nothing
    End Sub

    ''' <summary>Devuelve el nombre de amenaza si el hash está en la base, o Nothing si no.</summary>
    Public Shared Function Lookup(md5 As Byte(), sha256 As Byte()) As String
        _rw.EnterReadLock()
        Try
            Dim id = -1
            ' SHA256 is tried first, and MD5 only when that finds nothing. The id found
            ' indexes the name table, and -1 means absent.
            If _sha IsNot Nothing Then id = _sha.Find(sha256)
            If id < 0 AndAlso _md5 IsNot Nothing Then id = _md5.Find(md5)
            If id < 0 Then Return Nothing
            ' Without a name table, a match is still reported, under a generic name.
            Return If(_names Is Nothing, "Malware", _names.GetName(id))
        Finally
            _rw.ExitReadLock()
        End Try
    End Function

    ''' <summary>
    ''' Descarga las fuentes habilitadas y reconstruye la base de firmas. Corre en
    ''' segundo plano. Devuelve True si hubo datos disponibles o se reconstruyó la base.
    ''' </summary>
    Public Shared Function UpdateFromInternet(progress As Action(Of String), Optional forceRebuild As Boolean = False) As Boolean
        Dim s = Settings.Current
        ' A missing table file forces a rebuild even when no source reports anything new.
        Dim rebuild = forceRebuild OrElse Not File.Exists(SignaturePath("md5.db")) OrElse Not File.Exists(SignaturePath("sha256.db"))
        Dim anyData = False

        ' Each source returns Nothing when it is unavailable, True when it brought new data
        ' and False when it is up to date. Any non-Nothing result counts as available data.
        If s.VirusShareEnabled Then
            Dim vs = UpdateVirusShare(progress)
            If vs.HasValue Then anyData = True : rebuild = rebuild Or vs.Value
        End If
        If s.ClamAvEnabled Then
            Dim cl = UpdateClamAv(progress)
            If cl.HasValue Then anyData = True : rebuild = rebuild Or cl.Value
        End If
        Dim extra = UpdateExtraSources(progress)
        If extra.HasValue Then anyData = True : rebuild = rebuild Or extra.Value

        ' La lista personal (custom.txt) cambia sin que descarguemos nada.
        If File.GetLastWriteTimeUtc(CustomFile) > File.GetLastWriteTimeUtc(SignaturePath("md5.db")) Then rebuild = True

        If rebuild Then
            SignatureDatabase.Rebuild(progress)
        ElseIf progress IsNot Nothing Then
            progress.Invoke("No hay firmas nuevas. Base actual: " & Count.ToString("N0"))
        End If

        If anyData OrElse rebuild Then
            s.LastSignatureUpdate = Date.Now
            s.Save()
        End If

        Return rebuild OrElse anyData
    End Function

    ' --- VirusShare -------------------------------------------------------

    ''' <summary>Baja los bloques md5 nuevos. Nothing = no hay ningún bloque disponible.</summary>
    Private Shared Function UpdateVirusShare(progress As Action(Of String)) As Boolean?
        Dim s = Settings.Current
        Dim newData = False
        Dim hasAnyFile = False
        ' Blocks are numbered from VirusShareFromIndex, and a block already cached with a
        ' nonzero size is never fetched again. The loop stops at the first 404, at a block
        ' that is not an MD5 list, or after three failures in a row. For example, with blocks
        ' 0 to 9 cached and block 10 not published, the loop makes a single request.
        Dim i As Integer = Math.Max(0, s.VirusShareFromIndex)
        Dim failures As Integer = 0

        While i < 5000
            ' Index 42 gives VirusShare_00042.md5.
            Dim fileName As String = String.Format("VirusShare_{0:00000}.md5", i)
            Dim dest As String = Path.Combine(VirusShareDir, fileName)

            If File.Exists(dest) AndAlso New FileInfo(dest).Length > 0 Then
                hasAnyFile = True
                i += 1
                Continue While
            End If

            If progress IsNot Nothing Then progress.Invoke("VirusShare: descargando " & fileName)

            Dim r As DlResult = Download(s.VirusShareBaseUrl.TrimEnd("/"c) & "/" & fileName, dest, Nothing, False)
            Select Case r
                Case DlResult.NotFound : Exit While ' llegamos al último bloque publicado
                Case DlResult.Downloaded
                    ' Si el servidor devolvió una página (por ejemplo, pide login) en vez del
                    ' archivo, no lo guardamos.
                    Dim firstEntry As String = File.ReadLines(dest).
                        Select(Function(l As String) l.Trim()).
                        FirstOrDefault(Function(l As String) l.Length > 0 AndAlso Not l.StartsWith("#"))
                    ' The file is accepted only if its first line that is neither blank nor a
                    ' comment has 32 hex characters, the length of an MD5 in hex.
                    If firstEntry Is Nothing OrElse firstEntry.Length <> 32 OrElse Not HashUtil.IsHex(firstEntry) Then
                        File.Delete(dest)
                        Logger.Write("VirusShare: respuesta inesperada para " & fileName & " (¿requiere iniciar sesión?). Se detiene la descarga.")
                        Exit While
                    End If
                    newData = True : hasAnyFile = True
                    failures = 0
                    Thread.Sleep(400) ' cortesía con el servidor
                Case Else
                    ' A failed block is retried without advancing i, waiting 3 seconds between
                    ' tries, so the same block gets three attempts in total. A success resets
                    ' the counter.
                    failures += 1
                    If failures >= 3 Then Exit While
                    Thread.Sleep(3000)
                    Continue While
            End Select
            i += 1
        End While

        ' Nothing tells the caller that no block exists at all, so it does not count as
        ' available data. False means blocks exist but none was new.
        If Not hasAnyFile Then Return Nothing
        Return newData
    End Function

    ' --- ClamAV -----------------------------------------------------------

    ''' <summary>Archivos de la base ClamAV disponibles: carpeta local si fue indicada, o descarga propia.</summary>
    Private Shared Function ClamAvFiles() As List(Of String)
        Dim s = Settings.Current
        Dim folder As String =
            If(Not String.IsNullOrWhiteSpace(s.ClamAvLocalFolder) AndAlso Directory.Exists(s.ClamAvLocalFolder),
               s.ClamAvLocalFolder, ClamDir)
        Dim files As New List(Of String)
        ' For each of main and daily, a .cld file is preferred over a .cvd, and a base with
        ' neither is left out. The list therefore holds zero to two paths. The local folder
        ' replaces the own cache only when it is set and exists.
        For Each baseName As String In {"main", "daily"}
            Dim cld As String = Path.Combine(folder, baseName & ".cld")
            Dim cvd As String = Path.Combine(folder, baseName & ".cvd")
            If File.Exists(cld) Then
                files.Add(cld)
            ElseIf File.Exists(cvd) Then
                files.Add(cvd)
            End If
        Next
        Return files
    End Function

    ''' <summary>
    ''' Actualiza la base ClamAV: desde una carpeta local indicada por el usuario o,
    ''' si no hay carpeta y la descarga directa está activada, descargando main y daily
    ''' desde el mirror configurado, como mucho una vez cada 20 horas.
    ''' </summary>
    ''' <returns>
    ''' Nothing = no disponible (sin carpeta configurada ni descarga directa activada,
    ''' o sin ningún archivo de la base); True = hay datos nuevos; False = al día.
    ''' </returns>
    Private Shared Function UpdateClamAv(progress As Action(Of String)) As Boolean?
        Dim s = Settings.Current
        Dim anyNew = False

        ' Carpeta local provista por el usuario: se usa lo que haya.
        If Not String.IsNullOrWhiteSpace(s.ClamAvLocalFolder) AndAlso Directory.Exists(s.ClamAvLocalFolder) Then
            Dim files As List(Of String) = ClamAvFiles()
            If files.Count = 0 Then Return Nothing
            ' Hay datos nuevos si algún archivo es más reciente que la base actual.
            Dim dbLastWrite As Date = If(File.Exists(SignaturePath("md5.db")), File.GetLastWriteTimeUtc(SignaturePath("md5.db")), Date.MinValue)
            ' Both sides are UTC write times. Without a built md5.db, every file counts as
            ' new.
            Return files.Any(Function(f) File.GetLastWriteTimeUtc(f) > dbLastWrite)
        End If

        If Not s.ClamAvDirectDownload Then Return Nothing

        ' No se vuelve a consultar el mirror antes de 20 horas desde la última descarga.
        If (Date.Now - s.LastClamAvDownload).TotalHours < 20 Then
            ' Inside the 20-hour window the mirror is not contacted. Cached files still count
            ' as available but unchanged.
            If ClamAvFiles().Count > 0 Then Return False
            Return Nothing
        End If

        Dim anyChecked = False
        For Each db As String In {"main.cvd", "daily.cvd"}
            If progress IsNot Nothing Then progress.Invoke("ClamAV: comprobando " & db)
            Dim dest As String = Path.Combine(ClamDir, db)
            ' An invalid body (a block page, say) is refused before it replaces the cached copy.
            Dim r As DlResult = Download(s.ClamAvMirror.TrimEnd("/"c) & "/" & db, dest, Nothing, True, ClamUserAgent, AddressOf ClamAvReader.IsValidDatabase)
            Select Case r
                Case DlResult.Downloaded
                    anyNew = True
                    anyChecked = True
                Case DlResult.Invalid
                    Logger.Write("ClamAV: el archivo descargado no es válido (posible bloqueo del servidor): " & db)
                Case DlResult.NotModified : anyChecked = True
            End Select
        Next

        ' The timestamp moves only when the mirror answered with a file or a 304. A failed
        ' attempt is therefore retried on the next run instead of waiting 20 hours.
        If anyChecked Then
            s.LastClamAvDownload = Date.Now
            s.Save()
        Else
            Logger.Write("ClamAV: no se pudo descargar. Alternativa: instalá ClamAV para Windows, ejecutá freshclam y configurá la carpeta de la base en Ixdario.")
        End If

        If Not anyChecked AndAlso ClamAvFiles().Count = 0 Then Return Nothing
        Return anyNew
    End Function

    ' --- Fuentes extra ------------------------------------------------------

    Private Shared Function UpdateExtraSources(progress As Action(Of String)) As Boolean?
        ' This follows the same Nothing/True/False contract. An empty list, or one where no
        ' source could be checked, yields Nothing.
        Dim s = Settings.Current
        If s.SignatureSources.Count = 0 Then Return Nothing
        Dim anyNew = False, anyChecked = False
        For idx As Integer = 0 To s.SignatureSources.Count - 1
            Dim url As String = s.SignatureSources(idx).Trim()
            If url.Length = 0 Then Continue For
            If progress IsNot Nothing Then progress.Invoke("Descargando " & url)
            ' The cache file is named after the source's address, so it never passes to another
            ' source. If-Modified-Since lets an unchanged list answer with a 304.
            Dim r As DlResult = Download(url, ExtraCacheFile(url), Nothing, True)
            If r = DlResult.Downloaded Then anyNew = True : anyChecked = True
            If r = DlResult.NotModified Then anyChecked = True
        Next
        If Not anyChecked Then Return Nothing
        Return anyNew
    End Function

    ''' <summary>Cache file of an extra source, named after the MD5 of its address.</summary>
    Private Shared Function ExtraCacheFile(url As String) As String
        Using md5 = System.Security.Cryptography.MD5.Create()
            Return Path.Combine(CacheDir, "extra_" & HashUtil.ToHex(md5.ComputeHash(Encoding.UTF8.GetBytes(url))) & ".dat")
        End Using
    End Function

    ''' <summary>
    ''' User-Agent con el formato del cliente de ClamAV
    ''' (<c>ClamAV/&lt;ver&gt; (OS: ...; ARCH: ...; UUID: ...)</c>). El UUID se reutiliza
    ''' de <see cref="Settings.ClientId"/>, igual que el agente de Ixdario.
    ''' </summary>
    Private Shared ReadOnly Property ClamUserAgent As String
        Get
            Return "ClamAV/1.4.3 (OS: win32; ARCH: x86_64; CPU: x86_64; UUID: " & Settings.Current.ClientId & ")"
        End Get
    End Property

    ' --- Red: descarga ---------------------------------------------------------

    Private Enum DlResult
        Downloaded
        NotModified
        NotFound
        Failed
        Invalid
    End Enum

    ''' <param name="userAgent">Si se indica, reemplaza al user-agent por defecto de Ixdario (usado ante el mirror de ClamAV).</param>
    ''' <param name="isValid">Si se indica, el archivo descargado solo reemplaza al anterior cuando la función lo acepta.</param>
    Private Shared Function Download(url As String, dest As String, headers As Dictionary(Of String, String), useIfModified As Boolean, Optional userAgent As String = Nothing, Optional isValid As Func(Of String, Boolean) = Nothing) As DlResult
        ' Downloaded means dest was replaced, NotModified and NotFound come from a 304 or 404,
        ' Invalid means isValid refused the body and dest was kept, and Failed covers every other
        ' error. The body goes to dest plus ".part" first, so an interrupted download never
        ' overwrites the previous copy, and the partial file is deleted below.
        Dim tmp As String = dest & ".part"
        Try
            Dim req As HttpWebRequest = DirectCast(WebRequest.Create(url), HttpWebRequest)
            req.UserAgent = If(userAgent, "LannoRen/" & SelfUpdater.CurrentVersion.ToString() & " (" & Settings.Current.ClientId & ")")
            ' When the server sends the body gzip or deflate encoded, the saved file is
            ' already decompressed.
            req.AutomaticDecompression = DecompressionMethods.GZip Or DecompressionMethods.Deflate
            req.Timeout = 60000
            ' Timeout bounds the wait for the response, and ReadWriteTimeout bounds each read
            ' of the body.
            req.ReadWriteTimeout = 120000
            If headers IsNot Nothing Then
                For Each kv As KeyValuePair(Of String, String) In headers
                    req.Headers.Add(kv.Key, kv.Value)
                Next
            End If
            If useIfModified AndAlso File.Exists(dest) Then
                ' The date sent is the file's write time, which a successful download sets to
                ' the server's Last-Modified. The server therefore compares against its own
                ' date, not the local download time.
                req.IfModifiedSince = File.GetLastWriteTime(dest)
            End If

            Using resp As HttpWebResponse = CType(req.GetResponse(), HttpWebResponse)
                Using s = resp.GetResponseStream()
                    Using fs = File.Create(tmp)
                        s.CopyTo(fs, 65536)
                    End Using
                End Using
                If isValid IsNot Nothing AndAlso Not isValid(tmp) Then
                    File.Delete(tmp)
                    Return DlResult.Invalid
                End If
                ' This is reached only after the whole body is copied. The old file is removed
                ' first because File.Move does not overwrite an existing target.
                If File.Exists(dest) Then File.Delete(dest)
                File.Move(tmp, dest)
                ' Conservar la fecha de última modificación del servidor para los If-Modified-Since futuros.
                Try
                    If resp.LastModified > Date.MinValue Then File.SetLastWriteTime(dest, resp.LastModified)
                Catch
                End Try
            End Using
            Return DlResult.Downloaded
        Catch ex As WebException
            ' HttpWebRequest raises a 304 or 404 as a WebException, so those outcomes are read
            ' from the attached response here.
            Using http = TryCast(ex.Response, HttpWebResponse)
                If http IsNot Nothing Then
                    If http.StatusCode = HttpStatusCode.NotModified Then Return DlResult.NotModified
                    If http.StatusCode = HttpStatusCode.NotFound Then Return DlResult.NotFound
                    Logger.Write(String.Format("Descarga fallida ({0} {1}): {2}", CInt(http.StatusCode), http.StatusDescription, MaskKey(url)))
                Else
                    Logger.Write("Descarga fallida: " & MaskKey(url) & " - " & ex.Message)
                End If
            End Using
        Catch ex As Exception
            Logger.Write("Descarga fallida: " & MaskKey(url) & " - " & ex.Message)
        End Try
        Try
            If File.Exists(tmp) Then File.Delete(tmp)
        Catch
        End Try
        Return DlResult.Failed
    End Function

    Private Shared Function MaskKey(url As String) As String
        Return url
    End Function

    ' --- Reconstrucción ----------------------------------------------------

    ''' <summary>Reconstruye la base ordenada a partir de los archivos descargados y la publica.</summary>
    Private Shared Sub Rebuild(progress As Action(Of String))
        ' A build folder left by an interrupted run is removed so its files never mix into the
        ' new tables.
        Dim buildDir As String = SignaturePath("build")
        If Directory.Exists(buildDir) Then Directory.Delete(buildDir, True)
        Directory.CreateDirectory(buildDir)

        Thread.CurrentThread.Priority = ThreadPriority.BelowNormal

        Dim b16 As New HashDbBuilder(16, buildDir)
        Dim b32 As New HashDbBuilder(32, buildDir)
        Dim rec As HashRec
        ' Each hash is routed by length: 32 characters is an MD5 of 16 bytes, and anything
        ' else that parses goes to the 32-byte SHA256 builder. Text that does not parse as hex
        ' is dropped, which also covers a bad first field in custom.txt.
        Dim Add = Sub(hex As String, nameId As Integer)
                      If HashUtil.TryParseHex(hex, rec) Then
                          rec.N = nameId
                          If hex.Length = 32 Then b16.Add(rec) Else b32.Add(rec)
                      End If
                  End Sub

        Dim md5Count As Long, sha256Count As Long
        Using names As New NameWriter(Path.Combine(buildDir, "names.dat"), Path.Combine(buildDir, "names.idx"))
            ' These three must be the first names added, in this order, because ID_VIRUSSHARE,
            ' ID_CUSTOM and ID_EXTRA are fixed to positions 0, 1 and 2.
            names.Add("VirusShare")        ' 0
            names.Add("Firma propia")      ' 1
            names.Add("Lista pública")     ' 2

            ' 1 · VirusShare — solo si está activada, como ClamAV.
            Dim vsFiles As String() = If(Settings.Current.VirusShareEnabled, Directory.GetFiles(VirusShareDir, "VirusShare_*.md5").OrderBy(Function(x) x).ToArray(), New String() {})
            ' Progress is reported on every tenth file, counting from 1.
            For i As Integer = 0 To vsFiles.Length - 1
                If i Mod 10 = 0 AndAlso progress IsNot Nothing Then progress.Invoke(String.Format("Procesando VirusShare ({0}/{1})...", i + 1, vsFiles.Length))
                Try
                    For Each line In File.ReadLines(vsFiles(i))
                        Dim l = line.Trim()
                        ' Only lines of exactly 32 characters after trimming are used;
                        ' anything else is skipped.
                        If l.Length = 32 Then Add(l, ID_VIRUSSHARE)
                    Next
                Catch ex As Exception
                    Logger.Write("Error procesando " & vsFiles(i) & ": " & ex.Message)
                End Try
            Next

            ' 2 · ClamAV (main + daily) — solo si está activada.
            If Settings.Current.ClamAvEnabled Then
                ' ClamAvFiles is consulted again here, so a configured local folder supplies
                ' the files even though UpdateClamAv downloaded nothing.
                For Each clamFile In ClamAvFiles()
                    If progress IsNot Nothing Then progress.Invoke("Procesando ClamAV (" & Path.GetFileName(clamFile) & ")...")
                    Try
                        Dim n = ClamAvReader.ReadHashSignatures(clamFile,
                            Sub(h, sigName) Add(h, names.Add("ClamAV: " & sigName)))
                        Logger.Write(String.Format("ClamAV {0}: {1:N0} firmas de hash", Path.GetFileName(clamFile), n))
                    Catch ex As Exception
                        Logger.Write("Error leyendo " & clamFile & ": " & ex.Message)
                    End Try
                Next
            End If

            ' 3 · Fuentes extra descargadas, solo las que siguen en la lista
            For Each extra In Settings.Current.SignatureSources.Select(Function(u) ExtraCacheFile(u.Trim())).Where(AddressOf File.Exists)
                Try
                    For Each line In OpenLines(extra)
                        If line.Length = 0 OrElse line(0) = "#"c Then Continue For
                        ' Only the first piece on a line that is 32 or 64 hex characters is
                        ' taken, so a line holding a SHA256 followed by an MD5 adds just the
                        ' SHA256. Lines are not trimmed, so only a '#' in the very first
                        ' position marks a comment.
                        For Each piece In line.Split(New Char() {","c, " "c, ControlChars.Tab, ";"c, ":"c, """"c}, StringSplitOptions.RemoveEmptyEntries)
                            If (piece.Length = 32 OrElse piece.Length = 64) AndAlso HashUtil.IsHex(piece) Then
                                Add(piece, ID_EXTRA) : Exit For
                            End If
                        Next
                    Next
                Catch ex As Exception
                    Logger.Write("Error procesando " & extra & ": " & ex.Message)
                End Try
            Next

            ' 4 · Firmas propias del usuario
            If File.Exists(CustomFile) Then
                For Each line In File.ReadLines(CustomFile)
                    Dim l = line.Trim()
                    If l.Length = 0 OrElse l(0) = "#"c Then Continue For
                    ' Splitting into at most two parts keeps the rest of the line, spaces
                    ' included, as the name. For "44d88612fea8a8f36de82e1278abb02f EICAR-Test"
                    ' the name becomes "Propia: EICAR-Test". A hash without a name gets the
                    ' shared ID_CUSTOM entry.
                    Dim parts = l.Split({" "c, ControlChars.Tab, ","c, ";"c}, 2, StringSplitOptions.RemoveEmptyEntries)
                    Dim nameId As Integer = ID_CUSTOM
                    If parts.Length > 1 Then nameId = names.Add("Propia: " & parts(1).Trim())
                    Add(parts(0), nameId)
                Next
            End If
        End Using

        If progress IsNot Nothing Then progress.Invoke("Ordenando y guardando la base (puede tardar varios minutos)...")
        ' The values returned here are reported below as the MD5 and SHA256 counts.
        md5Count = b16.Finish(Path.Combine(buildDir, "md5.db"))
        sha256Count = b32.Finish(Path.Combine(buildDir, "sha256.db"))

        ' The four files are swapped while the write lock is held, so no Lookup or Count runs
        ' during the swap. The tables are closed first because their files are deleted and
        ' replaced.
        _rw.EnterWriteLock()
        Try
            CloseTables()
            ' names.dat and names.idx move together with the tables, since the ids stored in
            ' the tables point into this name table.
            For Each f In {"md5.db", "sha256.db", "names.dat", "names.idx"}
                Dim target As String = SignaturePath(f)
                If File.Exists(target) Then File.Delete(target)
                File.Move(Path.Combine(buildDir, f), target)
            Next
            ' The new tables are opened before the lock is released, so no Lookup finds them
            ' closed. LoadFromDisk takes the write lock again, which the recursion policy allows.
            LoadFromDisk()
        Finally
            _rw.ExitWriteLock()
        End Try

        ' A failure to delete the emptied build folder is ignored, since the next rebuild
        ' removes it anyway.
        Try : Directory.Delete(buildDir, True) : Catch : End Try
        Logger.Write(String.Format("Base reconstruida: {0:N0} MD5 + {1:N0} SHA256", md5Count, sha256Count))
        If progress IsNot Nothing Then progress.Invoke(String.Format("Base actualizada: {0:N0} firmas", md5Count + sha256Count))
    End Sub

    ' --- Utilidades -------------------------------------------------------------

    ''' <summary>Abre un archivo para leer líneas de texto, descomprimiéndolo si es ZIP.</summary>
    Private Shared Iterator Function OpenLines(filePath As String) As IEnumerable(Of String)
        ' As an iterator, this opens the file only when enumeration starts, so its errors
        ' surface inside the caller's Try.
        Dim isZip As Boolean
        Using fs = File.OpenRead(filePath)
            ' A file over 4 bytes that starts with "PK" (0x50 0x4B) is read as ZIP; everything
            ' else is read as plain text lines.
            isZip = fs.Length > 4 AndAlso fs.ReadByte() = &H50 AndAlso fs.ReadByte() = &H4B
        End Using
        If isZip Then
            Using za As ZipArchive = ZipFile.OpenRead(filePath)
                For Each entry As ZipArchiveEntry In za.Entries
                    ' Every non-empty entry of the archive is read as UTF-8, one after
                    ' another, as a single stream of lines.
                    If entry.Length = 0 Then Continue For
                    Using sr As New StreamReader(entry.Open(), Encoding.UTF8)
                        Dim line = sr.ReadLine()
                        While line IsNot Nothing
                            Yield line
                            line = sr.ReadLine()
                        End While
                    End Using
                Next
            End Using
        Else
            For Each l In File.ReadLines(filePath)
                Yield l
            Next
        End If
    End Function

    ''' <summary>Parte una línea CSV respetando comillas.</summary>
    Private Shared Function SplitCsv(line As String) As List(Of String)
        Dim res As New List(Of String)
        Dim cur As New StringBuilder()
        Dim quoted As Boolean = False
        For i As Integer = 0 To line.Length - 1
            Dim c As Char = line(i)
            If c = """"c Then
                If quoted AndAlso i + 1 < line.Length AndAlso line(i + 1) = """"c Then
                    cur.Append(""""c) : i += 1
                Else
                    quoted = Not quoted
                End If
            ElseIf c = ","c AndAlso Not quoted Then
                res.Add(cur.ToString().Trim()) : cur.Clear()
            Else
                cur.Append(c)
            End If
        Next
        res.Add(cur.ToString().Trim())
        Return res
    End Function

End Class
