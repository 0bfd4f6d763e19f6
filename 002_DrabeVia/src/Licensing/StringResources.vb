Imports System.Reflection
Imports System.Security.Cryptography

Namespace Licensing.StringResources
    ''' <summary>
    ''' The licensing code's hidden strings. They are not decoded here, so every string member gives
    ''' Nothing and the checks that need one refuse.
    ''' </summary>
    Friend NotInheritable Class StringTable
        Private Sub New()
        End Sub

        Friend Shared Function GetString(id As Integer) As String
            Return Nothing
        End Function

        Friend Shared Function GndviGVx5S(id As Integer) As String
            Return GetString(id)
        End Function

        Friend Shared Function GetAssemblyLocation(asm As Assembly) As String
            Return asm.Location
        End Function

        ''' <summary>
        ''' AES, for the 32-byte keys and 16-byte IVs that the licensing code passes.
        ''' </summary>
        Friend Shared Function CreateSymmetricAlgorithm() As SymmetricAlgorithm
            Return Aes.Create()
        End Function
    End Class
End Namespace
