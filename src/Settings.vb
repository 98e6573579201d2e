Imports System.IO
Imports System.Xml.Serialization

<Serializable>
Public Class Settings
    Public VirusShareEnabled As Boolean = False
    Public VirusShareBaseUrl As String = "https://virusshare.com/hashfiles"
    Public VirusShareFromIndex As Integer = 0

    Public ClamAvEnabled As Boolean = True
    Public ClamAvDirectDownload As Boolean = True
    Public ClamAvMirror As String = "https://packages.microsoft.com/clamav"
    Public ClamAvLocalFolder As String = ""
    Public LastClamAvDownload As DateTime = DateTime.MinValue

    Public SignatureSources As New List(Of String)

    Public VirusTotalApiKey As String = ""
    Public VirusTotalBaseUrl As String = "https://www.virustotal.com/api/v3/"

    ' ----- Comportamiento de detección -----
    Public AskOnDetection As Boolean = True
    Public PopupTimeoutSeconds As Integer = 60
    ' Hashes que el usuario eligió "mantener en cuarentena permanentemente"
    ' sin tener que confirmar cada vez
    Public RememberedQuarantineHashes As New List(Of String)
    ' Identificador único de este equipo. Se genera solo en la primera instalación.
    Public ClientId As String = Guid.NewGuid().ToString("N")

    ' ----- Actualización del programa -----
    Public UpdateExeUrl As String = "https://updates.example/antivirus/Ixdario_Setup.exe"
    Public UpdateManifestUrl As String = "https://updates.example/antivirus/version.xml"
    Public AutoUpdateProgram As Boolean = True
    Public ProgramUpdateIntervalHours As Integer = 12
    Public LastProgramUpdateCheck As DateTime = DateTime.MinValue
    Public LastAppliedExeHash As String = ""

    Public AutoStartWithWindows As Boolean = True

    ' ----- Protección en tiempo real -----
    Public RealTimeProtection As Boolean = True
    Public UsbProtection As Boolean = True
    Public ScanUsbOnInsert As Boolean = True
    ' Clínica de USB: impide que Windows ejecute automáticamente
    ' medios extraíbles
    Public DisableWindowsAutorun As Boolean = True
    Public SkipSignedFiles As Boolean = True
    Public SkipSystemLocations As Boolean = True

    Public AutoUpdateSignatures As Boolean = True
    Public UpdateIntervalHours As Integer = 6
    Public MaxFileSizeMB As Integer = 100
    Public LastSignatureUpdate As DateTime = DateTime.MinValue

    ' ----- Contraseña para abrir/apagar -----
    Public PasswordEnabled As Boolean = False
    Public PasswordHash As String = ""
    Public PasswordSalt As String = ""

    ' ----- Escaneo en segundo plano adaptativo -----
    Public BackgroundScanEnabled As Boolean = True
    ' perfil, uno de: "off", "liviano", "equilibrado", "intenso"
    Public ScanProfile As String = "liviano"
    ' carga de CPU (%) que se considera alta y frena el escaneo
    Public CpuAverageThreshold As Integer = 40
    Public CpuInstantThreshold As Integer = 60
    ' minutos de inactividad para volver a velocidad "inactivo completo"
    Public IdleMinutesForFullSpeed As Integer = 10
    ' escaneo abierto: carpetas que el usuario va tocando durante el día
    Public ScanOpenedFolders As Boolean = True
    ' mantenimiento: escaneo completo de discos cada X días
    Public FullDiskScanIntervalDays As Integer = 7
    Public LastFullDiskScan As DateTime = DateTime.MinValue

    ' Carpetas que se vigilan en la protección en tiempo real.
    Public RealTimeFolders As New List(Of String)

    Public ExcludedPaths As New List(Of String)
    Public ExcludedHashes As New List(Of String)

    ' Números de serie (hex) de volúmenes de confianza. Por defecto, vacía.
    Public TrustedVolumeSerials As New List(Of String)

    Private Shared _current As Settings

    Public Shared ReadOnly Property Current As Settings
        Get
            ' Loaded once on first access; later edits to the file are not seen by this process.
            If _current Is Nothing Then _current = Load()
            Return _current
        End Get
    End Property

    Public Shared Function Load() As Settings
        Try
            If File.Exists(AppPaths.SettingsFile) Then
                Dim ser As New XmlSerializer(GetType(Settings))
                Using fs = File.OpenRead(AppPaths.SettingsFile)
                    ' XmlSerializer first runs the constructor, then overwrites only the elements
                    ' present in the file. Fields missing from the file keep their initializer
                    ' values, and ClientId gets a new Guid on each load until it is saved.
                    Dim s = DirectCast(ser.Deserialize(fs), Settings)
                    ' These clean-ups only change the in-memory copy; the file keeps the old
                    ' values until Save is called.
                    s.SignatureSources.RemoveAll(
                        Function(u) u.IndexOf("bazaar.abuse.ch/export/txt", StringComparison.OrdinalIgnoreCase) >= 0)

                    ' An empty mirror, or one on that host, is replaced by the default mirror.
                    If String.IsNullOrWhiteSpace(s.ClamAvMirror) OrElse
                       s.ClamAvMirror.IndexOf("database.clamav.net", StringComparison.OrdinalIgnoreCase) >= 0 Then
                        s.ClamAvMirror = "https://packages.microsoft.com/clamav"
                    End If

                    ' An empty URL, or one ending in that file name (with or without a trailing
                    ' slash), is replaced by the default installer URL.
                    If String.IsNullOrWhiteSpace(s.UpdateExeUrl) OrElse
                       s.UpdateExeUrl.TrimEnd("/"c).EndsWith("/ixdario.exe", StringComparison.OrdinalIgnoreCase) Then
                        s.UpdateExeUrl = "https://updates.example/antivirus/Ixdario_Setup.exe"
                    End If

                    Return s
                End Using
            End If
        Catch ex As Exception
            ' A corrupt or unreadable file falls through to fresh defaults. Those defaults are not
            ' written back.
            Logger.Write("Error leyendo configuración: " & ex.Message)
        End Try

        Dim defaults As New Settings()
        ' Por defecto, protege la carpeta raíz de usuarios (C:\Users).
        Try
            ' The default is the parent of the user profile, e.g. C:\Users\ann gives C:\Users.
            Dim profilesRoot = Directory.GetParent(
                Environment.GetFolderPath(Environment.SpecialFolder.UserProfile))?.FullName
            If profilesRoot IsNot Nothing AndAlso Directory.Exists(profilesRoot) Then
                defaults.RealTimeFolders.Add(profilesRoot)
            End If
        Catch
        End Try
        ' The two fallback folders are added without checking that they exist.
        If defaults.RealTimeFolders.Count = 0 Then
            ' Si no se pudo, Descargas y Escritorio del usuario.
            Dim profile = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile)
            defaults.RealTimeFolders.Add(Path.Combine(profile, "Downloads"))
            defaults.RealTimeFolders.Add(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory))
        End If
        Return defaults
    End Function

    Public Sub Save()
        Try
            Dim ser As New XmlSerializer(GetType(Settings))
            ' File.Create truncates the existing file; on failure the error is only logged.
            Using fs = File.Create(AppPaths.SettingsFile)
                ser.Serialize(fs, Me)
            End Using
        Catch ex As Exception
            Logger.Write("Error guardando configuración: " & ex.Message)
        End Try
    End Sub

    Public Function IsPathExcluded(filePath As String) As Boolean
        For Each ex In ExcludedPaths
            If String.IsNullOrWhiteSpace(ex) Then Continue For
            If filePath.Equals(ex, StringComparison.OrdinalIgnoreCase) Then Return True
            ' The trailing separator keeps "C:\Tools" from matching "C:\ToolsX\a.exe" while still
            ' matching "C:\Tools\a.exe".
            Dim dir = ex.TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
            If filePath.StartsWith(dir, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function

    Public Function IsAlwaysQuarantine(hash As String) As Boolean
        ' Both lists match case-insensitively, so upper- and lower-case hex forms of a hash are
        ' equal. An empty hash never matches.
        If String.IsNullOrEmpty(hash) Then Return False
        Return RememberedQuarantineHashes.Any(
            Function(h) h.Equals(hash, StringComparison.OrdinalIgnoreCase))
    End Function

    Public Function IsHashExcluded(hash As String) As Boolean
        If String.IsNullOrEmpty(hash) Then Return False
        Return ExcludedHashes.Any(
            Function(h) h.Equals(hash, StringComparison.OrdinalIgnoreCase))
    End Function
End Class
