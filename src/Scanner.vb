' Decides whether single files are threats, and walks folder trees on a background thread to
' report them. ScanFoldersAsync feeds every file from SafeEnumerateFiles to ScanFile. It raises
' FileScanning for progress, ThreatFound for each hit and Finished at the end; Cancel stops it
' through the shared token source. ScanFile first applies exclusions, then an autorun.inf check at
' drive roots, then an extension and size filter, a signature lookup on MD5 and SHA-256, and
' finally Heuristics. It returns Nothing for clean, skipped or unreadable files and a ScanResult
' for a detection.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Threading

Public Class Scanner

    ''' <summary>
    ''' Only these extensions pass the filter while ScanAllFiles is False; the autorun check runs
    ''' before this filter.
    ''' </summary>
    Private Shared ReadOnly RiskyExtensions() As String = {
        ".exe", ".dll", ".scr", ".com", ".pif", ".bat", ".cmd", ".vbs", ".vbe",
        ".js", ".jse", ".wsf", ".wsh", ".ps1", ".hta", ".lnk", ".jar", ".msi",
        ".cpl", ".sys", ".inf", ".zip", ".rar", ".7z", ".doc", ".docm", ".xls",
        ".xlsm", ".pdf"}

    Private Shared ReadOnly ScriptExtensions() As String = {
        ".vbs", ".vbe", ".js", ".jse", ".wsf", ".wsh", ".hta", ".bat", ".cmd", ".ps1"}

    ''' <summary>
    ''' Heuristics uses these as the inner extension; a name ending in an ExecExtensions entry after
    ''' one of them counts as disguised.
    ''' </summary>
    Private Shared ReadOnly DocLikeExtensions() As String = {
        ".jpg", ".jpeg", ".png", ".gif", ".pdf", ".doc", ".docx", ".xls", ".xlsx",
        ".txt", ".mp3", ".mp4", ".avi"}

    Private Shared ReadOnly ExecExtensions() As String = {
        ".exe", ".scr", ".com", ".pif", ".bat", ".cmd", ".vbs", ".js"}

    ''' <summary>
    ''' When True the extension filter is bypassed, but exclusions and the size limit still apply.
    ''' </summary>
    Public Property ScanAllFiles As Boolean = False

    Public Event FileScanning(path As String)
    Public Event ThreatFound(result As ScanResult)
    Public Event Finished(scanned As Integer, threats As Integer, cancelled As Boolean)

    ''' <summary>
    ''' Replaced on each ScanFoldersAsync call, so Cancel reaches only the most recently started
    ''' scan.
    ''' </summary>
    Private _cts As CancellationTokenSource

    Public Sub Cancel()
        If _cts IsNot Nothing Then _cts.Cancel()
    End Sub

    Public Sub ScanFoldersAsync(folders As IEnumerable(Of String))
        _cts = New CancellationTokenSource()
        Dim token = _cts.Token
        ' The folder sequence is materialized on the calling thread before the worker starts.
        Dim list = folders.ToList()

        Dim t As New Thread(Sub()
                                Dim scanned As Integer = 0, threatCount As Integer = 0
                                For Each folder In list
                                    If token.IsCancellationRequested Then Exit For
                                    For Each currentFile In SafeEnumerateFiles(folder, token)
                                        If token.IsCancellationRequested Then Exit For
                                        scanned += 1
                                        ' Progress is raised for files 5, 10, 15 and so on. The
                                        ' scanned count includes files that ScanFile skipped.
                                        If scanned Mod 5 = 0 Then RaiseEvent FileScanning(currentFile)
                                        Dim r = ScanFile(currentFile)
                                        If r IsNot Nothing Then
                                            threatCount += 1
                                            RaiseEvent ThreatFound(r)
                                        End If
                                    Next
                                Next
                                ' Raised on the worker thread, like the other events, so handlers
                                ' that touch UI must marshal themselves. The cancelled flag is
                                ' read at the end, so a cancel arriving after the last file still
                                ' reports True.
                                RaiseEvent Finished(scanned, threatCount, token.IsCancellationRequested)
                            End Sub)
        ' A background thread does not keep the process alive if the application exits mid-scan.
        t.IsBackground = True
        t.Start()
    End Sub

    Public Function ScanFile(filePath As String) As ScanResult
        Try
            Dim s = Settings.Current
            ' Every exclusion is tested before the file is opened, so excluded files are never
            ' read or hashed.
            If s.IsPathExcluded(filePath) Then Return Nothing
            ' Salvaguarda: nunca se analiza Ixdario aunque una ruta lo rozara
            If ExclusionsFile.IsExcluded(filePath) Then Return Nothing
            If filePath.StartsWith(AppPaths.BaseDir, StringComparison.OrdinalIgnoreCase) Then
                Return Nothing
            End If

            ' Exclusión automática del componente WinSxS (ruta interna del sistema)
            If s.SkipSystemLocations AndAlso IsWindowsComponentStore(filePath) Then Return Nothing

            Dim fi As New FileInfo(filePath)
            If Not fi.Exists Then Return Nothing
            Dim ext = fi.Extension.ToLowerInvariant()
            Dim removable = IsOnRemovableDrive(filePath)
            ' Root test on the trimmed folder name: "E:\" becomes "E:" (length 2, root), while
            ' "E:\x" stays length 4.
            Dim atRoot = fi.DirectoryName IsNot Nothing AndAlso
                         fi.DirectoryName.TrimEnd("\"c).Length <= 2

            ' Autorun: archivo de autoejecución en la raíz de la unidad
            If atRoot AndAlso fi.Name.Equals("autorun.inf", StringComparison.OrdinalIgnoreCase) Then
                ' An autorun.inf at a drive root is reported unless its hash is trusted; no
                ' signature lookup or signer check is made for it.
                Dim autHash = SafeHash(filePath)
                If s.IsHashExcluded(autHash) Then Return Nothing
                Return New ScanResult With {.FilePath = filePath,
                                            .ThreatName = "USB.Autorun.inf",
                                            .Kind = DetectionKind.Autorun,
                                            .Sha256 = autHash}
            End If

            If Not ScanAllFiles Then
                If Not RiskyExtensions.Contains(ext) Then Return Nothing
            End If
            ' Skips empty files and files over the limit. With MaxFileSizeMB = 10 the limit is
            ' 10,485,760 bytes, and a file of exactly that size is still scanned.
            If fi.Length <= 0 OrElse fi.Length > s.MaxFileSizeMB * 1024L * 1024L Then Return Nothing

            Dim md5b As Byte() = Nothing, sha As Byte() = Nothing
            ' Both hashes come from a single read of the file.
            ComputeHashes(filePath, md5b, sha)
            Dim hexSha = HashUtil.ToHex(sha)

            ' Archivo bajo confianza registrada por el usuario -> se omite
            If s.IsHashExcluded(hexSha) Then Return Nothing

            ' 1) Base de firmas (MD5 / SHA-256)
            Dim name = SignatureDatabase.Lookup(md5b, sha)
            If name IsNot Nothing Then
                ' Si la firma digital del archivo es válida no se avisa
                If s.SkipSignedFiles AndAlso TrustVerifier.IsTrusted(filePath) Then
                    Logger.Write("Omitido por firma digital válida: " & filePath)
                    Return Nothing
                End If
                Return New ScanResult With {.FilePath = filePath, .ThreatName = name, .Kind = DetectionKind.Signature, .Sha256 = hexSha}
            End If

            ' 2) Heurística (onRemovable = archivo en unidad extraíble, atRoot = raíz de la unidad)
            Dim heur = Heuristics(fi, ext, removable, atRoot)
            If heur IsNot Nothing Then
                Return New ScanResult With {.FilePath = filePath, .ThreatName = heur, .Kind = DetectionKind.Heuristic, .Sha256 = hexSha}
            End If

        Catch ex As Exception
            ' Any failure is logged and the file is treated as clean.
            Logger.Write("No se pudo analizar " & filePath & ": " & ex.Message)
        End Try
        Return Nothing
    End Function

    Private Function Heuristics(fi As FileInfo, ext As String, onRemovable As Boolean, atDriveRoot As Boolean) As String
        ' Takes the extension before the last one: "factura.pdf.exe" gives ".pdf", while "a.exe"
        ' gives "".
        Dim inner = Path.GetExtension(Path.GetFileNameWithoutExtension(fi.Name)).ToLowerInvariant()
        ' Doble extensión ejecutable (ej. documento.pdf.exe)
        If ExecExtensions.Contains(ext) AndAlso DocLikeExtensions.Contains(inner) Then
            Return "Heur.DobleExtension"
        End If

        ' --- Pruebas complementarias: memoria USB / extraíble ---
        If onRemovable Then
            ' Accesos directos (.lnk) que ejecutan el intérprete de comandos
            If ext = ".lnk" Then
                ' Target and arguments are joined and lower-cased, so a shell named only in the
                ' arguments also matches; a failed read gives "" and matches nothing.
                Dim target = GetShortcutTarget(fi.FullName).ToLowerInvariant()
                If target.Contains("cmd.exe") OrElse target.Contains("wscript") OrElse
                   target.Contains("cscript") OrElse target.Contains("powershell") OrElse
                   target.Contains("rundll32") OrElse target.Contains("mshta") Then
                    Return "USB.Heur.AccesoDirectoMalicioso"
                End If
            End If

            ' Scripts ocultos o de sistema en la raíz de la unidad
            If atDriveRoot AndAlso ScriptExtensions.Contains(ext) Then
                ' Either the Hidden or the System attribute is enough.
                If (fi.Attributes And FileAttributes.Hidden) <> 0 OrElse (fi.Attributes And FileAttributes.System) <> 0 Then
                    Return "USB.Heur.ScriptOculto"
                End If
            End If
        End If

        Return Nothing
    End Function

    ' Archivos internos del sistema Windows no se analizan ni reportan
    Public Shared Function IsWindowsComponentStore(p As String) As Boolean
        Try
            Dim winDir = Environment.GetFolderPath(Environment.SpecialFolder.Windows)
            If String.IsNullOrEmpty(winDir) Then Return False
            ' Forces exactly one trailing backslash, so a sibling folder such as "WinSxS2" does
            ' not match.
            Dim store = Path.Combine(winDir, "WinSxS").TrimEnd("\"c) & "\"
            Return p.StartsWith(store, StringComparison.OrdinalIgnoreCase)
        Catch
            Return False
        End Try
    End Function

    ' El archivo está en una unidad extraíble (USB, DVD, etc.)
    Public Shared Function IsOnRemovableDrive(p As String) As Boolean
        Try
            Dim root = Path.GetPathRoot(p)
            If String.IsNullOrEmpty(root) Then Return False
            ' Only DriveType.Removable counts. Fixed, network and optical drives, and invalid
            ' roots, give False.
            Return New DriveInfo(root).DriveType = DriveType.Removable
        Catch
            Return False
        End Try
    End Function

    Public Shared Sub ComputeHashes(filePath As String, ByRef md5Out As Byte(), ByRef shaOut As Byte())
        Using md5Hasher = MD5.Create(), shaHasher = SHA256.Create()
            ' Sharing with writers and deleters lets files in use by other processes still be
            ' read.
            Using fs As New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete, 65536)
                Dim buf(65535) As Byte
                Dim n = fs.Read(buf, 0, buf.Length)
                Do While n > 0
                    md5Hasher.TransformBlock(buf, 0, n, Nothing, 0)
                    shaHasher.TransformBlock(buf, 0, n, Nothing, 0)
                    n = fs.Read(buf, 0, buf.Length)
                Loop
                ' An empty final block completes both digests after the loop has consumed the
                ' whole stream.
                md5Hasher.TransformFinalBlock(buf, 0, 0)
                shaHasher.TransformFinalBlock(buf, 0, 0)
            End Using
            ' Hash is read inside the hashers' Using block, before they are disposed.
            md5Out = md5Hasher.Hash
            shaOut = shaHasher.Hash
        End Using
    End Sub

    Public Shared Function ComputeHash(filePath As String, algo As HashAlgorithm) As String
        ' The caller's algorithm instance is disposed here and cannot be reused.
        Using algo
            Using fs As New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete, 65536)
                ' Produces lowercase hex with no dashes: bytes shown as "AB-01" become "ab01".
                Return BitConverter.ToString(algo.ComputeHash(fs)).Replace("-", "").ToLowerInvariant()
            End Using
        End Using
    End Function

    Public Shared Function SafeHash(filePath As String) As String
        Try
            Return ComputeHash(filePath, SHA256.Create())
        Catch
            ' Any open or read failure yields an empty string instead of an exception.
            Return ""
        End Try
    End Function

    ' Obtiene el destino real de un acceso directo
    Public Shared Function GetShortcutTarget(lnk As String) As String
        Try
            ' Late-bound COM call through WScript.Shell; any failure, including a missing COM
            ' server, returns "".
            Dim sh = CreateObject("WScript.Shell")
            Dim s = sh.CreateShortcut(lnk)
            Return CStr(s.TargetPath) & " " & CStr(s.Arguments)
        Catch
            Return ""
        End Try
    End Function

    ' Enumeración de archivos tolerante a errores de permisos
    Public Shared Iterator Function SafeEnumerateFiles(root As String, token As CancellationToken) As IEnumerable(Of String)
        ' A file given as the root is yielded alone, without any directory walk.
        If File.Exists(root) Then
            Yield root
            Return
        End If
        ' An explicit stack walks the tree depth-first without recursion, so deep trees cannot
        ' overflow the call stack.
        Dim stack As New Stack(Of String)()
        stack.Push(root)
        Do While stack.Count > 0
            If token.IsCancellationRequested Then Exit Do
            Dim current = stack.Pop()
            Dim files() As String = Nothing
            Try
                ' A directory whose files cannot be listed yields nothing, but its subdirectories
                ' are still tried below.
                files = Directory.GetFiles(current)
            Catch
            End Try
            If files IsNot Nothing Then
                For Each f In files
                    Yield f
                Next
            End If
            Try
                For Each d In Directory.GetDirectories(current)
                    Try
                        ' No descender a puntos de reanálisis (uniones / enlaces simbólicos)
                        ' para evitar bucles infinitos y atravesar volúmenes protegidos
                        If (File.GetAttributes(d) And FileAttributes.ReparsePoint) <> 0 Then Continue For
                        stack.Push(d)
                    Catch
                    End Try
                Next
            Catch
            End Try
        Loop
    End Function

End Class

''' <summary>
''' One detection. For autorun hits Sha256 comes from SafeHash; for other hits it comes from
''' HashUtil.ToHex.
''' </summary>
Public Class ScanResult
    Public Property FilePath As String
    Public Property ThreatName As String
    Public Property Kind As DetectionKind
    Public Property Sha256 As String
End Class
