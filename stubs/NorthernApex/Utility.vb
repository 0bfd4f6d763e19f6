' Stand-in for the maker's NorthernApex.Utility library, which no registry serves: only the
' members that the project calls.
Namespace NorthernApex.Utility

    Public NotInheritable Class ArrayEx
        Private Sub New()
        End Sub

        ''' <summary>
        ''' count elements of source from index start on.
        ''' </summary>
        Public Shared Function GetSubset(Of T)(source As T(), start As Integer, count As Integer) As T()
            Dim result(count - 1) As T
            Array.Copy(source, start, result, 0, count)
            Return result
        End Function

        ''' <summary>
        ''' Each element in the given format, joined by separator.
        ''' </summary>
        Public Shared Function AsString(Of T As IFormattable)(source As T(), format As String, separator As String) As String
            Return String.Join(separator, source.Select(Function(item) item.ToString(format, Nothing)))
        End Function
    End Class

End Namespace
