Imports System.Diagnostics

''' <summary>
''' Gestiona el arranque automático. La protección en tiempo real corre como un
''' <b>servicio de Windows</b>, así que el arranque automático es el propio
''' servicio (<see cref="ServiceManager"/>). Aquí solo se mantiene limpio el
''' rastro de versiones anteriores (tarea programada y clave Run).
''' </summary>
Public Module StartupManager

    Private Const OldTaskName As String = "LannoRen"
    Private Const RunKey As String = "Software\Microsoft\Windows\CurrentVersion\Run"

    Public Sub SetAutoStart(enable As Boolean)
        Settings.Current.AutoStartWithWindows = enable
        Settings.Current.Save()
        If enable Then ServiceManager.EnsureInstalledAndRunning()
        CleanupOldArtifacts()
    End Sub

    Public Function IsAutoStartEnabled() As Boolean
        Return Settings.Current.AutoStartWithWindows
    End Function

    ''' <summary>Elimina la tarea programada y la clave Run de versiones antiguas.</summary>
    Public Sub CleanupOldArtifacts()
        Try
            Dim psi As New ProcessStartInfo("schtasks.exe",
                $"/Delete /TN ""{OldTaskName}"" /F") With {
                .CreateNoWindow = True,
                .UseShellExecute = False,
                .WindowStyle = ProcessWindowStyle.Hidden,
                .RedirectStandardOutput = True,
                .RedirectStandardError = True
            }
            Using p = Process.Start(psi)
                p.StandardOutput.ReadToEnd()
                p.StandardError.ReadToEnd()
                p.WaitForExit(10000)
            End Using
        Catch
        End Try
        Try
            Using key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(RunKey, True)
                If key IsNot Nothing AndAlso key.GetValue(OldTaskName) IsNot Nothing Then
                    key.DeleteValue(OldTaskName, False)
                End If
            End Using
        Catch
        End Try
    End Sub
End Module
