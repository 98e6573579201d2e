Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

''' <summary>Barra de progreso sencilla para el medidor por categoría.</summary>
Public Class MeterBar
    Inherits Control

    ''' <summary>
    ''' Holds a percentage from 0 to 100. The Value setter clamps it, so OnPaint never draws past
    ''' the track.
    ''' </summary>
    Private _value As Double

    Public Sub New()
        DoubleBuffered = True
        Height = 16
        Width = 220
    End Sub

    Public Property Value As Double
        Get
            Return _value
        End Get
        Set(v As Double)
            ' Out-of-range input is clamped, not rejected: 130 becomes 100 and -5 becomes 0.
            ' Invalidate then schedules a repaint with the new fill.
            _value = Math.Max(0, Math.Min(100, v))
            Invalidate()
        End Set
    End Property

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g = e.Graphics
        g.SmoothingMode = SmoothingMode.AntiAlias
        Dim r As New Rectangle(0, 0, Width - 1, Height - 1)
        Using bg As New SolidBrush(Color.FromArgb(230, 234, 239))
            g.FillRectangle(bg, r)
        End Using
        ' The fill width is proportional to the inner width. For example, with Width 220 and Value
        ' 50, (218 * 0.5) gives 109 pixels.
        Dim w As Integer = CInt((Width - 2) * (_value / 100.0))
        Dim c As Color = Theme.Ok
        ' A value of 80 or more uses Danger, 50 up to below 80 uses Warn, and anything lower keeps
        ' Ok.
        If _value >= 80 Then
            c = Theme.Danger
        ElseIf _value >= 50 Then
            c = Theme.Warn
        End If
        ' At zero, or when the width rounds down to 0, only the background track is drawn.
        If w > 0 Then
            Using fg As New SolidBrush(c)
                g.FillRectangle(fg, New Rectangle(1, 1, w, Height - 2))
            End Using
        End If
    End Sub
End Class
