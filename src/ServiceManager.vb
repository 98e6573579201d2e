' Drives sc.exe to register, configure, start, query and remove a watchdog Windows service whose
' binary sits beside the main executable. Every call goes through ScRun, which runs sc.exe hidden
' and returns its exit code, or -1 if sc.exe could not be launched. Sc keeps only that code and
' ScOutput only the text. Exists treats exit code 0 from a query as installed.
Imports System.IO

''' <summary>
''' Instala, inicia y consulta el servicio de vigilancia del antivirus mediante sc.exe.
''' </summary>
Public Module ServiceManager
    Public Const ServiceName As String = "Dam32Watchdog"
    Private ReadOnly Property ServiceExe As String
        Get
            ' Computed on each access, so the service binary must be deployed in the same folder
            ' as AppPaths.ExePath.
            Return Path.Combine(Path.GetDirectoryName(AppPaths.ExePath), "Dam32Service.exe")
        End Get
    End Property

    Public Function Exists() As Boolean
        Return Sc("query " & ServiceName) = 0
    End Function

    ''' <summary>Instala el servicio si falta y lo deja corriendo. Devuelve True si quedó en ejecución.</summary>
    Public Function EnsureInstalledAndRunning() As Boolean
        Try
            If Not File.Exists(ServiceExe) Then
                Logger.Write("No se encontró Dam32Service.exe; no se puede instalar el servicio.")
                Return False
            End If
            If Not Exists() Then
                Dim q = Chr(34)
                ' Chr(34) quotes the path and the display name so spaces survive, and sc.exe needs
                ' a space after each "option=" token.
                Dim code = Sc("create " & ServiceName & " binPath= " & q & ServiceExe & q & " start= auto DisplayName= " & q & "LannoRen Watchdog" & q)
                Sc("description " & ServiceName & " " & q & "Mantiene LannoRen en ejecucion y lo inicia con Windows." & q)
                Logger.Write(String.Format("Servicio: creación código {0}.", code))
            End If
            ' Applied on every call, not only after creation, so an existing service also gets
            ' this policy: restart after 5000 ms on each of three failures, with the failure count
            ' reset after 86400 seconds.
            Sc("failure " & ServiceName & " reset= 86400 actions= restart/5000/restart/5000/restart/5000")
            Sc("start " & ServiceName)
            ' The result reflects only whether the query finds the service. The exit code of the
            ' start command is not inspected.
            Return Exists()
        Catch ex As Exception
            Logger.Write("Error asegurando el servicio: " & ex.Message)
            Return False
        End Try
    End Function

    Public Sub Remove()
        Sc("stop " & ServiceName)
        Sc("delete " & ServiceName)
    End Sub

    ''' <summary>Texto legible del estado del servicio.</summary>
    Public Function StatusText() As String
        If Not Exists() Then Return "No instalado"
        Dim text = ScOutput("query " & ServiceName)
        ' Any other state word, such as a pending state, falls back to "Instalado".
        If text.IndexOf("RUNNING", StringComparison.OrdinalIgnoreCase) >= 0 Then Return "En ejecución"
        If text.IndexOf("STOPPED", StringComparison.OrdinalIgnoreCase) >= 0 Then Return "Detenido"
        Return "Instalado"
    End Function

    Private Function Sc(args As String) As Integer
        Dim o As String = ""
        Return ScRun(args, o)
    End Function

    Private Function ScOutput(args As String) As String
        Dim o As String = ""
        ScRun(args, o)
        Return o
    End Function

    Private Function ScRun(args As String, ByRef output As String) As Integer
        Try
            Dim psi As New ProcessStartInfo("sc.exe", args) With {.CreateNoWindow = True, .UseShellExecute = False,
            .RedirectStandardOutput = True, .RedirectStandardError = True, .WindowStyle = ProcessWindowStyle.Hidden}
            Using p = Process.Start(psi)
                output = p.StandardOutput.ReadToEnd()
                p.StandardError.ReadToEnd()
                p.WaitForExit(15000)
                Return p.ExitCode
            End Using
        Catch ex As Exception
            Logger.Write("sc.exe falló: " & ex.Message)
            Return -1
        End Try
    End Function

End Module
