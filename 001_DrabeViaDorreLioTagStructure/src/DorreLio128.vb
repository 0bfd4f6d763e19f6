' Represents a 128-bit tag encoding built on NApexTag. Each field property reads or writes one bit
' range of the EPC words through GetEPCField and SetEPCField. The filter value is kept outside the
' EPC, in the AFI bits of the Gen2 protocol control word. Tags are produced from PC and EPC words,
' from hex text or raw URIs through EPCEncodingFactory, or from a tag URI whose dot-separated
' fields are matched by regular expressions and passed to the field constructor. That constructor
' first builds a zeroed tag through the protected constructor, which accepts AFIs 0x08 to 0x0A
' only, and then assigns every field through its setter. JobNbr, UniqueID and UniqueData are
' rebuilt from the decoded bits on every read, and IsValid and isTagValid recheck stored values
' against the numeric ranges and the URI patterns respectively.
Imports System.Text
Imports DrabeVia.DorreLio.TagStructure.NApex
Imports System.Text.RegularExpressions
Imports NorthernApex.Utility
Imports NorthernApex.Logger
Imports NorthernApex.RFID.EPCglobal.TDS
Imports NorthernApex.RFID.EPCglobal.TDS.EPCEncoding

''' <summary>
''' The public members use unsigned types such as UShort, UInteger and ULong, which fall outside the
''' CLS, so the class is marked non-compliant.
''' </summary>
<CLSCompliant(False)>
Public Class DorreLio128 : Inherits NApexTag : Implements IComparable(Of DorreLio128), IEquatable(Of DorreLio128)


''' <summary>
''' 128 bits is eight 16-bit words. The converters require exactly eight EPC words, or nine when the
''' PC is the first element of a single array.
''' </summary>
Public Const NumBits As Integer = 128
   Public Const EncodingScheme As String = "DorreLio-128"
   Public Const UriTagType As String = "dorrelio-128"
 ''' <summary>
 ''' UriRegexPatternTag matches this prefix case-insensitively, so for example
 ''' "URN:NAPEX:TAG:DorreLio-128:" is also accepted.
 ''' </summary>
 Public Const UriRegexPatternPrefix As String = "urn:napex:tag:dorrelio-128:"

 ' Regular expressions for partial validation of specific fields.

 Private Const Filter_Value_Pattern_RE As String = "^[0-3]$"


 ''' <summary>
 ''' Accepts 0 to 15, the whole 4-bit range of bits 127 to 124, while MinTagTypeValue is 1.
 ''' </summary>
 Private Const Tag_Type_Pattern_RE As String = "^(1[0-5]|[0-9])$"


 ''' <summary>
 ''' Accepts 0 to 1023, where 1023 is MaxColorCodeValue 0x3FF, the largest 10-bit value. Up to three
 ''' digits are allowed, so "005" passes and "0005" fails.
 ''' </summary>
 Private Const Color_Code_Pattern_RE As String = "^(10[0-1][0-9]|102[0-3]|[0-9]{3}|[0-9]{2}|[0-9])$"


 ''' <summary>
 ''' Accepts 0 to 127, which matches MaxStyleCodeValue 0x7F for the seven bits 106 to 100.
 ''' </summary>
 Private Const Style_Code_Pattern_RE As String = "^(12[0-7]|1[0-1][0-9]|[1-9][0-9]|[0-9])$"


 ''' <summary>
 ''' Exactly three digits are required, so the URI carries 36 inches as "036". The largest value,
 ''' 999, is MaxHeightINValue 0x3E7, even though the 10-bit field could hold 1023.
 ''' </summary>
 Private Const Height_IN_Pattern_RE As String = "^([0-9]{3})$"


 ''' <summary>
 ''' Accepts 0 to 31, the 5-bit range given by 0x1F.
 ''' </summary>
 Private Const Height_32nd_Pattern_RE As String = "^(3[0-1]|[1-2][0-9]|[0-9])$"


 Private Const Width_IN_Pattern_RE As String = "^([0-9]{3})$"


 Private Const Width_32nd_Pattern_RE As String = "^(3[0-1]|[1-2][0-9]|[0-9])$"


 ''' <summary>
 ''' Accepts 1 to 131071 with no leading zeros. 131071 is 0x1FFFF, the 17-bit maximum of bits 69 to
 ''' 53, and zero is rejected, matching MinJobPreValue.
 ''' </summary>
 Private Const Job_Prefix_Pattern_RE As String = "^(13107[0-1]|1310[0-6][0-9]|130[0-9]{3}|1[0-2][0-9]{4}|[1-9][0-9]{1,4}|[1-9]{1})$"


 ''' <summary>
 ''' A single uppercase letter. The body is matched after "(?-i)", so a lowercase "a" is refused.
 ''' </summary>
 Private Const Job_Suffix_1_Pattern_RE As String = "^([A-Z])$"


 ''' <summary>
 ''' Accepts 1 to 127, the 7-bit range of bits 44 to 38, with zero excluded.
 ''' </summary>
 Private Const Job_Suffix_2_Pattern_RE As String = "^(12[0-7]|1[0-1][0-9]|[1-9][0-9]|[1-9])$"


 Private Const Assembly_Prefix_Pattern_RE As String = "^([0-9]{3})$"


 Private Const Assembly_Suffix_Pattern_RE As String = "^([A-Z])$"


 ''' <summary>
 ''' Six zero-padded digits, so component 123 appears as "000123". Its upper end, 999999, is
 ''' MaxComponentValue 0xF423F.
 ''' </summary>
 Private Const Component_Pattern_RE As String = "^([0-9]{6})$"


 ' The field patterns are joined without their own ^ and $ anchors.
 Public Shared ReadOnly UriRegexPatternTagBody As String = (Filter_Value_Pattern_RE + "\." +  _
                                        Tag_Type_Pattern_RE + "\." +  _
                                        Color_Code_Pattern_RE + "\." +  _
                                        Style_Code_Pattern_RE + "\." +  _
                                        Height_IN_Pattern_RE + "\." +  _
                                        Height_32nd_Pattern_RE + "\." +  _
                                        Width_IN_Pattern_RE + "\." +  _
                                        Width_32nd_Pattern_RE + "\." +  _
                                        Job_Prefix_Pattern_RE + "\." +  _
                                        Job_Suffix_1_Pattern_RE + "\." +  _
                                        Job_Suffix_2_Pattern_RE + "\." +  _
                                        Assembly_Prefix_Pattern_RE + "\." +  _
                                        Assembly_Suffix_Pattern_RE + "\." +  _
                                        Component_Pattern_RE).Replace("^", "").Replace("$", "")
 ''' <summary>
 ''' The prefix is matched case-insensitively and the body case-sensitively. The body is stripped of
 ''' every ^ and $, and the field patterns use those characters only as anchors, so only this one
 ''' anchor pair remains. Example:
 ''' "urn:napex:tag:dorrelio-128:1.2.5.7.036.16.024.0.1234.A.5.012.B.000123".
 ''' </summary>
 Public Shared ReadOnly UriRegexPatternTag As String = "^(?i)" + UriRegexPatternPrefix + "(?-i)" + UriRegexPatternTagBody + "$"
  ''' <summary>
  ''' Matches the short form "dorrelio-128:1.2...." without "urn:napex:tag:", which
  ''' ParseTagEncodingURI then prepends.
  ''' </summary>
  Public Shared ReadOnly UriRegexPatternTagShort As String = "^(?i)" + UriTagType + ":(?-i)" + UriRegexPatternTagBody + "$"


 ''' <summary>
 ''' Filter value options (3 bits) LSB first
 ''' </summary>
Public Enum FilterValues As Byte
   SingleItem = &H0
   Grouping = &H1
   Pallet =  &H2
   ''' <summary>
   ''' Values 3 to 7 pass ValidateFilterValue, but their AFIs, 0x0B to 0x0F, are refused by the
   ''' protected constructor and by IsValidGen2PC.
   ''' </summary>
   _Reserved_3 = &H3
   _Reserved_4 = &H4
   _Reserved_5 = &H5
   _Reserved_6 = &H6
   _Reserved_7 = &H7
 End Enum

 ''' <summary>
 ''' These names label some numbers TagType can hold. The TagType property itself is a plain number,
 ''' so any value from 1 to 15 is written.
 ''' </summary>
 Public Enum Tag_Type As Byte
   Cabinet = &H1
   Shelves = &H2
   Doors = &H3
   Drawer = &H4
   Unknown = &HF
 End Enum

 Public Const MinFilterValue As Byte = &H0
 Public Const MaxFilterValue As Byte = &H7

 ''' <summary>
 ''' The getter decodes the filter from the AFI kept by the base class. The setter replaces
 ''' mProtocolControl as a whole, so the PC's word count and toggle are reset to what
 ''' FilterValueToGen2PC builds.
 ''' </summary>
 Public Property FilterValue() As FilterValues
     Get
         ' For example, an AFI of 0x0A has bit 0x08 cleared, giving 2, which is Pallet.
         Dim filter As FilterValues = AFIToFilterValue(AFI)
         ValidateFilterValue(filter)
         Return filter
     End Get
     Set(ByVal filterVal As FilterValues)
         ValidateFilterValue(filterVal)
         mProtocolControl = FilterValueToGen2PC(filterVal)
     End Set
 End Property
Public Const MinTagTypeValue As ULong = &H1
   Public Const MaxTagTypeValue As ULong = &HF
   Public Const MaxTagTypeLength As ULong = 2
   ''' <summary>
   ''' The fields tile bits 127 down to 0 with no gaps: TagType 127-124, Reserved_1 123-117,
   ''' ColorCode 116-107, StyleCode 106-100, HeightIN 99-90, Height32nd 89-85, WidthIN 84-75,
   ''' Width32nd 74-70, JobPrefix 69-53, JobSuffix1 52-45, JobSuffix2 44-38, AssemblyPrefix 37-28,
   ''' AssemblySuffix 27-20 and Component 19-0.
   ''' </summary>
   Public Property TagType As Short
       Get
         Return CUInt(GetEPCField(EPCFields(4), 127, 124, MinTagTypeValue, MaxTagTypeValue))
       End Get
       Set(value As Short)
         SetEPCField(EPCFields(4), 127, 124, MinTagTypeValue, MaxTagTypeValue, value)
       End Set
   End Property

''' <summary>
''' Covers the seven bits between TagType and ColorCode, and passes 0 as both the minimum and the
''' maximum.
''' </summary>
Public Property Reserved_1 As UShort
    Get
      Return CUInt(GetEPCField(EPCFields(5), 123, 117, 0, 0))
    End Get
    Set(value As UShort)
      SetEPCField(EPCFields(5), 123, 117, 0, 0, value)
    End Set
End Property

Public Const MinColorCodeValue As ULong = &H0
Public Const MaxColorCodeValue As ULong = &H3FF
Public Const MaxColorCodeLength As ULong = 4
Public Property ColorCode As UShort
    Get
      Return CUInt(GetEPCField(EPCFields(6), 116, 107, MinColorCodeValue, MaxColorCodeValue))
    End Get
    Set(value As UShort)
      SetEPCField(EPCFields(6), 116, 107, MinColorCodeValue, MaxColorCodeValue, value)
    End Set
End Property

Public Const MinStyleCodeValue As ULong = &H0
Public Const MaxStyleCodeValue As ULong = &H7F
Public Const MaxStyleCodeLength As ULong = 3
Property StyleCode As UShort
   Get
      Return CUInt(GetEPCField(EPCFields(7), 106, 100, MinStyleCodeValue, MaxStyleCodeValue))
   End Get
   Set(value As UShort)
      SetEPCField(EPCFields(7), 106, 100, MinStyleCodeValue, MaxStyleCodeValue, value)
   End Set
End Property

Public Const MinHeightINValue As ULong = &H0
Public Const MaxHeightINValue As ULong = &H3E7
Public Const MaxHeightINLength As ULong = 3
Property HeightIN As UShort
   Get
      Return CUInt(GetEPCField(EPCFields(8), 99, 90, MinHeightINValue, MaxHeightINValue))
   End Get
   Set(value As UShort)
      SetEPCField(EPCFields(8), 99, 90, MinHeightINValue, MaxHeightINValue, value)
   End Set
End Property

Public Const MinHeight32ndValue As ULong = &H0
Public Const MaxHeight32ndValue As ULong = &H1F
Public Const MaxHeight32ndLength As ULong = 2
Property Height32nd As UShort
   Get
      Return CUInt(GetEPCField(EPCFields(9), 89, 85, MinHeight32ndValue, MaxHeight32ndValue))
   End Get
   Set(value As UShort)
      SetEPCField(EPCFields(9), 89, 85, MinHeight32ndValue, MaxHeight32ndValue, value)
   End Set
End Property

Public Const MinWidthINValue As ULong = &H0
Public Const MaxWidthINValue As ULong = &H3E7
Public Const MaxWidthINLength As ULong = 3
Property WidthIN As UShort
   Get
      Return CUInt(GetEPCField(EPCFields(10), 84, 75, MinWidthINValue, MaxWidthINValue))
   End Get
   Set(value As UShort)
      SetEPCField(EPCFields(10), 84, 75, MinWidthINValue, MaxWidthINValue, value)
   End Set
End Property

Public Const MinWidth32ndValue As ULong = &H0
Public Const MaxWidth32ndValue As ULong = &H1F
Public Const MaxWidth32ndLength As ULong = 2
Property Width32nd As UShort
   Get
      Return CUInt(GetEPCField(EPCFields(11), 74, 70, MinWidth32ndValue, MaxWidth32ndValue))
   End Get
   Set(value As UShort)
      SetEPCField(EPCFields(11), 74, 70, MinWidth32ndValue, MaxWidth32ndValue, value)
   End Set
End Property

''' <summary>
''' With JobPrefix 42 and JobSuffix2 5, no letter gives "0042-05" and the letter "A" gives
''' "0042-A5". The suffix is padded to two digits only when there is no letter.
''' </summary>
Public Property JobNbr() As String
     Get
         Dim JobNumber As String
         If String.IsNullOrEmpty(JobSuffix1) Then
             JobNumber = JobPrefix.ToString().PadLeft(4, "0") & "-" & JobSuffix2.ToString().PadLeft(2, "0")
         Else
             JobNumber = JobPrefix.ToString().PadLeft(4, "0") & "-" & JobSuffix1.ToString() & JobSuffix2.ToString()
         End If
         Return JobNumber
     End Get
     Set(ByVal JobNumber As String)
         ' Splits at the first "-". For "0042-A5", dash_pos is 4, suffix is "A5" and JobPrefix
         ' becomes 42.
         Dim dash_pos, length As Integer
         ' If there is no "-", IndexOf returns -1 and Substring(0, -1) on the next lines throws
         ' ArgumentOutOfRangeException.
         dash_pos = JobNumber.IndexOf("-")
         length = JobNumber.Length()
         Dim suffix As String = JobNumber.Substring(dash_pos + 1, length - (dash_pos + 1))
         ' The text is converted implicitly to UInteger, so leading zeros are dropped and
         ' non-numeric text throws InvalidCastException.
         JobPrefix = JobNumber.Substring(0, dash_pos)
         ' For a numeric suffix such as "05", only JobSuffix2 is written, so any letter already
         ' stored in JobSuffix1 remains.
         If IsNumeric(suffix) Then
             JobSuffix2 = CType(suffix, Integer)
         Else
             JobSuffix1 = suffix.Substring(0, 1)
             ' For "A" alone, Substring(1) is empty and not numeric, so JobSuffix2 keeps its
             ' previous value.
             If IsNumeric(suffix.Substring(1)) Then
                 JobSuffix2 = CType(suffix.Substring(1), Integer)
             End If
         End If
     End Set
 End Property
 Public Const MinJobPreValue As ULong = &H1
Public Const MaxJobPreValue As ULong = &H1FFFF
Public Const MaxJobPreLength As ULong = 5
Property JobPrefix As UInteger
   Get
      Return CUInt(GetEPCField(EPCFields(12), 69, 53, MinJobPreValue, MaxJobPreValue))
   End Get
   Set(value As UInteger)
      SetEPCField(EPCFields(12), 69, 53, MinJobPreValue, MaxJobPreValue, value)
   End Set
End Property
''' <summary>
''' 0x41 and 0x5A are the character codes of "A" and "Z".
''' </summary>
Public Const MinJobSuf1Value As ULong = &H41
Public Const MaxJobSuf1Value As ULong = &H5A
Public Const MaxJobSuf1Length As ULong = 1
''' <summary>
''' Eight bits hold one character code, converted by DecodeJobSuffix1 and EncodeJobSuffix1. A zero
''' byte reads back as an empty string, meaning no letter.
''' </summary>
Property JobSuffix1 As String
   Get
      Return GetEPCField(EPCFields(24), 52, 45, 8, AddressOf DecodeJobSuffix1)
   End Get
   Set(value As String)
      SetEPCField(EPCFields(24), 52, 45, 8, AddressOf EncodeJobSuffix1, value)
   End Set
End Property

Public Const MinJobSuf2Value As ULong = &H1
Public Const MaxJobSuf2Value As ULong = &H7F
Public Const MaxJobSuf2Length As ULong = 3
Property JobSuffix2 As UShort
   Get
      Return CUInt(GetEPCField(EPCFields(25), 44, 38, MinJobSuf2Value, MaxJobSuf2Value))
   End Get
   Set(value As UShort)
      SetEPCField(EPCFields(25), 44, 38, MinJobSuf2Value, MaxJobSuf2Value, value)
   End Set
End Property

Public Const MinAsmblyPreValue As ULong = &H0
Public Const MaxAsmblyPreValue As ULong = &H3E7
Public Const MaxAsmblyPreLength As ULong = 3
Property AssemblyPrefix As UShort
   Get
      Return CUInt(GetEPCField(EPCFields(26), 37, 28, MinAsmblyPreValue, MaxAsmblyPreValue))
   End Get
   Set(value As UShort)
      SetEPCField(EPCFields(26), 37, 28, MinAsmblyPreValue, MaxAsmblyPreValue, value)
   End Set
End Property

''' <summary>
''' The character codes of "A" and "Z", compared byte by byte in DecodeAssemblySuffix.
''' </summary>
Public Const MinAsmblySufValue As Byte = &H41
Public Const MaxAsmblySufValue As Byte = &H5A
Public Const MaxAsmblySufLength As ULong = 1
''' <summary>
''' Unlike JobSuffix1, this field is mandatory: both delegates throw when there is no letter.
''' </summary>
Property AssemblySuffix As String
   Get
      Return GetEPCField(EPCFields(27), 27, 20, 8, AddressOf DecodeAssemblySuffix)
   End Get
   Set(value As String)
      SetEPCField(EPCFields(27), 27, 20, 8, AddressOf EncodeAssemblySuffix, value)
   End Set
End Property

Public Const MinComponentValue As ULong = &H1
Public Const MaxComponentValue As ULong = &HF423F
Public Const MaxcomponentLength As ULong = 6
Property Component As UInteger
   Get
      Return CUInt(GetEPCField(EPCFields(28), 19, 0, MinComponentValue, MaxComponentValue))
   End Get
   Set(value As UInteger)
      SetEPCField(EPCFields(28), 19, 0, MinComponentValue, MaxComponentValue, value)
   End Set
End Property

''' <summary>
''' Concatenates the fields with no separators. For JobPrefix 42, no letter, JobSuffix2 5,
''' AssemblyPrefix 12, AssemblySuffix "B" and Component 123, the result is "4205" &amp; "12" &amp;
''' "B" &amp; "123", giving "420512B123". With the letter "A", it is "42A512B123".
''' </summary>
Public ReadOnly Property UniqueID As String
     Get
         Dim JobPre As Integer = CUInt(GetEPCField(EPCFields(12), 69, 53, MinJobPreValue, MaxJobPreValue))
         Dim JobSuf1 As String = GetEPCField(EPCFields(24), 52, 45, 8, AddressOf DecodeJobSuffix1)
         ' JobSuffix2 is padded to two digits only in the no-letter branch, which matches the
         ' JobNbr getter.
         Dim JobSuf2 As Short = CUInt(GetEPCField(EPCFields(25), 44, 38, MinJobSuf2Value, MaxJobSuf2Value))
         Dim JobSuffix As String
         If String.IsNullOrEmpty(JobSuf1) Then
             JobSuffix = JobSuf2.ToString().PadLeft(2, "0")
         Else
             JobSuffix = JobSuf1 & JobSuf2.ToString()
         End If
         Dim AsmblyPre As Integer = CUInt(GetEPCField(EPCFields(26), 37, 28, MinAsmblyPreValue, MaxAsmblyPreValue))
         ' Decoding throws when the stored byte is not A to Z, so reading UniqueID fails for such
         ' a tag.
         Dim AsmblySuf As String = GetEPCField(EPCFields(27), 27, 20, 8, AddressOf DecodeAssemblySuffix)
         Dim Comp As Integer = CUInt(GetEPCField(EPCFields(28), 19, 0, MinComponentValue, MaxComponentValue))
         Return JobPre.ToString() & JobSuffix & AsmblyPre.ToString() & AsmblySuf & Comp.ToString()
     End Get
 End Property

''' <summary>
''' TagType is placed directly before JobNbr. For example, TagType 2 with the fields above gives
''' "20042-A5.12.B.123".
''' </summary>
Public ReadOnly Property UniqueData As String
     Get
         Return String.Format("{0}{1}.{2}.{3}.{4}", _
                     TagType.ToString, JobNbr, AssemblyPrefix.ToString, AssemblySuffix.ToString, Component.ToString)
     End Get
 End Property

Public Overrides Function GetEncodingString() As String
    ' String.Format writes the enum name, so a Grouping tag yields "Grouping.20042-A5.12.B.123".
    Return String.Format("{0}.{1}", FilterValue, UniqueData)
 End Function

Public Function GetDisplayString() As String
    Return String.Format("{0}", UniqueData)
End Function

 ''' <summary>
 ''' Any object that is not an NApexTag becomes Nothing through TryCast before being passed to
 ''' EPCMemory.Compare.
 ''' </summary>
 Public Overloads Function CompareTo(obj As Object) As Integer
     Return Compare(Me, TryCast(obj, NApexTag))
 End Function

 Public Overloads Function CompareTo(ByVal other As DorreLio128) As Integer Implements IComparable(Of DorreLio128).CompareTo
     Return Compare(Me, other)
 End Function

 ''' <summary>
 ''' Equality means a Compare result of 0, so Equals and CompareTo always agree.
 ''' </summary>
 Public Overloads Function Equals(other As DorreLio128) As Boolean Implements IEquatable(Of DorreLio128).Equals
     Return Compare(Me, other) = 0
 End Function

 ''' <summary>
 ''' Shadows the base Compare and hands both tags to EPCMemory.Compare, taking NApexTag so that
 ''' mixed tag types can be compared.
 ''' </summary>
 Public Shared Shadows Function Compare(v1 As NApexTag, v2 As NApexTag) As Integer
     Return EPCMemory.Compare(v1, v2)
 End Function
 ''' <summary>
 ''' Check EPC structure of all fields for validity
 ''' </summary>
 ''' <returns>Boolean</returns>
 Public Function IsValid() As Boolean
     ' Each check runs only while every earlier one has passed, so the first out-of-range field
     ' decides the result and the rest are never read.
     Dim ValidTag As Boolean
     ValidTag = True
     ValidTag = IsEPCFieldInRange(EPCFields(4), 127, 124, MinTagTypeValue, MaxTagTypeValue)
     If ValidTag Then ValidTag = IsEPCFieldInRange(EPCFields(6), 116, 107, MinColorCodeValue, MaxColorCodeValue)
     If ValidTag Then ValidTag = IsEPCFieldInRange(EPCFields(7), 106, 100, MinStyleCodeValue, MaxStyleCodeValue)
     If ValidTag Then ValidTag = IsEPCFieldInRange(EPCFields(8), 99, 90, MinHeightINValue, MaxHeightINValue)
     If ValidTag Then ValidTag = IsEPCFieldInRange(EPCFields(9), 89, 85, MinHeight32ndValue, MaxHeight32ndValue)
     If ValidTag Then ValidTag = IsEPCFieldInRange(EPCFields(10), 84, 75, MinWidthINValue, MaxWidthINValue)
     If ValidTag Then ValidTag = IsEPCFieldInRange(EPCFields(11), 74, 70, MinWidth32ndValue, MaxWidth32ndValue)

     If ValidTag Then ValidTag = IsEPCFieldInRange(EPCFields(12), 69, 53, MinJobPreValue, MaxJobPreValue)   ' Job_Prefix
     ' This field has no numeric range, so its byte is decoded to text and matched instead. A zero
     ' byte decodes to empty and is accepted.
     If ValidTag Then _
          ValidTag = IsJobSuffix1Valid(GetEPCField(EPCFields(24), 52, 45, 8, AddressOf DecodeJobSuffix1))    ' Job_Suffix_1
     If ValidTag Then ValidTag = IsEPCFieldInRange(EPCFields(25), 44, 38, MinJobSuf2Value, MaxJobSuf2Value) ' Job_Suffix_2
     If ValidTag Then ValidTag = IsEPCFieldInRange(EPCFields(26), 37, 28, MinAsmblyPreValue, MaxAsmblyPreValue) ' Assembly_Prefix
     If ValidTag Then _
          ValidTag = IsAssemblySuffixValid(GetEPCField(EPCFields(27), 27, 20, 8, AddressOf DecodeAssemblySuffix))  'Assembly_Suffix
     If ValidTag Then _
          ValidTag = IsEPCFieldInRange(EPCFields(28), 19, 0, MinComponentValue, MaxComponentValue)   ' Component

     Return ValidTag
 End Function

''' <summary>
''' Checks the tag passed in, not Me. Unlike IsValid, it accepts TagType 0, because the regex allows
''' 0 to 15.
''' </summary>
Public Function isTagValid(ByVal DorreLioTag As DorreLio128) As Boolean
     Dim ValidTag As Boolean
     ValidTag = True
   ' Values are checked as decimal text against the URI field patterns, padded with zeros
   ' where a pattern takes a fixed number of digits.
   ValidTag = Regex.IsMatch(DorreLioTag.TagType.ToString, Tag_Type_Pattern_RE) ' validate tag type
   If ValidTag Then
       ValidTag = Regex.IsMatch(DorreLioTag.ColorCode.ToString, Color_Code_Pattern_RE)  'validate Color code
   End If
   If ValidTag Then
       ValidTag = Regex.IsMatch(DorreLioTag.StyleCode.ToString, Style_Code_Pattern_RE) 'validate Style code
   End If

   If ValidTag Then
       ' A height of 36 is padded to "036" and passes, while 1000 stays "1000" and fails the
       ' three-digit pattern.
       ValidTag = Regex.IsMatch(DorreLioTag.HeightIN.ToString.PadLeft(MaxHeightINLength, "0"), Height_IN_Pattern_RE) 'validate Height in inches
   End If
   If ValidTag Then
       ValidTag = Regex.IsMatch(DorreLioTag.Height32nd.ToString, Height_32nd_Pattern_RE) 'validate Height in 32nds
   End If
   If ValidTag Then
       ValidTag = Regex.IsMatch(DorreLioTag.WidthIN.ToString.PadLeft(MaxWidthINLength, "0"), Width_IN_Pattern_RE) 'validate Width in inches
   End If
   If ValidTag Then
         ValidTag = Regex.IsMatch(DorreLioTag.Width32nd.ToString, Width_32nd_Pattern_RE) 'Width_32nd
     End If
     If ValidTag Then ValidTag = Regex.IsMatch(DorreLioTag.JobPrefix.ToString, Job_Prefix_Pattern_RE) 'Job_Prefix
     If ValidTag Then
         ' A tag with no JobSuffix1 letter is valid.
         If String.IsNullOrEmpty(DorreLioTag.JobSuffix1) Then
             ValidTag = True
         Else
         ValidTag = Regex.IsMatch(DorreLioTag.JobSuffix1.ToString, Job_Suffix_1_Pattern_RE)
         End If 'Job_Suffix_1
     End If

     If ValidTag Then
         ValidTag = Regex.IsMatch(DorreLioTag.JobSuffix2.ToString, Job_Suffix_2_Pattern_RE) 'Job_Suffix_2
     End If

     If ValidTag Then
         ValidTag = Regex.IsMatch(DorreLioTag.AssemblyPrefix.ToString.PadLeft(MaxAsmblyPreLength, "0"), Assembly_Prefix_Pattern_RE) 'Assembly_Prefix
     End If

     If ValidTag Then _
          ValidTag = IsAssemblySuffixValid(DorreLioTag.AssemblySuffix)

     ' Component 123 is padded to "000123" to fit the six-digit pattern.
     If ValidTag Then ValidTag = Regex.IsMatch(DorreLioTag.Component.ToString.PadLeft(MaxcomponentLength, "0"), Component_Pattern_RE) 'Component

     Return ValidTag
 End Function

 ''' <summary>
 ''' When matching throws, for example on Nothing, the exception is logged and the initial True is
 ''' returned.
 ''' </summary>
 Public Function IsAssemblySuffixValid(ByVal AssemblySuffix As String) As Boolean
     Dim ValidTag As Boolean
     ValidTag = True
     Try
         ValidTag = Regex.IsMatch(AssemblySuffix, Assembly_Suffix_Pattern_RE)
     Catch ex As Exception
         AppLogger.LogMsg(LogLevel.ERROR, "Exception: {0}", ex.Message & vbCrLf & ex.ToString())
     End Try
     Return ValidTag
 End Function

 ''' <summary>
 ''' Nothing or an empty string counts as valid without any matching, since no letter is allowed
 ''' here.
 ''' </summary>
 Public Function IsJobSuffix1Valid(ByVal JobSufx1 As String) As Boolean
     Dim ValidTag As Boolean
     ValidTag = True
     Try
         If Not String.IsNullOrEmpty(JobSufx1) Then
             ValidTag = Regex.IsMatch(JobSufx1, Job_Suffix_1_Pattern_RE)
         End If
     Catch ex As Exception
         AppLogger.LogMsg(LogLevel.ERROR, "Exception: {0}", ex.Message & vbCrLf & ex.ToString())
     End Try
     Return ValidTag
 End Function

''' <summary>
''' Expects nine words, the PC followed by the eight EPC words. Any other length, or Nothing,
''' returns Nothing.
''' </summary>
Public Shared Function TryConvertTagDataToDorreLio128(ByVal Data() As UShort) As DorreLio128
   If Data Is Nothing Then
      Return Nothing
   ElseIf Data.Length <> NumBits / 16 + 1 Then
      Return Nothing
   Else
      Dim PC As UShort = Data(0)
      Dim epcData() As UShort = ArrayEx.GetSubset(Data, 1, NumBits / 16)
      Return TryConvertTagDataToDorreLio128(PC, epcData)
   End If
End Function

''' <summary>
''' TryCast gives Nothing when the factory parses the words as a different encoding scheme.
''' </summary>
Public Shared Function TryConvertTagDataToDorreLio128(ByVal Gen2PC As UShort, ByVal EPCData() As UShort) As DorreLio128
   If EPCData Is Nothing Then
      Return Nothing
   ElseIf EPCData.Length <> DorreLio128.NumBits / 16 Then
      Return Nothing
   Else
      Return TryCast(DorreLio128.TryConvertTagDataToEPCEncoding(Gen2PC, EPCData), DorreLio128)
   End If
End Function

''' <summary>
''' Unlike the other converters, this one builds the tag with the constructor and requires IsValid.
''' An AFI the constructor refuses raises ArgumentException, which this method does not catch.
''' </summary>
Public Shared Function TryConvertTagHexToDorreLio128(ByVal HexString As String) As DorreLio128
   If String.IsNullOrEmpty(HexString) Then
      Return Nothing
   Else
      Dim tagEncoding As EPCEncoding = Nothing
      Dim tag As DorreLio128 = Nothing
      tagEncoding = DorreLio128.TryConvertTagHexToEPCEncoding(HexString)
      If tagEncoding IsNot Nothing Then
         tag = New DorreLio128(tagEncoding.ProtocolControl, tagEncoding.GetEPCData)
      End If
      If tag IsNot Nothing AndAlso tag.IsValid Then
         Return tag
      Else
         Return Nothing
      End If
   End If
End Function

Public Shared Function TryConvertRawURItoDorreLio128(ByVal RawURI As String) As DorreLio128
   If String.IsNullOrEmpty(RawURI) Then
      Return Nothing
   Else
      Return TryCast(DorreLio128.TryConvertRawURIToEPCEncoding(RawURI), DorreLio128)
   End If
End Function

''' <summary>
''' The Boolean returned by TryParseHex is not used. The result is whatever the factory left in
''' parsedEPC, which starts as Nothing, and any exception also yields Nothing.
''' </summary>
Public Shared Function TryConvertTagHexToEPCEncoding(ByVal TagHex As String) As EPCEncoding
   Try
         Dim parsedEPC As EPCEncoding = Nothing
         EPCEncodingFactory.TryParseHex(TagHex, parsedEPC)
         Return parsedEPC
     Catch ex As Exception
         Return Nothing
     End Try

 End Function

Public Shared Function TryConvertTagDataToEPCEncoding(ByVal Gen2PC As UShort, ByVal EPCData() As UShort) As EPCEncoding
   Try
      ' "x4" writes each word as four lowercase hex digits. PC 0x1234 followed by words 0xABCD and
      ' so on gives "1234abcd...", 36 digits for eight EPC words.
      Dim HexString As String = String.Concat(Gen2PC.ToString("x4"), "", ArrayEx.AsString(EPCData, "x4", ""))

         Dim parsedEPC As EPCEncoding = Nothing
         EPCEncodingFactory.TryParseHex(HexString, parsedEPC)
         Return parsedEPC
     Catch
         Return Nothing
     End Try
 End Function


 Public Shared Function TryConvertRawURIToEPCEncoding(ByVal RawURI As String) As EPCEncoding
 Try
         Dim parsedRawURI As EPCEncoding = Nothing
         EPCEncodingFactory.TryParseRawUri(RawURI, parsedRawURI)
         Return parsedRawURI
     Catch ex As Exception
         Return Nothing
     End Try
 End Function

''' <summary>
''' Accepts the full URI or the short form and returns the constructed tag. A mismatch throws
''' EPCUriInvalidException, and a field the constructor refuses throws that constructor's exception.
''' </summary>
Public Shared Function ParseTagEncodingURI(Uri As String) As DorreLio128
   If Regex.IsMatch(Uri, UriRegexPatternTagShort) Then
      Uri = "urn:napex:tag:" & Uri
   End If
   Dim uriMatch As Match = Regex.Match(Uri, UriRegexPatternTag)
   If uriMatch.Success Then
      ' "urn:napex:tag:dorrelio-128:body" splits into five parts, so index 4 is the dotted body.
      ' The body itself contains no colon.
      Dim splitUri() As String = Uri.Split(":"c)
      Dim partOfInterest As String = splitUri(4)
         Dim vals() As String = partOfInterest.Split("."c)

        ' The regex lets 3 through, but the constructor then throws ArgumentException because AFI
        ' 0x0B is not supported.
        Dim filterVal As FilterValues = CType(vals(0), Byte)

        Dim TagType As UShort = CType(vals(1), UInteger)
        Dim ColorCode As UShort = CType(vals(2), UInteger)
        Dim StyleCode As UShort = CType(vals(3), UInteger)
        Dim HeightIN As UShort = CType(vals(4), UInteger)
        Dim Height32nd As UShort = CType(vals(5), UInteger)
        Dim WidthIN As UShort = CType(vals(6), UInteger)
        Dim Width32nd As UInteger = CType(vals(7), UInteger)
        Dim JobPrefix As UInteger = CType(vals(8), UInteger)
        ' The letter fields stay as text and are encoded by their setters. The regex has already
        ' required one uppercase letter in each.
        Dim JobSuffix1 As String = vals(9)
        Dim JobSuffix2 As UShort = CType(vals(10), UInteger)
        Dim AssemblyPrefix As UShort = CType(vals(11), UInteger)
        Dim AssemblySuffix As String = vals(12)
        Dim Component As UInteger = CType(vals(13), UInteger)

         Try
           Return New DorreLio128(filterVal, TagType, ColorCode, StyleCode, HeightIN, Height32nd, WidthIN, Width32nd, _
           JobPrefix, JobSuffix1, JobSuffix2, AssemblyPrefix, AssemblySuffix, Component)
      Catch ex As Exception
         Throw ex
      End Try
   Else
      Throw New EPCUriInvalidException(EncodingScheme, Uri)
   End If

End Function

 ''' <summary>
 ''' Turns any exception from parsing into False, with Tag set to Nothing.
 ''' </summary>
 Public Shared Function TryParseTagEncodingURI(ByVal Str As String, ByRef Tag As DorreLio128) As Boolean
 Try
         Tag = ParseTagEncodingURI(Str)
         Return True
     Catch
         Tag = Nothing
         Return False
     End Try
 End Function

Public Shared Function FilterValueToAFI(ByVal FilterValue As FilterValues) As Byte
   ' Sets bit 0x08 on the filter value, so Grouping (1) gives AFI 0x09 and Pallet (2) gives 0x0A.
   Return &H8 Or CByte(FilterValue)
 End Function

Public Shared Function AFIToFilterValue(ByVal AFI As Byte) As FilterValues
   ' Clears only bit 0x08, so higher bits pass through. For example, 0x19 gives 0x11, which
   ' IsValidGen2PC then rejects.
   Return CType(AFI And Not &H8, FilterValues)
 End Function

Public Shared Function FilterValueToGen2PC(ByVal FilterValue As FilterValues) As UShort
   ' Builds a PC for the word count of 128 bits with the toggle set, so the AFI bits carry the
   ' filter-derived AFI.
   Return Functions.EncodeProtocolControl(Functions.WordsForNumBits(NumBits), True, FilterValueToAFI(FilterValue))
 End Function

Public Shared Function Gen2PCToFilterValue(ByVal Gen2PC As UShort) As FilterValues
   Return AFIToFilterValue(Functions.GetAFIFromPC(Gen2PC))
 End Function

''' <summary>
''' Examples: AFI 0x09 gives filter 1, which maps back to 0x09, so it passes. AFI 0x01 also gives 1,
''' but 0x09 differs from 0x01, so it fails. AFI 0x0B gives 3, which exceeds Pallet, so it fails.
''' </summary>
Public Shared Function IsValidGen2PC(ByVal Gen2PC As UShort) As Boolean
   If Functions.GetNumWordsFromPC(Gen2PC) <> Functions.WordsForNumBits(NumBits) Then
         Return False
     ElseIf Not Functions.GetNSIToggleBitFromPC(Gen2PC) Then
         Return False
     Else
        Dim afiValue As Byte = Functions.GetAFIFromPC(Gen2PC)
         Try
             ' Only the AFIs that the constructor accepts, 0x08 to 0x0A.
             If AFIToFilterValue(afiValue) > FilterValues.Pallet OrElse FilterValueToAFI(AFIToFilterValue(afiValue)) <> afiValue Then Return False
         Catch ex As Exception
             Return False
         End Try
         Return True
     End If
 End Function

Protected Overrides ReadOnly Property _EncodingScheme As String
   Get
      Return EncodingScheme
   End Get
End Property

Protected Overrides ReadOnly Property _UriTagType As String
   Get
      Return UriTagType
   End Get
End Property

 ''' <summary>
 ''' Compares as bytes. A value such as 8, produced by CType, throws EPCFieldOutOfRangeException
 ''' carrying the 0 to 7 bounds.
 ''' </summary>
 Protected Shared Sub ValidateFilterValue(ByVal FilterValue As FilterValues)
   If CByte(FilterValue) < MinFilterValue Or MaxFilterValue < CByte(FilterValue) Then
      Throw New EPCFieldOutOfRangeException(EncodingScheme, "FilterValue", FilterValue, MinFilterValue, MaxFilterValue)
     End If
 End Sub

''' <summary>
''' Nothing yields an empty string, meaning no letter. More than one byte throws. Byte 0x41 decodes
''' to "A", while 0x61 decodes to "a", which the pattern check then rejects with
''' EPCFieldInvalidException.
''' </summary>
Protected Shared Function DecodeJobSuffix1(ByVal EncodedJobSfx As Byte()) As String
     If EncodedJobSfx Is Nothing Then
         Return String.Empty
     End If
   If EncodedJobSfx.Length > 1 Then
     Throw New EPCFieldOutOfRangeException(EncodingScheme, "JobSuffix1", EncodedJobSfx, MinJobSuf1Value, MaxJobSuf1Value)
     Else
      Dim builder As String = String.Empty
         Try
         For Each ch As Byte In EncodedJobSfx
         ' A zero byte means no letter, so an empty string is returned and the pattern check is
         ' skipped.
         If ch = &H0 Then
            builder = String.Empty
         Else
            If ch >= MinJobSuf1Value OrElse ch <= MaxJobSuf1Value Then
                 builder = builder & ChrW(ch)
            End If
         End If
         Next
         Catch ex As Exception
         Throw New EPCFieldInvalidException(EncodingScheme, "JobSuffix1", EncodedJobSfx, "Invalid Job Suffix 1")
         End Try
         If Not String.IsNullOrEmpty(builder) Then
             If Not Regex.IsMatch(builder, Job_Suffix_1_Pattern_RE) Then
                 Throw New EPCFieldInvalidException(EncodingScheme, "JobSuffix1", EncodedJobSfx, "Pattern mismatch")
             End If
         End If
         Return builder

     End If
 End Function

''' <summary>
''' "A" encodes to the single byte 0x41, and an empty string gives an empty array. The argument must
''' not be Nothing, because Length is read first.
''' </summary>
Protected Shared Function EncodeJobSuffix1(ByVal JobSuffix1 As String) As Byte()
   If JobSuffix1.Length > 1 Then ' needs to encode to a single byte; that byte may = 0
      Throw New EPCFieldOutOfRangeException(EncodingScheme, "JobSuffix1", JobSuffix1, 0, MaxJobSuf1Length)
     End If
     If Not String.IsNullOrEmpty(JobSuffix1) Then
         If Not Regex.IsMatch(JobSuffix1, Job_Suffix_1_Pattern_RE) Then
             Throw New EPCFieldInvalidException(EncodingScheme, "ExpiryDate", Job_Suffix_1_Pattern_RE)
         End If
     End If
   Return Encoding.UTF8.GetBytes(JobSuffix1)
End Function


 ''' <summary>
 ''' Nothing, more than one byte, or a byte outside 0x41 to 0x5A all throw. A zero byte leaves the
 ''' builder empty, which fails the pattern, so a letter is required.
 ''' </summary>
 Protected Shared Function DecodeAssemblySuffix(ByVal EncodedAsmblySfx As Byte()) As String
     If EncodedAsmblySfx Is Nothing Then
         Throw New EPCFieldInvalidException(EncodingScheme, "AssemblySuffix", EncodedAsmblySfx, "AssemblySuffix field is blank")
     End If

     If EncodedAsmblySfx.Length > 1 Then
         Throw New EPCFieldOutOfRangeException(EncodingScheme, "AssemblySuffix", EncodedAsmblySfx, 1, EncodedAsmblySfx)

     Else
         Dim builder As String = String.Empty

         Try
             For Each ch As Byte In EncodedAsmblySfx
                 If ch >= MinAsmblySufValue AndAlso ch <= MaxAsmblySufValue Then
                     builder = builder & ChrW(ch)
                 End If
             Next
         Catch ex As Exception
             Throw New EPCFieldInvalidException(EncodingScheme, "AssemblySuffix", EncodedAsmblySfx, "Invalid Assembly Suffix")
         End Try
         If Not Regex.IsMatch(builder, Assembly_Suffix_Pattern_RE) Then
             Throw New EPCFieldInvalidException(EncodingScheme, "AssemblySuffix", EncodedAsmblySfx, "Invalid Assembly Suffix")
         End If
         Return builder
     End If
 End Function

''' <summary>
''' An empty string fails the pattern and throws, so the suffix cannot be cleared. "B" encodes to
''' 0x42.
''' </summary>
Protected Shared Function EncodeAssemblySuffix(ByVal AssemblySuffix As String) As Byte()
   If AssemblySuffix.Length > 1 Then   ' needs to encode to a single byte; that byte may = 0
      Throw New EPCFieldOutOfRangeException(EncodingScheme, "AssemblySuffix", AssemblySuffix, 0, MaxAsmblySufLength)
   End If
   If Not Regex.IsMatch(AssemblySuffix, Assembly_Suffix_Pattern_RE) Then
         Throw New EPCFieldInvalidException(EncodingScheme, "AssemblySuffix", AssemblySuffix)
     End If
   Return Encoding.UTF8.GetBytes(AssemblySuffix)
 End Function

''' <summary>
''' Only AFIs 0x08, 0x09 and 0x0A, which are filters 0 to 2, are accepted. The check runs before
''' InitNApexTag, so a refused PC stores nothing.
''' </summary>
Protected Friend Sub New(Gen2PC As UShort, EPCData As UShort())
     MyBase.New()
     Select Case Functions.GetAFIFromPC(Gen2PC)
         Case FilterValueToAFI(FilterValues.SingleItem),
              FilterValueToAFI(FilterValues.Grouping),
              FilterValueToAFI(FilterValues.Pallet)
             ' nothing to do; valid filter value
         Case Else
             Throw New ArgumentException(String.Format("Encoded PC is not supported by this class: {0} (AFI {1})", _
             Gen2PC, Functions.GetAFIFromPC(Gen2PC)), "Encoded PC")
     End Select
   InitNApexTag(NumBits, Gen2PC, EPCData)
 End Sub

''' <summary>
''' Builds a tag from its fields, as ParseTagEncodingURI reads them; each setter checks its range.
''' </summary>
Public Sub New(filterVal As FilterValues, TagType As UShort, ColorCode As UShort, StyleCode As UShort, _
               HeightIN As UShort, Height32nd As UShort, WidthIN As UShort, Width32nd As UShort, _
               JobPrefix As UInteger, JobSuffix1 As String, JobSuffix2 As UShort, _
               AssemblyPrefix As UShort, AssemblySuffix As String, Component As UInteger)
   ' Starts from eight zero words, indices 0 to 7. The setters then fill each bit range in turn,
   ' so the first out-of-range argument aborts the construction.
   Me.New(FilterValueToGen2PC(filterVal), New UShort(NumBits \ 16 - 1) {})
   Me.TagType = TagType
   Me.ColorCode = ColorCode
   Me.StyleCode = StyleCode
   Me.HeightIN = HeightIN
   Me.Height32nd = Height32nd
   Me.WidthIN = WidthIN
   Me.Width32nd = Width32nd
   Me.JobPrefix = JobPrefix
   Me.JobSuffix1 = JobSuffix1
   Me.JobSuffix2 = JobSuffix2
   Me.AssemblyPrefix = AssemblyPrefix
   Me.AssemblySuffix = AssemblySuffix
   Me.Component = Component
End Sub

End Class
