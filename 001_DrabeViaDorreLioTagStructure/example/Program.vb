Imports DrabeVia.DorreLio.TagStructure

''' <summary>
''' Decodes each tag on the command line, given as EPC hex (PC word first), raw URI or tag URI.
''' </summary>
Module Program
    Sub Main(args As String())
        For Each arg As String In args
            Dim tag As DorreLio128 = Nothing
            If Not DorreLio128.TryParseTagEncodingURI(arg, tag) Then
                tag = DorreLio128.TryConvertRawURItoDorreLio128(arg)
            End If
            If tag Is Nothing Then
                Try
                    tag = DorreLio128.TryConvertTagHexToDorreLio128(arg)
                Catch ex As ArgumentException
                End Try
            End If
            If tag Is Nothing Then
                Console.WriteLine("{0}: not a DorreLio-128 tag", arg)
            Else
                Console.WriteLine("{0}: {1} serial {2}", arg, tag.GetEncodingString(), tag.UniqueID)
            End If
        Next
    End Sub
End Module
