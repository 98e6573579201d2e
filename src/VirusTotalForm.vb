' Looks up a file on VirusTotal by its SHA-256 hash and can optionally upload the file. Two
' factory methods call the private constructor with a hash, a display name, a delegate that yields
' a readable path, and, for quarantined files, a delegate that releases that path. Network calls
' run on a background thread through RunInBackground, and results come back to the form through
' UI, which posts them with BeginInvoke. SetBusy toggles the buttons and the progress bar around
' each operation, and _busy drives the confirmation on close. Without an API key both actions are
' disabled and only the browser button stays useful.
Imports System.Drawing
Imports System.IO
Imports System.Threading
Imports System.Windows.Forms

''' <summary>
''' Consulta de un archivo en VirusTotal. El flujo por defecto es consultar por hash (rápido, respetuoso con
''' la privacidad): la búsqueda por hash no transmite el archivo. Subir el archivo es siempre una decisión
''' explícita, porque queda disponible para la comunidad de investigadores de seguridad.
''' </summary>
Public Class VirusTotalForm
    Inherits Form

    Private ReadOnly _sha As String
    ''' <summary>
    ''' Called only during an upload, on the worker thread, so a quarantined file is extracted only
    ''' after the user confirms.
    ''' </summary>
    Private ReadOnly _getFile As Func(Of String)
    ''' <summary>
    ''' Nothing for files on disk, so those are never deleted.
    ''' </summary>
    Private ReadOnly _releaseFile As Action(Of String) ' libera el temporal si la copia se creó
    Private ReadOnly _displayName As String
    ''' <summary>
    ''' True between SetBusy(True) and SetBusy(False); OnFormClosing reads it.
    ''' </summary>
    Private _busy As Boolean

    ''' <summary>Consulta VirusTotal sobre un archivo del disco (hash, sin subir nada).</summary>
    Public Shared Sub ShowForFile(owner As IWin32Window, filePath As String, sha256 As String)
        ' When the caller has no hash, it is computed here on the UI thread before the dialog
        ' opens.
        If String.IsNullOrEmpty(sha256) Then sha256 = Scanner.SafeHash(filePath)
        Using f As New VirusTotalForm(sha256, IO.Path.GetFileName(filePath), Function() filePath, Nothing)
            f.ShowDialog(owner)
        End Using
    End Sub

    ''' <summary>Consulta VirusTotal sobre un archivo en cuarentena (extrae una copia temporal).</summary>
    Public Shared Sub ShowForQuarantine(owner As IWin32Window, entry As QuarantineEntry)
        ' Extraction waits until the delegate is called during an upload; DeleteTemp removes the
        ' copy afterwards.
        Using f As New VirusTotalForm(entry.Sha256, IO.Path.GetFileName(entry.OriginalPath), Function() QuarantineManager.ExtractToTemp(entry.Id), Sub(p) QuarantineManager.DeleteTemp(p))
            f.ShowDialog(owner)
        End Using
    End Sub

    Private Sub New(sha256 As String, displayName As String, getFile As Func(Of String), releaseFile As Action(Of String))
        _sha = sha256
        _displayName = displayName
        _getFile = getFile
        _releaseFile = releaseFile

        Text = "VirusTotal – " & displayName
        Icon = AppPaths.LoadAppIcon()
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(560, 290)
        BackColor = Color.White
        Font = Theme.NormalFont
        TopMost = True

        Controls.Add(New Label() With {.Text = "VirusTotal", .Font = Theme.TitleFont, .ForeColor = Theme.TextDark, .AutoSize = True, .Location = New Point(18, 12)})
        Controls.Add(New Label() With {.Text = displayName, .AutoSize = False, .AutoEllipsis = True, .Size = New Size(520, 20), .Location = New Point(20, 50), .ForeColor = Theme.TextDark})
        Controls.Add(New Label() With {.Text = "SHA256: " & sha256, .AutoSize = False, .Size = New Size(520, 18), .Location = New Point(20, 72), .Font = New Font("Consolas", 8.0F), .ForeColor = Theme.TextMuted})

        _lblResult = New Label() With {.AutoSize = False, .Size = New Size(520, 56), .Location = New Point(20, 100), .Font = Theme.BoldFont, .ForeColor = Theme.TextDark}
        _lblStatus = New Label() With {.AutoSize = False, .Size = New Size(520, 36), .Location = New Point(20, 160), .ForeColor = Theme.TextMuted}
        _bar = New ProgressBar() With {.Style = ProgressBarStyle.Marquee, .Location = New Point(20, 200), .Size = New Size(520, 8), .Visible = False}
        Controls.AddRange(New Control() {_lblResult, _lblStatus, _bar})

        _btnQuery = Theme.MakeButton("Consultar", True)
        _btnQuery.Location = New Point(20, 236)
        AddHandler _btnQuery.Click, Sub() Query()

        _btnUpload = Theme.MakeButton("Subir archivo", False)
        _btnUpload.Location = New Point(130, 236)
        AddHandler _btnUpload.Click, Sub() Upload()

        Dim btnBrowser = Theme.MakeButton("Abrir en el navegador", False)
        btnBrowser.Location = New Point(265, 236)
        AddHandler btnBrowser.Click, Sub() VirusTotalClient.OpenInBrowser(_sha)

        Dim btnClose = Theme.MakeButton("Cerrar", False)
        btnClose.Location = New Point(455, 236)
        AddHandler btnClose.Click, Sub() Close()

        Controls.AddRange(New Control() {_btnQuery, _btnUpload, btnBrowser, btnClose})
        CancelButton = btnClose

        ' Without a key the buttons stay disabled, and OnShown also skips the automatic lookup.
        If Not VirusTotalClient.HasApiKey Then
            _btnQuery.Enabled = False
            _btnUpload.Enabled = False
            _lblResult.Text = "Sin API key de VirusTotal."
            _lblStatus.Text = "Cargala en Actualización → VirusTotal (es gratuita) o usá 'Abrir en el navegador' para ver el informe y subir el archivo manualmente."
        End If
    End Sub

    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        ' The hash lookup starts as soon as the dialog appears, with no click needed.
        If VirusTotalClient.HasApiKey Then Query()
    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        ' Closing during an operation needs a Yes; the worker keeps running after that, and UI
        ' discards its callbacks once the form is disposed.
        If _busy AndAlso MessageBox.Show(Me, "Hay una operación en curso con VirusTotal. ¿Cerrar igual?", "Ixdario",
                                         MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
            e.Cancel = True
        End If
        MyBase.OnFormClosing(e)
    End Sub

    ''' <summary>
    ''' A status of Nothing keeps the current text, while True disables both actions so a second
    ''' request cannot start.
    ''' </summary>
    Private Sub SetBusy(b As Boolean, status As String)
        _busy = b
        _bar.Visible = b
        _btnQuery.Enabled = Not b
        _btnUpload.Enabled = Not b
        If status IsNot Nothing Then _lblStatus.Text = status
    End Sub

    ''' <summary>
    ''' Color rules, for example: 5 malicious gives danger; 1 malicious, or 0 malicious with 2
    ''' suspicious, gives warning; 0 and 0 on a completed, found report gives ok; a report not found
    ''' or not completed stays neutral.
    ''' </summary>
    Private Sub ShowReport(r As VtReport)
        _lblResult.Text = r.Summary
        If Not r.Found OrElse Not r.Completed Then
            _lblResult.ForeColor = Theme.TextDark
        ElseIf r.Malicious >= 3 Then
            _lblResult.ForeColor = Theme.Danger
        ElseIf r.Malicious > 0 OrElse r.Suspicious > 0 Then
            _lblResult.ForeColor = Theme.Warn
        Else
            _lblResult.ForeColor = Theme.Ok
        End If
    End Sub

    ''' <summary>
    ''' A worker exception ends the busy state and shows its message on the status line, preferring
    ''' the inner exception; an unhandled exception on this thread would end the process.
    ''' </summary>
    Private Sub RunInBackground(work As Action)
        Dim t As New Thread(Sub()
                                Try
                                    work()
                                Catch ex As Exception
                                    Dim msg As String = If(ex.InnerException IsNot Nothing, ex.InnerException.Message, ex.Message)
                                    UI(Sub() SetBusy(False, "Error: " & msg))
                                End Try
                            End Sub)
        ' A background thread does not keep the process alive when the application exits.
        t.IsBackground = True
        t.Start()
    End Sub

    ''' <summary>
    ''' BeginInvoke posts without waiting, so the worker never blocks on the UI thread; if the
    ''' form's handle is already gone, the exception is swallowed.
    ''' </summary>
    Private Sub UI(a As System.Action)
        Try
            If Not IsDisposed Then BeginInvoke(a)
        Catch
        End Try
    End Sub

    Private Sub Query()
        SetBusy(True, "Consultando el informe por hash (no se sube el archivo)...")
        RunInBackground(Sub()
                            Dim report = VirusTotalClient.GetFileReport(_sha)
                            UI(Sub()
                                   ShowReport(report)
                                   ' Found chooses the status text; a hash that is not found
                                   ' suggests uploading the file.
                                   SetBusy(False, If(report.Found, "Informe existente en VirusTotal.",
                                                     "Podés subirlo para que lo analicen ~70 motores antivirus."))
                               End Sub)
                        End Sub)
    End Sub

    Private Sub Upload()
        ' Each upload needs this confirmation; No returns before anything is marked busy.
        If MessageBox.Show(Me, "El archivo se enviará a VirusTotal y quedará disponible para la comunidad de seguridad." & vbCrLf &
                               "No subas documentos personales o confidenciales." & vbCrLf & vbCrLf &
                               $"¿Subir '{_displayName}'?", "Ixdario – VirusTotal",
                               MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <> DialogResult.Yes Then Return
        SetBusy(True, "Subiendo archivo...")
        RunInBackground(Sub()
                            Dim file As String = Nothing
                            Dim id As String = Nothing
                            Try
                                ' For quarantine entries this extracts a temporary copy. Finally
                                ' deletes it whether UploadFile succeeded or threw, and the
                                ' exception then reaches RunInBackground's handler.
                                file = _getFile()
                                id = VirusTotalClient.UploadFile(file)
                            Finally
                                If file IsNot Nothing AndAlso _releaseFile IsNot Nothing Then _releaseFile(file)
                            End Try
                            ' Sondeo del análisis: hasta ~10 minutos.
                            For i = 1 To 30
                                ' The status is updated before sleeping, so the first check comes
                                ' 20 seconds after the upload; 30 rounds add up to 600 seconds.
                                UI(Sub() _lblStatus.Text = $"Archivo subido. Esperando el resultado del análisis ({i})...")
                                Thread.Sleep(20000)
                                ' Polling stops at the next round once the user has closed the
                                ' form.
                                If IsDisposed Then Return
                                Dim r = VirusTotalClient.GetAnalysis(id)
                                If r.Completed Then
                                    UI(Sub()
                                           ShowReport(r)
                                           SetBusy(False, "Análisis terminado.")
                                       End Sub)
                                    ' Written from the worker thread as malicious over total
                                    ' engines.
                                    Logger.Write($"VirusTotal {_displayName}: {r.Malicious}/{r.Total}")
                                    Return
                                End If
                            Next
                            ' Reached only when all 30 checks come back without a completed
                            ' analysis.
                            UI(Sub() SetBusy(False, "El análisis sigue en curso. Consultá de nuevo más tarde o abrilo en el navegador."))
                        End Sub)
    End Sub
End Class
