''' <summary>
''' Servicio Dam32Watchdog: mantiene LannoRen en ejecución y lo inicia con Windows. Al iniciar
''' abre "LannoRen.exe /startup" de su misma carpeta si no está corriendo; después lo vuelve a
''' abrir cada pocos segundos, salvo que exista stop.flag (salida deliberada del usuario o de
''' una actualización).
''' </summary>
Public Class Dam32Watchdog
    Inherits ServiceBase

    Private ReadOnly _timer As New Timers.Timer(5000)

    Public Sub New()
        ServiceName = ServiceManager.ServiceName
        AddHandler _timer.Elapsed, Sub() KeepRunning(False)
    End Sub

    Public Shared Sub Main()
        ServiceBase.Run(New Dam32Watchdog())
    End Sub

    Protected Overrides Sub OnStart(args As String())
        ' The start with Windows opens LannoRen even if the last session ended with stop.flag.
        KeepRunning(True)
        _timer.Start()
    End Sub

    Protected Overrides Sub OnStop()
        _timer.Stop()
    End Sub

    Private Sub KeepRunning(starting As Boolean)
        Try
            If LannoRenRunning() Then Return
            If Not starting AndAlso File.Exists(Program.StopFlagPath) Then Return
            Dim exe = Path.Combine(Path.GetDirectoryName(GetType(Dam32Watchdog).Assembly.Location), "LannoRen.exe")
            Process.Start(New ProcessStartInfo(exe, "/startup") With {.UseShellExecute = False})
        Catch ex As Exception
            Logger.Write("Servicio: no se pudo iniciar LannoRen: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Under Mono every program carries the runtime's name, so there the command lines in /proc
    ''' are read as well.
    ''' </summary>
    Private Shared Function LannoRenRunning() As Boolean
        If Process.GetProcessesByName("LannoRen").Length > 0 Then Return True
        If Not Directory.Exists("/proc") Then Return False
        For Each d In Directory.GetDirectories("/proc")
            Try
                If File.ReadAllText(Path.Combine(d, "cmdline")).Contains("LannoRen.exe") Then Return True
            Catch
            End Try
        Next
        Return False
    End Function
End Class
