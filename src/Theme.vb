Imports System.Drawing
Imports System.Windows.Forms

''' <summary>Paleta de colores y estilos reutilizables.</summary>
Public Module Theme

    ' Paleta: barra lateral oscura + área de trabajo clara.
    Public ReadOnly Sidebar As Color = Color.FromArgb(24, 31, 43)
    Public ReadOnly SidebarHover As Color = Color.FromArgb(36, 46, 62)
    Public ReadOnly SidebarActive As Color = Color.FromArgb(0, 122, 204)
    Public ReadOnly Background As Color = Color.FromArgb(244, 246, 249)
    Public ReadOnly Card As Color = Color.White
    Public ReadOnly Accent As Color = Color.FromArgb(0, 150, 230)
    ''' <summary>
    ''' Ok, Warn and Danger are the three status colours that MeterBar picks by percentage.
    ''' </summary>
    Public ReadOnly Ok As Color = Color.FromArgb(46, 160, 67)
    Public ReadOnly Warn As Color = Color.FromArgb(230, 145, 0)
    Public ReadOnly Danger As Color = Color.FromArgb(210, 50, 50)
    Public ReadOnly TextDark As Color = Color.FromArgb(33, 37, 45)
    Public ReadOnly TextMuted As Color = Color.FromArgb(110, 118, 130)

    ''' <summary>
    ''' Each font is created once and shared by every control built from this module. Disposing it
    ''' through one control would affect all the others using it.
    ''' </summary>
    Public ReadOnly TitleFont As New Font("Segoe UI Semibold", 18)
    Public ReadOnly SubtitleFont As New Font("Segoe UI", 10.5F)
    Public ReadOnly NormalFont As New Font("Segoe UI", 9.75F)
    Public ReadOnly BoldFont As New Font("Segoe UI Semibold", 10)

    ''' <summary>
    ''' Primary buttons get an Accent fill with white text, and secondary ones are white with dark
    ''' text. AutoSize with the 14/6 padding fits each button to its text, and the right and bottom
    ''' margins space buttons laid out in a row.
    ''' </summary>
    Public Function MakeButton(text As String, Optional primary As Boolean = True) As Button
        Dim b As New Button With {
            .Text = text,
            .FlatStyle = FlatStyle.Flat,
            .BackColor = If(primary, Accent, Color.White),
            .ForeColor = If(primary, Color.White, TextDark),
            .Font = BoldFont,
            .AutoSize = True,
            .Padding = New Padding(14, 6, 14, 6),
            .Margin = New Padding(0, 0, 8, 8),
            .Cursor = Cursors.Hand
        }
        ' On primary buttons the border matches the fill, so only secondary buttons show a visible
        ' grey outline.
        b.FlatAppearance.BorderColor = If(primary, Accent, Color.FromArgb(200, 205, 212))
        b.FlatAppearance.BorderSize = 1
        Return b
    End Function

    ''' <summary>
    ''' A title leaves 4 pixels below it, while a subtitle leaves 16, separating the header block
    ''' from the content that follows.
    ''' </summary>
    Public Function MakeTitle(text As String) As Label
        Return New Label With {.Text = text, .Font = TitleFont, .ForeColor = TextDark, .AutoSize = True, .Margin = New Padding(0, 0, 0, 4)}
    End Function

    Public Function MakeSubtitle(text As String) As Label
        ' A MaximumSize height of 0 caps only the width at 700. Long subtitles then wrap onto more
        ' lines instead of widening the layout.
        Return New Label With {.Text = text, .Font = SubtitleFont, .ForeColor = TextMuted, .AutoSize = True, .Margin = New Padding(0, 0, 0, 16), .MaximumSize = New Size(700, 0)}
    End Function

End Module
