Imports System.Security.Cryptography
Imports System.Text

Namespace DrabeVia.Customer.Mgmnt
Public NotInheritable Class Security
    Private Sub New()
    End Sub

    ''' <summary>
    ''' The SHA-256 of the text's UTF-8 bytes, as lower-case hex.
    ''' </summary>
    Public Shared Function EncryptStringSHA256(text As String) As String
        Using sha As SHA256 = SHA256.Create()
            Return BitConverter.ToString(sha.ComputeHash(Encoding.UTF8.GetBytes(text))).Replace("-", "").ToLowerInvariant()
        End Using
    End Function
End Class
End Namespace
