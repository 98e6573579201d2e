Partial Class PasswordForm
    Private ReadOnly _txt As TextBox
    Private ReadOnly _txt2 As TextBox
End Class
