Imports DrabeVia.DorreLio.TagStructure

''' <summary>
''' Decodes each tag on the command line, given as EPC hex (PC word first), raw URI or tag URI.
''' </summary>
Module Program
    Sub Main(args As String())
        For Each arg As String In args
            Dim tag As DorreLio128 = Decode(arg)
            If tag Is Nothing Then
                Console.WriteLine("{0}: not a DorreLio-128 tag", arg)
            Else
                Console.WriteLine("{0}: {1} serial {2}", arg, tag.GetEncodingString(), tag.UniqueID)
            End If
        Next
    End Sub

    Private Function Decode(text As String) As DorreLio128
        Dim tag As DorreLio128 = Nothing
        Try
            If DorreLio128.TryParseTagEncodingURI(text, tag) Then Return tag
            tag = If(DorreLio128.TryConvertRawURItoDorreLio128(text), DorreLio128.TryConvertTagHexToDorreLio128(text))
            Return If(tag IsNot Nothing AndAlso tag.IsValid(), tag, Nothing)
        Catch ex As Exception
            ' An AFI outside 0x08 to 0x0A, or a field that does not decode.
            Return Nothing
        End Try
    End Function
End Module
