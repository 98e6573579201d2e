Partial Class PasswordForm
    Private ReadOnly _txtPassword As TextBox
    Private ReadOnly _txtRepeat As TextBox
End Class
