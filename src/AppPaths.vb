' Resolves the application's data folders under the machine-wide common application data folder
' and loads embedded resources from this assembly. Each folder property creates its directory on
' every read, so callers get a path that exists unless creation throws. SettingsFile and ExePath
' only build paths and never touch the disk.
Imports System.Drawing
Imports System.IO
Imports System.Reflection

Public Module AppPaths
    Public ReadOnly Property BaseDir As String
        Get
            Dim p = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Ixdario")
            ' CreateDirectory does nothing when the folder already exists, so repeated reads cost
            ' one check each.
            Directory.CreateDirectory(p)
            Return p
        End Get
    End Property

    Public ReadOnly Property QuarantineDir As String
        Get
            Dim p = Path.Combine(BaseDir, "Quarantine")
            Directory.CreateDirectory(p)
            Return p
        End Get
    End Property

    Public ReadOnly Property SignaturesDir As String
        Get
            Dim p = Path.Combine(BaseDir, "Signatures")
            Directory.CreateDirectory(p)
            Return p
        End Get
    End Property

    Public ReadOnly Property LogsDir As String
        Get
            Dim p = Path.Combine(BaseDir, "Logs")
            Directory.CreateDirectory(p)
            Return p
        End Get
    End Property

    Public ReadOnly Property SettingsFile As String
        Get
            Return Path.Combine(BaseDir, "settings.xml")
        End Get
    End Property

    Public ReadOnly Property ExePath As String
        Get
            Return Application.ExecutablePath
        End Get
    End Property

    Public Function LoadResourceImage(name As String) As Image
        Dim asm = GetType(AppPaths).Assembly
        Dim s = asm.GetManifestResourceStream(name)
        ' A missing resource name yields Nothing instead of an exception, so callers must handle a
        ' null image.
        If s Is Nothing Then Return Nothing
        Return Image.FromStream(s)
    End Function

    Public Function LoadAppIcon() As Icon
        Dim asm = GetType(AppPaths).Assembly
        Dim s = asm.GetManifestResourceStream("Ixdario.icon.ico")
        ' Falls back to the stock shield icon, so callers always receive a usable icon.
        If s Is Nothing Then Return SystemIcons.Shield
        Return New Icon(s)
    End Function
End Module
