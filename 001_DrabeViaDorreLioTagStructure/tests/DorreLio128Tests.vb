Imports DrabeVia.DorreLio.TagStructure
Imports NorthernApex.RFID.EPCglobal.TDS
Imports Xunit

Public Class DorreLio128Tests
    ' Type 1, colour 12, style 5, 34 8/32 by 18 0/32, job 42-B7, assembly 3A, component 15, AFI 0x08.
    Private Const Epc As String = "1000605089009000054841C03410000F"
    ''' <summary>
    ''' The PC word 0x4108 comes first, then the 32 hex digits of the EPC; FilterValueAfiAndGen2PC
    ''' shows that the low byte of that word is the AFI, here 0x08.
    ''' </summary>
    Private Const Hex As String = "4108" & Epc
    ''' <summary>
    ''' The fields follow the order of the comment above: filter 0, type 1, colour 12, style 5,
    ''' height 034 and 8, width 018 and 0, job 42, B, 7, assembly 003 and A, component 000015;
    ''' height, width, assembly and component are zero-padded.
    ''' </summary>
    Private Const TagUri As String = "urn:napex:tag:dorrelio-128:0.1.12.5.034.8.018.0.42.B.7.003.A.000015"

    ''' <summary>
    ''' The defaults rebuild the fields of Epc, so a tag from here compares equal to the decoded
    ''' constant.
    ''' </summary>
    Private Shared Function NewTag(Optional component As UInteger = 15, Optional jobSuffix1 As String = "B") As DorreLio128
        Return New DorreLio128(DorreLio128.FilterValues.SingleItem, 1, 12, 5, 34, 8, 18, 0, 42, jobSuffix1, 7, 3, "A", component)
    End Function

    <Fact>
    Public Sub DecodesHexTagDataAndRawUri()
        Dim fromHex = DorreLio128.TryConvertTagHexToDorreLio128(Hex)
        Assert.Equal("42B73A15", fromHex.UniqueID)
        Dim words = fromHex.GetEPCData()
        Dim withPC = New UShort() {&H4108US}.Concat(words).ToArray()
        Assert.Equal("42B73A15", DorreLio128.TryConvertTagDataToDorreLio128(withPC).UniqueID)
        Assert.Equal("42B73A15", DorreLio128.TryConvertTagDataToDorreLio128(&H4108US, words).UniqueID)
        Assert.Equal("42B73A15", DorreLio128.TryConvertRawURItoDorreLio128("urn:epc:raw:128.x08.x" & Epc).UniqueID)
        ' A SingleItem tag built field by field compares equal to the hex decode with AFI 0x08.
        Assert.Equal(0, fromHex.CompareTo(NewTag()))
    End Sub

    <Fact>
    Public Sub DecodingRefusesOtherData()
        ' A non-hex digit gives Nothing rather than an exception.
        Assert.Null(DorreLio128.TryConvertTagHexToDorreLio128("41G8" & Epc))
        Assert.Null(DorreLio128.TryConvertTagHexToDorreLio128(""))
        ' An AFI of 0x0B is outside 0x08 to 0x0A, and the Try method throws instead of returning
        ' Nothing.
        Assert.Throws(Of ArgumentException)(Function() DorreLio128.TryConvertTagHexToDorreLio128("410B" & Epc))
        ' A 96-bit EPC stays a plain encoding.
        Assert.Null(DorreLio128.TryConvertRawURItoDorreLio128("urn:epc:raw:96.x08.x0123456789ABCDEF01234567"))
        ' Six words hold 96 bits, but 128 bits need eight.
        Assert.Null(DorreLio128.TryConvertTagDataToDorreLio128(&H4108US, New UShort(5) {}))
        ' Component 0 is out of range, so the hex path gives no tag.
        Assert.Null(DorreLio128.TryConvertTagHexToDorreLio128(Hex.Substring(0, 31) & "0"))
    End Sub

    <Fact>
    Public Sub ParsesFullAndShortTagUri()
        ' Round trip: the PC for filter 0 followed by the EPC words of the parsed URI gives Hex
        ' back exactly.
        Assert.Equal(Hex, DorreLio128.FilterValueToGen2PC(0).ToString("X4") & String.Concat(DorreLio128.ParseTagEncodingURI(TagUri).GetEPCData().Select(Function(w) w.ToString("X4"))))
        Dim tag As DorreLio128 = Nothing
        ' The short form has no "urn:napex:tag:" prefix, and every field is at its highest
        ' accepted value.
        Assert.True(DorreLio128.TryParseTagEncodingURI("dorrelio-128:2.3.1023.127.999.31.999.31.131071.Z.127.999.Z.999999", tag))
        Assert.Equal("Pallet.3131071-Z127.999.Z.999999", tag.GetEncodingString())
    End Sub

    ''' <summary>
    ''' These are, in order, a height without three digits, a lower-case job suffix letter and an
    ''' empty field.
    ''' </summary>
    <Theory>
    <InlineData("urn:napex:tag:dorrelio-128:0.1.12.5.34.8.018.0.42.B.7.003.A.000015")>
    <InlineData("urn:napex:tag:dorrelio-128:0.1.12.5.034.8.018.0.42.b.7.003.A.000015")>
    <InlineData("urn:napex:tag:dorrelio-128:0.1.12.5.034.8.018.0.42.B..7.003.A.000015")>
    Public Sub MalformedUriIsRefused(uri As String)
        Assert.Throws(Of EPCUriInvalidException)(Function() DorreLio128.ParseTagEncodingURI(uri))
        Dim tag As DorreLio128 = Nothing
        Assert.False(DorreLio128.TryParseTagEncodingURI(uri, tag))
        Assert.Null(tag)
    End Sub

    <Fact>
    Public Sub FieldsAndTheirStrings()
        Dim tag = NewTag()
        ' The job prefix is padded to four digits, and UniqueData puts the tag type 1 in front of
        ' it.
        Assert.Equal("0042-B7", tag.JobNbr)
        Assert.Equal("10042-B7.3.A.15", tag.UniqueData)
        Assert.Equal("SingleItem.10042-B7.3.A.15", tag.GetEncodingString())
        Assert.Equal("10042-B7.3.A.15", tag.GetDisplayString())
        ' An empty job suffix letter shows as "0" in both JobNbr and UniqueID.
        tag.JobSuffix1 = ""
        Assert.Equal("0042-07", tag.JobNbr)
        Assert.Equal("42073A15", tag.UniqueID)
        tag.JobNbr = "0077-C12"
        Assert.Equal(New Object() {77UI, "C", 12US}, New Object() {tag.JobPrefix, tag.JobSuffix1, tag.JobSuffix2})
        ' A job number without a letter keeps the suffix letter that was already set, here C.
        tag.JobNbr = "0078-9"
        Assert.Equal("0078-C9", tag.JobNbr)
        ' Setting two fields to their maximum leaves the neighbouring fields unchanged, which
        ' checks that the bit fields do not overlap.
        tag.ColorCode = 1023
        tag.Width32nd = 31
        Assert.Equal(New Object() {1023US, 31US, 5US, 34US}, New Object() {tag.ColorCode, tag.Width32nd, tag.StyleCode, tag.HeightIN})
    End Sub

    <Fact>
    Public Sub FieldsRefuseValuesOutOfRange()
        Dim tag = NewTag()
        Assert.Throws(Of EPCFieldOutOfRangeException)(Sub() tag.Component = 1000000UI)
        Assert.Throws(Of EPCFieldOutOfRangeException)(Sub() tag.JobSuffix2 = 0US)
        Assert.Throws(Of EPCFieldOutOfRangeException)(Sub() tag.AssemblyPrefix = 1000US)
        ' Tag type 0 is refused, as are Reserved_1 values other than 0.
        Assert.Throws(Of EPCFieldOutOfRangeException)(Sub() tag.TagType = 0S)
        Assert.Throws(Of EPCFieldOutOfRangeException)(Sub() tag.Reserved_1 = 1US)
        ' A letter that is too long is out of range, but a lower-case one is invalid, so two kinds
        ' of exception are raised.
        Assert.Throws(Of EPCFieldOutOfRangeException)(Sub() tag.JobSuffix1 = "AB")
        Assert.Throws(Of EPCFieldInvalidException)(Sub() tag.AssemblySuffix = "a")
        Assert.Throws(Of EPCFieldOutOfRangeException)(Function() NewTag(component:=0))
        ' A job number without the dash fails with an ArgumentOutOfRangeException, not an EPC
        ' exception.
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() tag.JobNbr = "0042B7")
        ' None of the refused sets changed the tag.
        Assert.Equal("42B73A15", tag.UniqueID)
    End Sub

    <Fact>
    Public Sub Validates()
        Dim tag = NewTag()
        Assert.True(tag.IsValid())
        ' Height 34, width 18, assembly 3 and component 15 meet the fixed-digit URI patterns once padded.
        Assert.True(tag.isTagValid(tag))
        Assert.True(tag.isTagValid(DorreLio128.ParseTagEncodingURI("dorrelio-128:2.3.1023.127.999.31.999.31.131071.Z.127.999.Z.999999")))
        Assert.True(tag.IsAssemblySuffixValid("Q"))
        Assert.False(tag.IsAssemblySuffixValid(""))
        ' Nothing passes as an assembly suffix, but an empty string does not.
        Assert.True(tag.IsAssemblySuffixValid(Nothing))
        Assert.True(tag.IsJobSuffix1Valid(""))
        Assert.False(tag.IsJobSuffix1Valid("7"))
        ' Through the raw URI, component 0 still gives a tag, unlike the hex path; only IsValid
        ' rejects it.
        Dim noComponent = DorreLio128.TryConvertRawURItoDorreLio128("urn:epc:raw:128.x08.x" & Epc.Substring(0, 31) & "0")
        Assert.False(noComponent.IsValid())
        ' The argument's assembly suffix is checked, not that of the tag doing the checking.
        Dim noAssemblySuffix = DorreLio128.TryConvertRawURItoDorreLio128("urn:epc:raw:128.x08.x1000605089009000054841C03000000F")
        Assert.True(noAssemblySuffix.isTagValid(tag))
    End Sub

    <Fact>
    Public Sub OrdersAndCompares()
        Dim a = NewTag(15), b = NewTag(16)
        Assert.True(a.CompareTo(b) < 0)
        Assert.True(b.CompareTo(CObj(a)) > 0)
        ' Any object that is not a tag sorts below a tag.
        Assert.True(a.CompareTo(CObj("text")) > 0)
        Assert.True(a.Equals(NewTag(15)))
        Assert.False(a.Equals(b))
        Assert.Equal(0, DorreLio128.Compare(Nothing, Nothing))
        b.Component = 15
        b.FilterValue = DorreLio128.FilterValues.Grouping
        ' Equal fields with a different filter value are not equal.
        Assert.False(a.Equals(b))
    End Sub

    <Fact>
    Public Sub FilterValueAfiAndGen2PC()
        Dim tag = NewTag()
        tag.FilterValue = DorreLio128.FilterValues.Pallet
        Assert.Equal(DorreLio128.FilterValues.Pallet, tag.FilterValue)
        ' Pallet writes AFI 0x0A into the low byte of the PC word and keeps 0x41 in the high byte.
        Assert.Equal(&H410AUS, tag.ProtocolControl)
        Assert.Equal(&HAUS, CUShort(DorreLio128.FilterValueToAFI(DorreLio128.FilterValues.Pallet)))
        Assert.Equal(DorreLio128.FilterValues.Grouping, DorreLio128.AFIToFilterValue(&H9))
        Assert.Equal(DorreLio128.FilterValues.Grouping, DorreLio128.Gen2PCToFilterValue(&H4109US))
        Assert.True(DorreLio128.IsValidGen2PC(&H4108US))
        ' Changing the high byte, to 0x31 or 0x40, makes the PC invalid.
        Assert.False(DorreLio128.IsValidGen2PC(&H3108US))
        Assert.False(DorreLio128.IsValidGen2PC(&H4008US))
        Assert.Throws(Of EPCFieldOutOfRangeException)(Sub() tag.FilterValue = CType(8, DorreLio128.FilterValues))
    End Sub
End Class
