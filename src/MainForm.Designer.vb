Partial Class MainForm
    Private ReadOnly _tray As NotifyIcon
    Private ReadOnly _sidebar As Panel
    Private ReadOnly _content As Panel
    Private ReadOnly _pageStatus As FlowLayoutPanel
    Private ReadOnly _pageScan As FlowLayoutPanel
    Private ReadOnly _pageQuarantine As FlowLayoutPanel
    Private ReadOnly _pageUpdate As FlowLayoutPanel
    Private ReadOnly _pageSettings As FlowLayoutPanel

    Private ReadOnly _lblProtection As Label
    Private ReadOnly _lblBackground As Label
    Private ReadOnly _lblSignatures As Label
    Private ReadOnly _lblService As Label
    Private ReadOnly _meterCpu As MeterBar
    Private ReadOnly _meterCpu10 As MeterBar
    Private ReadOnly _meterMemory As MeterBar
    Private ReadOnly _meterOwn As MeterBar
    Private ReadOnly _lblCpu As Label
    Private ReadOnly _lblCpu10 As Label
    Private ReadOnly _lblMemory As Label
    Private ReadOnly _lblOwn As Label
    Private ReadOnly _lstLog As ListBox
    Private ReadOnly _lstDetections As ListBox

    Private ReadOnly _btnScan As Button
    Private ReadOnly _btnCancelScan As Button
    Private ReadOnly _lblScanProgress As Label
    Private ReadOnly _lblScanSummary As Label

    Private ReadOnly _lvQuarantine As ListView

    Private ReadOnly _btnUpdateSignatures As Button
    Private ReadOnly _lblUpdateStatus As Label
    Private ReadOnly _btnCheckProgram As Button
    Private ReadOnly _lblProgramStatus As Label
    Private ReadOnly _txtVtKey As TextBox

    Private ReadOnly _chkRealTime As CheckBox
    Private ReadOnly _chkAutoStart As CheckBox
    Private ReadOnly _timer As Timer
    Private ReadOnly _updateTimer As Timer
End Class
