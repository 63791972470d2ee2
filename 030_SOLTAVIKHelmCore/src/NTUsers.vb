Imports System.Security.Cryptography

''' <summary>
''' Passwords for logins whose password is reset.
''' </summary>
Friend NotInheritable Class NTUsers

    Private Const PasswordCharacters As String = "ABCDEFGHJKLMNPQRSTUVWXYZabcdefghijkmnopqrstuvwxyz23456789"

    Private Sub New()
    End Sub

    ''' <summary>
    ''' A random password of Length letters and digits (UserName is not part of it).
    ''' </summary>
    Friend Shared Function GeneratePassword(ByVal UserName As String, ByVal Length As Integer) As String
        Dim randomBytes(Length - 1) As Byte
        Using generator As New RNGCryptoServiceProvider()
            generator.GetBytes(randomBytes)
        End Using
        Dim password As New System.Text.StringBuilder(Length)
        For Each randomByte As Byte In randomBytes
            password.Append(PasswordCharacters(randomByte Mod PasswordCharacters.Length))
        Next
        Return password.ToString()
    End Function

End Class
