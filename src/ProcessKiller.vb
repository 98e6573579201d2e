Imports System.IO

''' <summary>
''' Finaliza procesos cuyo ejecutable coincide con la ruta de una amenaza,
''' liberándolo para que pueda ponerse en cuarentena. Si el proceso está
''' corriendo elevado y el antivirus no, el Kill falla por acceso denegado
''' y el archivo seguirá bloqueado (requiere antivirus elevado).
''' </summary>
Public NotInheritable Class ProcessKiller
    Private Sub New()
    End Sub

    ''' <summary>Finaliza los procesos que ejecutan <paramref name="filePath"/>.</summary>
    Public Shared Function KillByPath(filePath As String) As Integer
        If String.IsNullOrEmpty(filePath) Then Return 0
        Dim killed As Integer = 0
        ' Skips this process so it never ends itself.
        Dim self As Integer
        Using current = Process.GetCurrentProcess()
            self = current.Id
        End Using
        For Each p As Process In Process.GetProcesses()
            Try
                If p.Id = self Then Continue For
                Dim modulePath As String = Nothing
                Try
                    ' MainModule throws for processes whose module cannot be read, such as
                    ' protected or already-exited ones; those are skipped.
                    modulePath = p.MainModule.FileName
                Catch
                    Continue For
                End Try
                ' Paths are compared case-insensitively. A different path form for the same
                ' file does not match.
                If String.Equals(modulePath, filePath, StringComparison.OrdinalIgnoreCase) Then
                    p.Kill()
                    ' Waits up to 5 seconds for the file to be released. The process counts as
                    ' killed even if it has not exited by then.
                    p.WaitForExit(5000)
                    killed += 1
                End If
            Catch
                ' Proceso protegido o ya finalizado; lo omitimos.
            Finally
                p.Dispose()
            End Try
        Next
        If killed > 0 Then Logger.Write(String.Format("Proceso cerrado ({0}) por amenaza: {1}", killed, Path.GetFileName(filePath)))
        Return killed
    End Function

End Class
