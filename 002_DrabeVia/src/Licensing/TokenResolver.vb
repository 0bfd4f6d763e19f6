Namespace App.Metadata
    Friend NotInheritable Class TokenResolver
        Private Sub New()
        End Sub

        ''' <summary>
        ''' The handle of the type that the metadata token names in this program's module.
        ''' </summary>
        Friend Shared Function ResolveTypeHandle(token As Integer) As RuntimeTypeHandle
            Return GetType(TokenResolver).Module.ResolveType(token).TypeHandle
        End Function
    End Class
End Namespace
