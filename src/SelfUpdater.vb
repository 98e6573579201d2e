Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Xml.Linq

Public Class UpdateInfo
    Public Property Version As Version
    Public Property Url As String
    Public Property Sha256 As String
    Public Property Notes As String
    ''' <summary>True cuando la actualización se detectó por cambio de hash del instalador.</summary>
    Public Property ByHash As Boolean
End Class

Public Class SelfUpdater

    Public Shared ReadOnly Property CurrentVersion As Version
        Get
            Return GetType(SelfUpdater).Assembly.GetName().Version
        End Get
    End Property

    ''' <summary>Habilita TLS 1.2/1.3 en .NET Framework 4.x antiguo; TLS 1.3 solo donde el marco lo conoce.</summary>
    Private Shared Function Tls() As SecurityProtocolType
        ' Frameworks before 4.8 lack Tls13 and throw NotSupportedException for it.
        Return SecurityProtocolType.Tls12 Or If([Enum].IsDefined(GetType(SecurityProtocolType), SecurityProtocolType.Tls13), SecurityProtocolType.Tls13, 0)
    End Function

    ''' <summary>
    ''' 1) Si hay URL de manifiesto, lo usa (versión + hash declarados).
    ''' 2) Si no, descarga el instalador y comprueba si su hash cambió respecto a la
    '''    última actualización aplicada: así se detectan versiones sin renumerar.
    ''' </summary>
    Public Shared Function CheckForUpdate() As UpdateInfo
        ServicePointManager.SecurityProtocol = Tls()
        Dim s = Settings.Current
        Dim exeUrl = s.UpdateExeUrl

        If Not String.IsNullOrWhiteSpace(s.UpdateManifestUrl) Then
            Try
                Using wc = NewClient()
                    Dim xml = XDocument.Parse(wc.DownloadString(s.UpdateManifestUrl))
                    Dim root = xml.Root
                    Dim info = New UpdateInfo With {
                        .Version = New Version(root.Element("version").Value.Trim()),
                        .Url = If(root.Element("url")?.Value, exeUrl).Trim(),
                        .Sha256 = If(root.Element("sha256")?.Value, "").Trim().ToLowerInvariant(),
                        .Notes = If(root.Element("notes")?.Value, "").Trim()
                    }
                    Return If(info.Version > CurrentVersion, info, Nothing)
                End Using
            Catch ex As Exception
                Logger.Write("version.xml no disponible (" & ex.Message & "); se compara el instalador por hash.")
            End Try
        End If

        If String.IsNullOrWhiteSpace(exeUrl) Then Return Nothing

        Dim tmp = Path.Combine(Path.GetTempPath(), "Ixdario_check_setup.exe")
        Try
            Using wc = NewClient()
                wc.DownloadFile(exeUrl, tmp)
            End Using
            Dim hash = Scanner.ComputeHash(tmp, SHA256.Create())
            If Not hash.Equals(s.LastAppliedExeHash, StringComparison.OrdinalIgnoreCase) Then
                Return New UpdateInfo With {.Version = CurrentVersion, .Url = exeUrl, .Sha256 = hash,
                                            .Notes = "Nueva versión disponible.", .ByHash = True}
            End If
            Return Nothing
        Finally
            Try
                If File.Exists(tmp) Then File.Delete(tmp)
            Catch
            End Try
        End Try
    End Function

    Public Shared Sub DownloadAndApply(info As UpdateInfo)
        ServicePointManager.SecurityProtocol = Tls()
        If Not info.Url.StartsWith("https://", StringComparison.OrdinalIgnoreCase) Then
            Logger.Write("ADVERTENCIA: la actualización no usa HTTPS: " & info.Url)
        End If

        Dim tmp = Path.Combine(Path.GetTempPath(), "Ixdario_Update_Setup.exe")
        Try
            If File.Exists(tmp) Then File.Delete(tmp)
        Catch
        End Try

        Using wc = NewClient()
            wc.DownloadFile(info.Url, tmp)
        End Using

        Dim hash = Scanner.ComputeHash(tmp, SHA256.Create())
        If Not String.IsNullOrEmpty(info.Sha256) AndAlso
           Not hash.Equals(info.Sha256, StringComparison.OrdinalIgnoreCase) Then
            File.Delete(tmp)
            Throw New InvalidDataException("El hash del archivo descargado no coincide. Actualización cancelada.")
        End If
        ' A hash taken from the same download (ByHash), or none at all, vouches for nothing: then
        ' only a valid digital signature lets the installer run.
        If (info.ByHash OrElse String.IsNullOrEmpty(info.Sha256)) AndAlso Not TrustVerifier.IsTrusted(tmp) Then
            File.Delete(tmp)
            Throw New InvalidDataException("El instalador no trae hash en el manifiesto ni firma digital válida. Actualización cancelada.")
        End If

        Using fs = File.OpenRead(tmp)
            If fs.Length < 10000 OrElse fs.ReadByte() <> &H4D OrElse fs.ReadByte() <> &H5A Then
                fs.Close() : File.Delete(tmp)
                Throw New InvalidDataException("El archivo descargado no es un instalador válido.")
            End If
        End Using

        ' Marca el hash para no detectarlo otra vez y activa el freno suave.
        Settings.Current.LastAppliedExeHash = hash
        Settings.Current.Save()
        Try
            File.WriteAllText(Program.StopFlagPath, DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"))
        Catch
        End Try

        Logger.Write("Aplicando actualización con el instalador en silencio.")
        Process.Start(New ProcessStartInfo(tmp,
            "/VERYSILENT /SUPPRESSMSGBOXES /NORESTART /FORCECLOSEAPPLICATIONS") With {
            .UseShellExecute = False, .WindowStyle = ProcessWindowStyle.Hidden})
        Program.ExitApplication()
    End Sub

    Private Shared Function NewClient() As WebClient
        Dim wc As New WebClient()
        wc.Headers.Add(HttpRequestHeader.UserAgent, "LannoRen/" & CurrentVersion.ToString())
        Return wc
    End Function

End Class
