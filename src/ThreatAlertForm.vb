' Shows a modal alert for a detected threat and turns the user's choice into a ThreatDecision. Ask
' builds the form and shows it. If no decision was recorded, for example when the window is closed
' from the title bar, Ask returns an automatic quarantine. A one-second timer counts down from the
' configured timeout, with a minimum of 10 seconds, and at zero it records that same automatic
' quarantine and closes the form. Button choices go through Finish, which stops the timer and
' reads both check boxes. Ticking a box or opening VirusTotal only stops the countdown and leaves
' the choice to the user.
Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' Alerta emergente al detectar una amenaza: el usuario decide si el archivo es malicioso (cuarentena, por
''' defecto) o no (se permite y se recuerda para que no vuelva a saltar). Tiene una cuenta regresiva: si no se
''' responde en el tiempo configurado se envía la decisión por defecto (cuarentena).
''' </summary>
Public Class ThreatAlertForm
    Inherits Form

    ''' <summary>
    ''' Kept so the VirusTotal button can pass the file path and hash along.
    ''' </summary>
    Private ReadOnly _result As ScanResult
    Private ReadOnly _source As ThreatSource
    ''' <summary>
    ''' Changed only by the timer tick; it starts at the larger of 10 and the configured timeout.
    ''' </summary>
    Private _secondsLeft As Integer

    ''' <summary>
    ''' Stays Nothing until Finish or the timeout assigns it; Ask turns Nothing into quarantine.
    ''' </summary>
    Public Property Decision As ThreatDecision

    ''' <summary>Muestra la alerta y devuelve la decisión (nunca nula). Como fallback, envía a cuarentena.</summary>
    Public Shared Function Ask(r As ScanResult, source As ThreatSource) As ThreatDecision
        Using form As New ThreatAlertForm(r, source)
            form.ShowDialog()
            ' Closing without choosing is reported as automatic, the same as the timeout.
            If form.Decision Is Nothing Then
                Return New ThreatDecision With {.Action = ThreatAction.Quarantine, .Automatic = True}
            End If
            Return form.Decision
        End Using
    End Function

    Public Sub New(r As ScanResult, source As ThreatSource)
        _result = r
        _source = source
        ' Example: a setting of 5 gives 10 seconds, while a setting of 30 stays 30.
        _secondsLeft = Math.Max(10, Settings.Current.PopupTimeoutSeconds)

        Text = "Ixdario – Amenaza detectada"
        Icon = AppPaths.LoadAppIcon()
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterScreen
        TopMost = True
        ShowInTaskbar = True
        ClientSize = New Size(560, 340)
        BackColor = Color.White
        Font = Theme.NormalFont

        ' Banda superior de advertencia (color, no solo ícono).
        Dim band As New Panel() With {.Dock = DockStyle.Top, .Height = 70, .BackColor = Theme.Danger}
        band.Controls.Add(New Label() With {.Text = ChrW(&H26A0), .Font = New Font("Segoe UI Symbol", 26.0F), .ForeColor = Color.White, .AutoSize = True, .Location = New Point(16, 10)})
        band.Controls.Add(New Label() With {.Text = "Amenaza detectada", .Font = New Font("Segoe UI Semibold", 16.0F), .ForeColor = Color.White, .AutoSize = True, .Location = New Point(70, 10)})
        band.Controls.Add(New Label() With {.Text = "LannoRen System · " & SourceText(source), .Font = New Font("Segoe UI", 9.0F), .ForeColor = Color.FromArgb(255, 225, 225), .AutoSize = True, .Location = New Point(72, 42)})

        ' Each row moves y down, with larger steps after the bold threat row and the hash row:
        ' rows at 86, 112, 136 and 160, then the check boxes at 190 and 214.
        Dim y As Integer = 86
        AddRow("Amenaza:", r.ThreatName, y, True) : y += 26
        AddRow("Archivo:", IO.Path.GetFileName(r.FilePath), y, False) : y += 24
        AddRow("Ubicación:", IO.Path.GetDirectoryName(r.FilePath), y, False) : y += 24
        ' The hash may be Nothing; an empty value is shown in that case.
        AddRow("SHA256:", If(r.Sha256, ""), y, False, New Font("Consolas", 8.0F)) : y += 30

        _chkRemember = New CheckBox() With {.Text = "Recordar mi decisión para este archivo", .AutoSize = True, .Location = New Point(20, y)}
        Controls.Add(_chkRemember) : y += 24
        ' Shown only for manual scans; for other sources nobody can tick it, so Finish records
        ' ApplyToAll as False.
        _chkApplyAll = New CheckBox() With {.Text = "Aplicar a todas las amenazas de este análisis", .AutoSize = True, .Location = New Point(20, y), .Visible = (source = ThreatSource.ManualScan)}
        Controls.Add(_chkApplyAll)

        _lblCountdown = New Label() With {.AutoSize = False, .Size = New Size(520, 18), .Location = New Point(20, 252), .ForeColor = Theme.TextMuted}
        Controls.Add(_lblCountdown)

        Dim btnQuarantine = Theme.MakeButton("Enviar a cuarentena", True)
        btnQuarantine.Location = New Point(20, 284) : btnQuarantine.BackColor = Theme.Danger : btnQuarantine.FlatAppearance.BorderColor = Theme.Danger
        AddHandler btnQuarantine.Click, Sub() Finish(ThreatAction.Quarantine)

        Dim btnAllow = Theme.MakeButton("Permitir", False)
        btnAllow.Location = New Point(200, 284)
        AddHandler btnAllow.Click,
            Sub()
                ' Allowing with Remember ticked needs a confirmation; answering No returns without
                ' Finish, so the alert stays open. The countdown already stopped when the box was
                ' ticked.
                If _chkRemember.Checked AndAlso
                    MessageBox.Show(Me, "El archivo no volverá a detectarse nunca más. ¿Confirmás que es de confianza?",
                                    "Ixdario", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <> DialogResult.Yes Then Return
                Finish(ThreatAction.Allow)
            End Sub

        Dim btnVt = Theme.MakeButton("Consultar en VirusTotal", False)
        btnVt.Location = New Point(310, 284)
        AddHandler btnVt.Click,
            Sub()
                StopCountdown() ' consultar es un paso manual: nunca disparar la decisión por defecto
                ' This dialog is modal over the alert, so the alert waits until it closes.
                VirusTotalForm.ShowForFile(Me, _result.FilePath, _result.Sha256)
            End Sub

        Controls.AddRange(New Control() {band, btnQuarantine, btnAllow, btnVt})
        ' Pressing Enter chooses quarantine, the default action.
        AcceptButton = btnQuarantine

        ' Cualquier interacción distinta de un botón detiene la cuenta regresiva.
        AddHandler _chkRemember.CheckedChanged, Sub() StopCountdown()
        AddHandler _chkApplyAll.CheckedChanged, Sub() StopCountdown()

        ' This is the Windows Forms timer, so Tick runs on the UI thread and may update labels and
        ' call Close directly.
        _timer = New Timer() With {.Interval = 1000}
        AddHandler _timer.Tick,
            Sub()
                _secondsLeft -= 1
                UpdateCountdown()
                ' On the last tick the label shows 0 just before closing; the automatic decision
                ' carries neither Remember nor ApplyToAll.
                If _secondsLeft <= 0 Then
                    _timer.Stop()
                    Decision = New ThreatDecision With {.Action = ThreatAction.Quarantine, .Automatic = True}
                    Close()
                End If
            End Sub
        UpdateCountdown()
    End Sub

    ''' <summary>
    ''' Value labels have a fixed width of 440 with an ellipsis, so long paths are cut instead of
    ''' widening the form; the font is valueFont if given, otherwise bold or normal.
    ''' </summary>
    Private Sub AddRow(caption As String, value As String, y As Integer, bold As Boolean, Optional valueFont As Font = Nothing)
        Controls.Add(New Label() With {.Text = caption, .AutoSize = True, .ForeColor = Theme.TextMuted, .Location = New Point(20, y)})
        Controls.Add(New Label() With {.Text = value, .AutoSize = False, .AutoEllipsis = True, .Size = New Size(440, 20), .Location = New Point(100, y),
                                       .ForeColor = If(bold, Theme.Danger, Theme.TextDark),
                                       .Font = If(valueFont, If(bold, Theme.BoldFont, Theme.NormalFont))})
    End Sub

    ''' <summary>
    ''' ManualScan has no case of its own and falls through to Case Else.
    ''' </summary>
    Private Shared Function SourceText(s As ThreatSource) As String
        Select Case s
            Case ThreatSource.Usb : Return "Pendrive USB"
            Case ThreatSource.RealTime : Return "Protección en tiempo real"
            Case ThreatSource.Background : Return "Escaneo automático"
            Case Else : Return "Análisis"
        End Select
    End Function

    ''' <summary>
    ''' The timer starts only once the window is visible, so the time spent building the form does
    ''' not count.
    ''' </summary>
    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        Media.SystemSounds.Exclamation.Play()
        Activate()
        _timer.Start()
    End Sub

    Private Sub UpdateCountdown()
        _lblCountdown.Text = $"Si no elegís una opción, en {_secondsLeft} s se enviará a cuarentena (se puede restaurar)."
    End Sub

    ''' <summary>
    ''' After this, only a button or closing the window ends the dialog, and a close still becomes
    ''' quarantine through Ask.
    ''' </summary>
    Private Sub StopCountdown()
        _timer.Stop()
        _lblCountdown.Text = "Elegí una opción. Cerrar esta ventana equivale a enviar a cuarentena."
    End Sub

    ''' <summary>
    ''' Stopping the timer first means no later tick can replace this choice with the automatic one.
    ''' </summary>
    Private Sub Finish(action As ThreatAction)
        _timer.Stop()
        Decision = New ThreatDecision With {.Action = action, .Remember = _chkRemember.Checked, .ApplyToAll = _chkApplyAll.Checked}
        Close()
    End Sub

    ''' <summary>
    ''' Runs however the form closes, including the timeout path that already stopped the timer.
    ''' </summary>
    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        _timer.Stop()
        _timer.Dispose()
        MyBase.OnFormClosed(e)
    End Sub
End Class
