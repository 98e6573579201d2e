Partial Class VirusTotalForm
    Private ReadOnly _lblResult As Label
    Private ReadOnly _lblStatus As Label
    Private ReadOnly _bar As ProgressBar
    Private ReadOnly _btnQuery As Button
    Private ReadOnly _btnUpload As Button
End Class
