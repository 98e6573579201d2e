Partial Class ThreatAlertForm
    Private ReadOnly _chkRemember As CheckBox
    Private ReadOnly _chkApplyAll As CheckBox
    Private ReadOnly _lblCountdown As Label
    Private ReadOnly _timer As Timer
End Class
