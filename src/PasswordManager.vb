Imports System.IO
Imports System.Text
Imports System.Security.Cryptography

''' <summary>
''' Contraseña de administrador de Ixdario. El PIN se guarda SIEMPRE como
''' hash SHA-256 salteado, derivado de forma iterativa (para que no se
''' pueda deducir fácilmente un PIN corto por fuerza bruta).
''' </summary>
Public NotInheritable Class PasswordManager

    Private Sub New()
    End Sub

    Public Shared ReadOnly Property IsEnabled As Boolean
        Get
            With Settings.Current
                Return .PasswordEnabled AndAlso Not String.IsNullOrEmpty(.PasswordHash)
            End With
        End Get
    End Property

    ''' <summary>
    ''' Establece (o quita, si el parámetro va vacío) la contraseña. Guarda
    ''' SOLO el hash salteado, nunca el PIN en claro.
    ''' </summary>
    Public Shared Sub SetPassword(plain As String)
        Dim s = Settings.Current
        ' An empty or Nothing value also clears the salt and hash, so IsEnabled becomes False.
        If String.IsNullOrEmpty(plain) Then
            s.PasswordEnabled = False
            s.PasswordHash = ""
            s.PasswordSalt = ""
        Else
            ' Each call draws 16 new random salt bytes, so setting the same PIN twice stores
            ' different hashes.
            Dim saltBytes(15) As Byte
            Using rng = RandomNumberGenerator.Create()
                rng.GetBytes(saltBytes)
            End Using
            s.PasswordSalt = Convert.ToBase64String(saltBytes)
            s.PasswordHash = Hash(plain, saltBytes)
            s.PasswordEnabled = True
        End If
        s.Save()
    End Sub

    Public Shared Function Verify(plain As String) As Boolean
        Dim s = Settings.Current
        ' With no password set, every input passes, including Nothing.
        If Not IsEnabled Then Return True      ' sin contraseña configurada: sin bloqueo
        Try
            Dim saltBytes = Convert.FromBase64String(s.PasswordSalt)
            ' Nothing is hashed as an empty PIN. The Base64 strings are compared ordinally.
            Return Hash(If(plain, ""), saltBytes).Equals(s.PasswordHash, StringComparison.Ordinal)
        Catch
            Return False
        End Try
    End Function

    Private Shared Function Hash(plain As String, salt() As Byte) As String
        Using sha = SHA256.Create()
            ' Derivación iterativa con sal: hace mucho más costoso un ataque
            ' de fuerza bruta con PIN de 4-6 dígitos.
            Dim buffer = salt.Concat(Encoding.UTF8.GetBytes("Ixdario:" & plain)).ToArray()
            Dim result = sha.ComputeHash(buffer)
            ' 50,000 rounds run on top of the first hash. Changing this count or the "Ixdario:"
            ' prefix makes every stored hash stop matching.
            For i = 1 To 50000
                result = sha.ComputeHash(result)
            Next
            Return Convert.ToBase64String(result)
        End Using
    End Function

End Class
