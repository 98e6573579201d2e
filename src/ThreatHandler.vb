' Central decision point for detected threats. Handle picks a decision in priority order: a hash
' remembered for quarantine, then a decision carried over from the current scan session, then a
' user prompt when AskOnDetection is on, and otherwise automatic quarantine. It then calls
' ApplyDecision and raises ThreatProcessed. ApplyDecision quarantines or logs the allowance, and
' when Remember is set it saves the hash to Settings so later detections skip the prompt.
Imports System.IO

''' <summary>Decisión tomada ante una amenaza.</summary>
Public Class ThreatDecision
    Public Property Action As ThreatAction
    Public Property Remember As Boolean
    ''' <summary>Aplicar a todas las detecciones restantes del mismo análisis.</summary>
    Public Property ApplyToAll As Boolean
    Public Property Automatic As Boolean
    ''' <summary>
    ''' Set by ApplyDecision from the result of QuarantineManager.Quarantine, and stays False when
    ''' the action is to allow.
    ''' </summary>
    Public Property Quarantined As Boolean
End Class

''' <summary>
''' Punto único de decisión ante una amenaza; compartido por el escaneo,
''' la protección en tiempo real y el observador de descargas.
''' </summary>
Public NotInheritable Class ThreatHandler
    Private Sub New()
    End Sub

    Public Shared Event ThreatProcessed(result As ScanResult, source As ThreatSource, decision As ThreatDecision)
    ''' <summary>
    ''' Serializes AskUser across threads, so at most one alert is shown at a time.
    ''' </summary>
    Private Shared ReadOnly _popupLock As New Object

    ''' <summary>
    ''' Decide qué hacer con una amenaza, respetando recuerdos y la sesión actual,
    ''' la aplica y dispara el evento ThreatProcessed.
    ''' </summary>
    Public Shared Function Handle(r As ScanResult, source As ThreatSource,
                                  Optional sessionDecision As ThreatDecision = Nothing) As ThreatDecision
        Dim cfg = Settings.Current
        Dim d As ThreatDecision
        If cfg.IsAlwaysQuarantine(r.Sha256) Then
            d = New ThreatDecision With {.Action = ThreatAction.Quarantine, .Automatic = True}
        ElseIf sessionDecision IsNot Nothing Then
            ' Only Action and Remember are copied from the session decision. ApplyToAll is not
            ' carried over, and the new object gets its own Quarantined result.
            d = New ThreatDecision With {.Action = sessionDecision.Action,
                                         .Remember = sessionDecision.Remember, .Automatic = True}
        ElseIf cfg.AskOnDetection Then
            d = AskUser(r, source)
        Else
            d = New ThreatDecision With {.Action = ThreatAction.Quarantine, .Automatic = True}
        End If
        ApplyDecision(r, d)
        RaiseEvent ThreatProcessed(r, source, d)
        Return d
    End Function

    ''' <summary>Aplica una decisión (cuarentena, permitir, recordar).</summary>
    Public Shared Sub ApplyDecision(r As ScanResult, d As ThreatDecision)
        Dim cfg = Settings.Current
        If d.Action = ThreatAction.Quarantine Then
            d.Quarantined = QuarantineManager.Quarantine(r)
            ' Hashes are added only when they are non-empty and not already stored, so repeat
            ' detections neither duplicate entries nor save settings again.
            If d.Remember AndAlso Not String.IsNullOrEmpty(r.Sha256) AndAlso
               Not cfg.IsAlwaysQuarantine(r.Sha256) Then
                cfg.RememberedQuarantineHashes.Add(r.Sha256)
                cfg.Save()
            End If
        Else
            Logger.Write(String.Format("PERMITIDO por el usuario: {0} ({1})", r.FilePath, r.ThreatName))
            If d.Remember AndAlso Not String.IsNullOrEmpty(r.Sha256) AndAlso
               Not cfg.IsHashExcluded(r.Sha256) Then
                cfg.ExcludedHashes.Add(r.Sha256)
                cfg.Save()
                Logger.Write("Decisión recordada: permitir siempre " & r.Sha256)
            End If
        End If
    End Sub

    Private Shared Function AskUser(r As ScanResult, source As ThreatSource) As ThreatDecision
        SyncLock _popupLock
            Dim cfg = Settings.Current
            ' Settings are checked again inside the lock because a prompt answered with Remember
            ' while this thread waited may already cover the same hash.
            If cfg.IsHashExcluded(r.Sha256) Then
                Return New ThreatDecision With {.Action = ThreatAction.Allow, .Automatic = True}
            End If
            If cfg.IsAlwaysQuarantine(r.Sha256) Then
                Return New ThreatDecision With {.Action = ThreatAction.Quarantine, .Automatic = True}
            End If
            ' A file that no longer exists is quarantined automatically instead of prompting.
            If Not File.Exists(r.FilePath) Then
                Return New ThreatDecision With {.Action = ThreatAction.Quarantine, .Automatic = True}
            End If
            Dim main = Program.MainWindow
            Try
                ' A missing or disposed main window, or any failure while showing the alert, lands
                ' in the Catch and quarantines automatically.
                If main Is Nothing OrElse main.IsDisposed Then Throw New InvalidOperationException()
                If main.InvokeRequired Then
                    ' Detections may arrive on worker threads, so the form runs on the window's UI
                    ' thread, and Invoke blocks until the user answers.
                    Return CType(main.Invoke(New Func(Of ThreatDecision)(Function() ThreatAlertForm.Ask(r, source))), ThreatDecision)
                End If
                Return ThreatAlertForm.Ask(r, source)
            Catch
                Return New ThreatDecision With {.Action = ThreatAction.Quarantine, .Automatic = True}
            End Try
        End SyncLock
    End Function

End Class
