' Asks for the existing application password, or sets a new one, in a modal dialog. The private
' constructor builds one of two layouts: verify mode with a single field, or set mode with a
' repeat field, a hint and a taller window. Callers use only Require and ChangePassword. OnOk
' checks the input before the dialog closes, and on failure it resets DialogResult to None so the
' form stays open. ChangePassword first goes through Require when a password already exists, and
' then stores the new text through PasswordManager.
Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' Solicitud y definición de la contraseña de la aplicación (se usa para proteger la configuración y para no
''' permitir el apagado fácil de la protección).
''' </summary>
Public Class PasswordForm
    Inherits Form

    ''' <summary>
    ''' Fixed at construction; it decides both the layout and which check OnOk runs.
    ''' </summary>
    Private ReadOnly _setMode As Boolean

    Private Sub New(setMode As Boolean, title As String, prompt As String)
        _setMode = setMode
        Text = title
        Icon = AppPaths.LoadAppIcon()
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterParent
        ' Set mode needs 50 extra pixels for the repeat row and the hint: 200 instead of 150.
        ClientSize = New Size(420, If(setMode, 200, 150))
        BackColor = Color.White
        Font = Theme.NormalFont
        TopMost = True

        Controls.Add(New Label() With {.Text = prompt, .AutoSize = False, .Size = New Size(380, 36), .Location = New Point(20, 16), .ForeColor = Theme.TextDark})
        Controls.Add(New Label() With {.Text = "Contraseña:", .AutoSize = True, .Location = New Point(20, 58)})
        _txtPassword = New TextBox() With {.Location = New Point(130, 55), .Size = New Size(260, 24), .UseSystemPasswordChar = True}
        Controls.Add(_txtPassword)

        ' Top of the button row: 90 in verify mode, moved to 150 when the repeat field (87) and
        ' the hint (116) take the rows below the password.
        Dim y As Integer = 90
        If setMode Then
            Controls.Add(New Label() With {.Text = "Repetir:", .AutoSize = True, .Location = New Point(20, 90)})
            _txtRepeat = New TextBox() With {.Location = New Point(130, 87), .Size = New Size(260, 24), .UseSystemPasswordChar = True}
            Controls.Add(_txtRepeat)
            Controls.Add(New Label() With {.Text = "Dejá ambos campos vacíos para quitar la contraseña.", .AutoSize = True, .Location = New Point(20, 116), .ForeColor = Theme.TextMuted, .Font = New Font("Segoe UI", 8.0F)})
            y = 150
        End If

        Dim btnOk = New Button() With {.Text = "Aceptar", .DialogResult = DialogResult.OK, .Location = New Point(220, y), .Size = New Size(80, 28), .FlatStyle = FlatStyle.Flat, .BackColor = Theme.Accent, .ForeColor = Color.White}
        Dim btnCancel = New Button() With {.Text = "Cancelar", .DialogResult = DialogResult.Cancel, .Location = New Point(310, y), .Size = New Size(80, 28), .FlatStyle = FlatStyle.Flat}
        AddHandler btnOk.Click, AddressOf OnOk
        Controls.AddRange(New Control() {btnOk, btnCancel})
        AcceptButton = btnOk
        CancelButton = btnCancel
    End Sub

    ''' <summary>
    ''' The Click handler runs before the button's DialogResult closes the form, so assigning None
    ''' here cancels that close and lets the user try again.
    ''' </summary>
    Private Sub OnOk(sender As Object, e As EventArgs)
        If _setMode Then
            ' Two empty fields are equal, so they pass; ChangePassword treats empty text as
            ' removing the password.
            If _txtPassword.Text <> _txtRepeat.Text Then
                MessageBox.Show(Me, "Las contraseñas no coinciden.", "Ixdario", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                DialogResult = DialogResult.None
            End If
        Else
            If Not PasswordManager.Verify(_txtPassword.Text) Then
                MessageBox.Show(Me, "Contraseña incorrecta.", "Ixdario", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                ' Selecting the wrong entry lets the user overwrite it directly.
                _txtPassword.SelectAll()
                DialogResult = DialogResult.None
            End If
        End If
    End Sub

    ''' <summary>Pide la contraseña si está activada. Devuelve True si se puede continuar.</summary>
    Public Shared Function Require(owner As IWin32Window, Optional reason As String = "Ingresá la contraseña para continuar.") As Boolean
        ' With no password configured, nothing is asked and the caller may continue.
        If Not PasswordManager.IsEnabled Then Return True
        Using f As New PasswordForm(False, "Ixdario – Contraseña", reason)
            ' Cancel, Escape or the title bar close all give False.
            Return f.ShowDialog(owner) = DialogResult.OK
        End Using
    End Function

    ''' <summary>Abre el diálogo de definición o cambio de la contraseña.</summary>
    Public Shared Sub ChangePassword(owner As IWin32Window)
        ' Changing or removing an existing password needs the current one first; if none is
        ' enabled, a new one can be set without a prompt.
        If PasswordManager.IsEnabled AndAlso Not Require(owner, "Ingresá la contraseña actual.") Then Return
        Using f As New PasswordForm(True, "Ixdario – Definir contraseña", "Elegí una contraseña para proteger la configuración y el apagado de la protección.")
            If f.ShowDialog(owner) = DialogResult.OK Then
                ' The form is disposed only when the Using block ends, so its text box can still
                ' be read here; empty text is stored as well, and the message below reports it as
                ' a removal.
                PasswordManager.SetPassword(f._txtPassword.Text)
                MessageBox.Show(owner, If(String.IsNullOrEmpty(f._txtPassword.Text), "Contraseña quitada.", "Contraseña guardada."),
                                "Ixdario", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        End Using
    End Sub
End Class
