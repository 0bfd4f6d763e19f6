' Stand-in for the maker's NorthernApex.RFID.EPCglobal.TDS library, which no registry serves. It
' holds only the members that the project calls. The PC word and the raw URI follow the EPC Tag
' Data Standard; the factory finds the EPCEncoding classes of the loaded assemblies itself.
Imports System.Reflection

Namespace NorthernApex.RFID.EPCglobal.TDS

    ''' <summary>
    ''' A Gen2 EPC memory: the PC word and the EPC words.
    ''' </summary>
    Public Class EPCEncoding
        Private ReadOnly mPC As UShort
        Private ReadOnly mData As UShort()

        Protected Sub New()
        End Sub

        Public Sub New(pc As UShort, data As UShort())
            mPC = pc
            mData = CType(data.Clone(), UShort())
        End Sub

        Public Overridable ReadOnly Property ProtocolControl As UShort
            Get
                Return mPC
            End Get
        End Property

        Public Overridable Function GetEPCData() As UShort()
            Return CType(mData.Clone(), UShort())
        End Function
    End Class

    ''' <summary>
    ''' Gen2 PC word, most significant bit first: EPC length in words (5 bits), UMI, XPC, the
    ''' numbering system toggle, then eight bits that hold the AFI when the toggle is set.
    ''' </summary>
    Public NotInheritable Class Functions
        Private Sub New()
        End Sub

        Public Shared Function WordsForNumBits(numBits As Integer) As Integer
            Return (numBits + 15) \ 16
        End Function

        Public Shared Function EncodeProtocolControl(numWords As Integer, toggle As Boolean, afi As Byte) As UShort
            Return CUShort((numWords And &H1F) << 11 Or If(toggle, &H100, 0) Or afi)
        End Function

        Public Shared Function GetNumWordsFromPC(pc As UShort) As Integer
            Return pc >> 11
        End Function

        Public Shared Function GetNSIToggleBitFromPC(pc As UShort) As Boolean
            Return (pc And &H100) <> 0
        End Function

        Public Shared Function GetAFIFromPC(pc As UShort) As Byte
            Return CByte(pc And &HFF)
        End Function
    End Class

    Public NotInheritable Class EPCEncodingFactory
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Hex of the PC word followed by the EPC words; the PC must give the number of words.
        ''' </summary>
        Public Shared Function TryParseHex(hex As String, ByRef result As EPCEncoding) As Boolean
            result = Nothing
            hex = If(hex, "").Trim()
            If hex.Length < 4 OrElse hex.Length Mod 4 <> 0 Then Return False
            Dim words(hex.Length \ 4 - 1) As UShort
            For i As Integer = 0 To words.Length - 1
                If Not UShort.TryParse(hex.Substring(i * 4, 4), Globalization.NumberStyles.AllowHexSpecifier, Nothing, words(i)) Then Return False
            Next
            Dim data(words.Length - 2) As UShort
            Array.Copy(words, 1, data, 0, data.Length)
            If Functions.GetNumWordsFromPC(words(0)) <> data.Length Then Return False
            result = Create(words(0), data)
            Return True
        End Function

        ''' <summary>
        ''' urn:epc:raw:Length.xHex, or urn:epc:raw:Length.xAFI.xHex when the toggle bit is set.
        ''' </summary>
        Public Shared Function TryParseRawUri(uri As String, ByRef result As EPCEncoding) As Boolean
            result = Nothing
            Dim m = Text.RegularExpressions.Regex.Match(If(uri, ""), "^urn:epc:raw:([0-9]{1,3})(\.x([0-9A-Fa-f]{2}))?\.x([0-9A-Fa-f]+)$")
            If Not m.Success Then Return False
            Dim numWords As Integer = Functions.WordsForNumBits(CInt(m.Groups(1).Value))
            Dim hex As String = m.Groups(4).Value
            If numWords = 0 OrElse numWords > 31 OrElse hex.Length <> (CInt(m.Groups(1).Value) + 3) \ 4 Then Return False
            Dim afi As Byte = If(m.Groups(3).Success, Convert.ToByte(m.Groups(3).Value, 16), CByte(0))
            Dim pc As UShort = Functions.EncodeProtocolControl(numWords, m.Groups(3).Success, afi)
            Return TryParseHex(pc.ToString("X4") & hex.PadRight(numWords * 4, "0"c), result)
        End Function

        ''' <summary>
        ''' The first EPCEncoding class of the loaded assemblies whose (PC, EPC words) constructor
        ''' accepts the data, else a plain EPCEncoding.
        ''' </summary>
        Private Shared Function Create(pc As UShort, data As UShort()) As EPCEncoding
            For Each asm As Assembly In AppDomain.CurrentDomain.GetAssemblies()
                Dim types As Type()
                Try
                    types = asm.GetTypes()
                Catch ex As ReflectionTypeLoadException
                    types = ex.Types
                End Try
                For Each t As Type In types
                    If t Is Nothing OrElse t.IsAbstract OrElse Not t.IsSubclassOf(GetType(EPCEncoding)) Then Continue For
                    Dim ctor = t.GetConstructor(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic, Nothing, New Type() {GetType(UShort), GetType(UShort())}, Nothing)
                    If ctor Is Nothing Then Continue For
                    Try
                        Return CType(ctor.Invoke(New Object() {pc, data}), EPCEncoding)
                    Catch ex As TargetInvocationException
                        ' This class does not take the data; try the next.
                    End Try
                Next
            Next
            Return New EPCEncoding(pc, data)
        End Function
    End Class

    Public NotInheritable Class EPCMemory
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Orders by PC word, then EPC words, then length; Nothing comes first.
        ''' </summary>
        Public Shared Function Compare(v1 As EPCEncoding, v2 As EPCEncoding) As Integer
            If v1 Is Nothing OrElse v2 Is Nothing Then Return If(v1 Is Nothing, 0, 1) - If(v2 Is Nothing, 0, 1)
            Dim result As Integer = v1.ProtocolControl.CompareTo(v2.ProtocolControl)
            Dim d1 = v1.GetEPCData(), d2 = v2.GetEPCData()
            For i As Integer = 0 To Math.Min(d1.Length, d2.Length) - 1
                If result <> 0 Then Exit For
                result = d1(i).CompareTo(d2(i))
            Next
            Return If(result <> 0, result, d1.Length.CompareTo(d2.Length))
        End Function
    End Class

    Public Class EPCFieldOutOfRangeException
        Inherits Exception

        Public Sub New(scheme As String, field As String, value As Object, min As Object, max As Object)
            MyBase.New(String.Format("{0} field {1}: {2} is outside {3} to {4}", scheme, field, value, min, max))
        End Sub
    End Class

    Public Class EPCFieldInvalidException
        Inherits Exception

        Public Sub New(scheme As String, field As String, value As Object, Optional reason As String = "Invalid value")
            MyBase.New(String.Format("{0} field {1}: {2} ({3})", scheme, field, value, reason))
        End Sub
    End Class

    Public Class EPCUriInvalidException
        Inherits Exception

        Public Sub New(scheme As String, uri As String)
            MyBase.New(String.Format("Not a valid {0} URI: {1}", scheme, uri))
        End Sub
    End Class

End Namespace
