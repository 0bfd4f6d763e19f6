Imports NorthernApex.RFID.EPCglobal.TDS

Namespace NApex
''' <summary>
''' Base of the NApex tag layouts: the PC word and the EPC words, read and written as fields by
''' bit number. Bit numBits - 1 is the top bit of the first EPC word, bit 0 the last bit.
''' </summary>
<CLSCompliant(False)>
Public MustInherit Class NApexTag : Inherits EPCEncoding

    ''' <summary>
    ''' Field names that the range exceptions carry, by slot.
    ''' </summary>
    Protected Shared ReadOnly EPCFields As String() = {Nothing, Nothing, Nothing, Nothing,
        "TagType", "Reserved_1", "ColorCode", "StyleCode", "HeightIN", "Height32nd", "WidthIN", "Width32nd", "JobPrefix",
        Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing,
        "JobSuffix1", "JobSuffix2", "AssemblyPrefix", "AssemblySuffix", "Component"}

    Protected mProtocolControl As UShort
    Private mNumBits As Integer
    Private mEPCData As UShort()

    Protected MustOverride ReadOnly Property _EncodingScheme As String
    Protected MustOverride ReadOnly Property _UriTagType As String
    Public MustOverride Function GetEncodingString() As String

    ''' <summary>
    ''' Throws ArgumentException when the EPC words do not hold exactly numBits.
    ''' </summary>
    Protected Sub InitNApexTag(numBits As Integer, pc As UShort, epcData As UShort())
        If epcData Is Nothing OrElse epcData.Length <> Functions.WordsForNumBits(numBits) Then
            Throw New ArgumentException(String.Format("{0} needs {1} EPC bits", _EncodingScheme, numBits), "epcData")
        End If
        mNumBits = numBits
        mProtocolControl = pc
        mEPCData = CType(epcData.Clone(), UShort())
    End Sub

    Public Overrides ReadOnly Property ProtocolControl As UShort
        Get
            Return mProtocolControl
        End Get
    End Property

    Public Overrides Function GetEPCData() As UShort()
        Return CType(mEPCData.Clone(), UShort())
    End Function

    Public ReadOnly Property AFI As Byte
        Get
            Return Functions.GetAFIFromPC(mProtocolControl)
        End Get
    End Property

    Private Function GetBits(highBit As Integer, lowBit As Integer) As ULong
        Dim value As ULong = 0
        For bit As Integer = highBit To lowBit Step -1
            Dim pos As Integer = mNumBits - 1 - bit
            value = value << 1 Or CULng((mEPCData(pos \ 16) >> (15 - pos Mod 16)) And 1)
        Next
        Return value
    End Function

    Private Sub SetBits(highBit As Integer, lowBit As Integer, value As ULong)
        For bit As Integer = lowBit To highBit
            Dim pos As Integer = mNumBits - 1 - bit
            Dim mask As UShort = CUShort(1 << (15 - pos Mod 16))
            mEPCData(pos \ 16) = If((value And 1UL) = 1UL, mEPCData(pos \ 16) Or mask, mEPCData(pos \ 16) And Not mask)
            value >>= 1
        Next
    End Sub

    Protected Function IsEPCFieldInRange(name As String, highBit As Integer, lowBit As Integer, min As ULong, max As ULong) As Boolean
        Dim value As ULong = GetBits(highBit, lowBit)
        Return min <= value AndAlso value <= max
    End Function

    Protected Function GetEPCField(name As String, highBit As Integer, lowBit As Integer, min As ULong, max As ULong) As ULong
        Dim value As ULong = GetBits(highBit, lowBit)
        If value < min OrElse max < value Then Throw New EPCFieldOutOfRangeException(_EncodingScheme, name, value, min, max)
        Return value
    End Function

    Protected Sub SetEPCField(name As String, highBit As Integer, lowBit As Integer, min As ULong, max As ULong, value As ULong)
        If value < min OrElse max < value Then Throw New EPCFieldOutOfRangeException(_EncodingScheme, name, value, min, max)
        SetBits(highBit, lowBit, value)
    End Sub

    ''' <summary>
    ''' Hands the field to decoder as bytes of bitsPerByte bits each, first byte from the top.
    ''' </summary>
    Protected Function GetEPCField(name As String, highBit As Integer, lowBit As Integer, bitsPerByte As Integer, decoder As Func(Of Byte(), String)) As String
        Dim bytes((highBit - lowBit + 1) \ bitsPerByte - 1) As Byte
        For i As Integer = 0 To bytes.Length - 1
            bytes(i) = CByte(GetBits(highBit - i * bitsPerByte, highBit - (i + 1) * bitsPerByte + 1))
        Next
        Return decoder(bytes)
    End Function

    ''' <summary>
    ''' Writes the bytes from encoder from the top of the field down and clears the rest.
    ''' </summary>
    Protected Sub SetEPCField(name As String, highBit As Integer, lowBit As Integer, bitsPerByte As Integer, encoder As Func(Of String, Byte()), value As String)
        Dim bytes As Byte() = encoder(value)
        If bytes.Length * bitsPerByte > highBit - lowBit + 1 Then
            Throw New EPCFieldOutOfRangeException(_EncodingScheme, name, value, 0, (highBit - lowBit + 1) \ bitsPerByte)
        End If
        SetBits(highBit, lowBit, 0)
        For i As Integer = 0 To bytes.Length - 1
            SetBits(highBit - i * bitsPerByte, highBit - (i + 1) * bitsPerByte + 1, bytes(i))
        Next
    End Sub

End Class
End Namespace
