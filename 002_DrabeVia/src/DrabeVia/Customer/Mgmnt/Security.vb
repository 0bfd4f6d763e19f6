Imports System.Security.Cryptography
Imports System.Text

Namespace DrabeVia.Customer.Mgmnt
Public NotInheritable Class Security
    Private Sub New()
    End Sub

    ''' <summary>
    ''' A salted PBKDF2 hash (HMAC-SHA256, 100000 rounds) of the text's UTF-8 bytes, as the Base64
    ''' salt and hash joined by "$". The salt is new unless a stored value gives it, so the result
    ''' equals the stored value when the text matches. A stored value without "$" is the unsalted
    ''' SHA-256 of older files, as lower-case hex, and is computed that way.
    ''' </summary>
    Public Shared Function EncryptStringSHA256(text As String, Optional stored As String = Nothing) As String
        Dim salt(15) As Byte
        If stored Is Nothing Then
            Using rng As RandomNumberGenerator = RandomNumberGenerator.Create()
                rng.GetBytes(salt)
            End Using
        ElseIf stored.Contains("$") Then
            salt = Convert.FromBase64String(stored.Split("$"c)(0))
        Else
            Using sha As SHA256 = SHA256.Create()
                Return BitConverter.ToString(sha.ComputeHash(Encoding.UTF8.GetBytes(text))).Replace("-", "").ToLowerInvariant()
            End Using
        End If
        Using kdf As New Rfc2898DeriveBytes(Encoding.UTF8.GetBytes(text), salt, 100000, HashAlgorithmName.SHA256)
            Return Convert.ToBase64String(salt) & "$" & Convert.ToBase64String(kdf.GetBytes(32))
        End Using
    End Function
End Class
End Namespace
