Imports System.Drawing
Imports System.Windows.Forms

Public Class SplashForm
    Inherits Form

    Private ReadOnly _status As Label
    Private ReadOnly _bar As ProgressBar
    ''' <summary>
    ''' Construction time is the reference point for WaitMinimum, so time already spent loading
    ''' counts toward the minimum.
    ''' </summary>
    Private ReadOnly _started As DateTime = DateTime.Now

    Public Sub New()
        FormBorderStyle = FormBorderStyle.None
        StartPosition = FormStartPosition.CenterScreen
        ShowInTaskbar = False
        TopMost = True
        Size = New Size(520, 340)
        BackColor = Color.FromArgb(18, 24, 34)
        Icon = AppPaths.LoadAppIcon()
        Text = "LannoRen System"

        ' Imagen de inicio (si no existiera usa un texto como respaldo).
        Dim pic As New PictureBox With {
            .Image = AppPaths.LoadResourceImage("Ixdario.splash.png"),
            .SizeMode = PictureBoxSizeMode.StretchImage,
            .Location = New Point(0, 0),
            .Size = New Size(520, 300)
        }
        ' When the resource image is missing, the title is painted as text over the empty picture
        ' box instead.
        If pic.Image Is Nothing Then
            ' One font for every repaint.
            Dim titleFont As New Font("Segoe UI Semibold", 22)
            AddHandler pic.Paint, Sub(s, e)
                                      e.Graphics.DrawString("LannoRen System",
                                          titleFont,
                                          Brushes.White, 40, 120)
                                  End Sub
        End If

        _status = New Label With {
            .ForeColor = Color.FromArgb(170, 180, 195),
            .Font = New Font("Segoe UI", 9),
            .Location = New Point(14, 306),
            .Size = New Size(340, 20),
            .Text = "Iniciando..."
        }
        _bar = New ProgressBar With {
            .Style = ProgressBarStyle.Marquee,
            .MarqueeAnimationSpeed = 25,
            .Location = New Point(360, 310),
            .Size = New Size(145, 10)
        }

        ' Versión del programa, discreta sobre la imagen.
        Dim version As New Label With {
            .ForeColor = Color.FromArgb(120, 130, 145),
            .Font = New Font("Segoe UI", 8),
            .Text = "v" & SelfUpdater.CurrentVersion.ToString(),
            .AutoSize = True,
            .BackColor = Color.Transparent,
            .Location = New Point(460, 8)
        }

        ' Controls added earlier sit above later ones in z-order. BringToFront then keeps the
        ' version label over the picture box it overlaps at (460, 8).
        Controls.Add(version)
        Controls.Add(pic)
        Controls.Add(_status)
        Controls.Add(_bar)
        version.BringToFront()

        ' The form starts fully transparent, and OnShown fades it in.
        Opacity = 0
    End Sub

    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        ' Fades from 0.1 to 1.0 in ten 20 ms steps, about 200 ms in all, blocking the UI thread.
        ' Refresh forces each step to paint.
        For i = 1 To 10
            Opacity = i / 10.0
            Refresh()
            Threading.Thread.Sleep(20)
        Next
    End Sub

    Public Sub SetStatus(text As String)
        ' Refresh and DoEvents make the new text show at once, even while the caller keeps the UI
        ' thread busy with startup work.
        _status.Text = text
        _status.Refresh()
        Application.DoEvents()
    End Sub

    ''' <summary>Mantiene el splash el tiempo mínimo, sin duplicar lo ya pasado.</summary>
    Public Sub WaitMinimum(ms As Integer)
        ' Only the remaining time is waited. With ms 2000 and 1500 ms already elapsed since
        ' construction, the loop runs about 500 ms more, pumping messages so the marquee keeps
        ' animating.
        Do While (DateTime.Now - _started).TotalMilliseconds < ms
            Application.DoEvents()
            Threading.Thread.Sleep(30)
        Loop
        ' The fade-out runs eleven steps from 1.0 down to 0 before Close.
        For i = 10 To 0 Step -1
            Opacity = i / 10.0
            Threading.Thread.Sleep(20)
        Next
        Close()
    End Sub
End Class
