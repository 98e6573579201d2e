' Appends each message, prefixed with the local date and time, to the current log file under a
' lock, then raises LogAdded with that line even when the file write failed.
Imports System.IO

Public Module Logger
    Public Event LogAdded(line As String)

    Private ReadOnly _lock As New Object()

    Public Sub Write(message As String)
        Dim s = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & "  " & message
        SyncLock _lock
            Try
                File.AppendAllText(LogFilePath(), s & Environment.NewLine)
            Catch
            End Try
        End SyncLock
        RaiseEvent LogAdded(s)
    End Sub

    Public Function LogFilePath() As String
        ' The name carries the year and month, so writes move to a new file each month.
        Return Path.Combine(AppPaths.LogsDir, "ixdario_" & DateTime.Now.ToString("yyyyMM") & ".log")
    End Function
End Module
