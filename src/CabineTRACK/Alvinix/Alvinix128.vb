' Models a 128-bit tag whose EPC memory holds a one-byte tag type, four reserved bytes, a one-byte
' item type, a six-digit reference number and two fields of up to two characters, all stored as
' ASCII bytes, with the filter value carried in the AFI of the Gen2 protocol-control word. Each
' property reads or writes its own bit range through the base class's GetEPCField and SetEPCField,
' passing a matching Encode or Decode function that turns text into bytes and back while checking
' it. Year, Week and ReferenceSeqNbr cover sub-ranges of the ReferenceNumber bytes, so they are
' views of the same digits. Tags are built from field strings, from an 11-character serial, from a
' tag URI, or from raw PC and EPC words, hex or raw URIs through EPCEncodingFactory. The raw-word
' constructor rejects AFIs outside SingleItem to Pallet, and IsValid and isTagValid check a tag
' that has already been built.
Imports System.Text.RegularExpressions
Imports RenleTro.RFID.EPCglobal.TDS
Imports RenleTro.RFID.EPCglobal.TDS.Functions
Imports RenleTro.CabineTRACK.Alvinix.MelleLio
Imports RenleTro.Utility

Namespace CabineTRACK.Alvinix
<System.CLSCompliant(False)> Partial Public Class Alvinix128
    Inherits MelleLioTag
    Implements IComparable(Of Alvinix128), IEquatable(Of Alvinix128)
    ''' <summary>
    ''' Every field range below is written as NumBits minus an offset, so bit 127 is the first bit
    ''' of the tag-type byte and bit 0 is the last bit of SequenceNbr.
    ''' </summary>
    Public Const NumBits As Integer = 128

    ''' <summary>
    ''' Every field exception thrown here carries this scheme name, and _EncodingScheme hands it to
    ''' the base class.
    ''' </summary>
    Public Const EncodingScheme As String = "Alvinix-128"
    Public Const UriTagType As String = "alvinix-128"
    Public Const UriRegexPatternPrefix As String = "urn:mellelio:tag:alvinix-128:"
    ''' <summary>
    ''' A URI filter digit is 0 to 3, narrower than the 0 to 7 that FilterValues and
    ''' ValidateFilterValue allow.
    ''' </summary>
    Private Const UriRegexPatternFilterSection As String =
     "[0-3]"

    ''' <summary>
    ''' The tag-type character in a URI is one of ! @ # $, a subset of the '!' to '@' range that
    ''' EncodeTagType accepts.
    ''' </summary>
    Private Const UriRegexPatternPartitionSection As String =
    "(!|@|#|\$)"

    Private Const UriRegexPatternSchemeSection As String =
    "([0-9a-zA-Z])"

    Private Const UriRegexPatternKeyCompanySection As String =
     "[0-9]"

    ''' <summary>
    ''' Two digits from 01 to 52, so "00" and "53" do not match.
    ''' </summary>
    Private Const UriRegexPatternKeyWeekSection As String =
  "(0[1-9]|[1-4][0-9]|5[0-2])"

    Private Const UriRegexPatternKeyNumberSection As String =
        "(00[0-9]|0[1-9][0-9]|[0-9]{3})"

    ''' <summary>
    ''' This holds the same text as the Company, Week and Number sections joined together, so
    ''' editing one of those constants leaves this one unchanged. It matches the six-digit
    ''' ReferenceNumber as one year digit, two week digits and three sequence digits: 417305 is year
    ''' 4, week 17, sequence 305.
    ''' </summary>
    Private Const UriRegexPatternKeySection As String =
     "[0-9](0[1-9]|[1-4][0-9]|5[0-2])(00[0-9]|0[1-9][0-9]|[0-9]{3})"

    ''' <summary>
    ''' One or two letters or digits. The body uses it twice, for LineNumber and then SequenceNbr.
    ''' </summary>
    Private Const UriRegexPatternSerializationSection As String =
   "([0-9A-Za-z]{1,2})"

    ''' <summary>
    ''' Six dot-separated sections, in the order GetEncodingString writes them: filter, tag type,
    ''' item type, reference number, line number and sequence number. The scheme section also admits
    ''' upper-case letters, which EncodeItemType refuses when the tag is built.
    ''' </summary>
    Public Const UriRegexPatternTagBody As String =
     UriRegexPatternFilterSection & "\." &
     UriRegexPatternPartitionSection & "\." &
     UriRegexPatternSchemeSection & "\." &
     UriRegexPatternKeySection & "\." &
     UriRegexPatternSerializationSection & "\." &
     UriRegexPatternSerializationSection

    ''' <summary>
    ''' (?i) makes only the prefix case-insensitive and (?-i) switches case sensitivity back on for
    ''' the body, while ^ and $ anchor the whole string. Both
    ''' urn:mellelio:tag:alvinix-128:0.@.a.417305.01.02 and the same text with an upper-case prefix
    ''' match.
    ''' </summary>
    Public Const UriRegexPatternTag As String =
     "^(?i)" & UriRegexPatternPrefix & "(?-i)" &
     UriRegexPatternFilterSection & "\." &
     UriRegexPatternPartitionSection & "\." &
     UriRegexPatternSchemeSection & "\." &
     UriRegexPatternKeySection & "\." &
     UriRegexPatternSerializationSection & "\." &
     UriRegexPatternSerializationSection & "$"

    ''' <summary>
    ''' The same body after the bare "alvinix-128:" tag type; ParseTagEncodingURI uses this pattern
    ''' to spot the short form.
    ''' </summary>
    Public Const UriRegexPatternTagShort As String =
"^(?i)" & UriTagType & ":(?-i)" &
UriRegexPatternFilterSection & "\." &
UriRegexPatternPartitionSection & "\." &
UriRegexPatternSchemeSection & "\." &
UriRegexPatternKeySection & "\." &
UriRegexPatternSerializationSection & "\." &
UriRegexPatternSerializationSection & "$"

#Region "EPC Tag Part Sections"
    ' Field Minimum Values
    Public Const MinTagTypeValue As Byte = &H21
    ''' <summary>
    ''' The tag-type byte must lie in &amp;H21 to &amp;H40, the characters '!' to '@', for both
    ''' IsValid and DecodeTagType.
    ''' </summary>
    Public Const MaxTagTypeValue As Byte = &H40
    ''' <summary>
    ''' 0 to 7 spans all eight FilterValues members.
    ''' </summary>
    Public Const MinFilterValue As Byte = 0
    Public Const MaxFilterValue As Byte = 7

    ' Field Max Lengths
    Public Const MaxTagTypeLength As Byte = 1
    Public Const MaxItemTypeLength As Byte = 1
    ''' <summary>
    ''' The minimum and maximum lengths are both 6, so EncodeReferenceNbr takes exactly six
    ''' characters.
    ''' </summary>
    Public Const MinReferenceNumberLength As Byte = 6
    Public Const MaxReferenceNumberLength As Byte = 6

    ' Field Min/Max Values
    Public Const MinReferenceNumber As UInt32 = 10000
    ''' <summary>
    ''' 952999 reads as year 9, week 52, sequence 999, the largest value each sub-field allows.
    ''' IsValid compares the decoded reference number numerically against these two bounds.
    ''' </summary>
    Public Const MaxReferenceNumber As UInt32 = 952999
    Public Const MinYear As UInt32 = 0
    Public Const MaxYear As UInt32 = 9
    ''' <summary>
    ''' The Year, Week and ReferenceSeqNbr lengths of 1, 2 and 3 add up to the six ReferenceNumber
    ''' bytes.
    ''' </summary>
    Public Const YearLength As Byte = 1
    Public Const MinWeek As UInt32 = 1
    Public Const MaxWeek As UInt32 = 52
    Public Const WeekLength As Byte = 2
    Public Const MinReferenceSeqNbr As UInt32 = 0
    Public Const MaxReferenceSeqNbr As UInt32 = 999
    Public Const ReferenceSeqNbrLength As Byte = 3

    ''' <summary>
    ''' '0' to 'z' bound the characters the decoders keep, and MaxNumChar ('9') is the top of the
    ''' digits. The Year, Week and ReferenceSeqNbr decoders keep only MinChar to MaxNumChar.
    ''' </summary>
    Public Const MinChar As Byte = &H30
    Public Const MaxChar As Byte = &H7A
    Public Const MaxNumChar As Byte = &H39

    ''' <summary>
    ''' LineNumber and SequenceNbr each hold at most two characters, one per byte.
    ''' </summary>
    Public Const MaxFieldCharLength As Byte = 2
#End Region

    ''' <summary>
    ''' Only 0 to 2 pass the raw-word constructor and IsValidGen2PC. Values 3 to 7 can still be set
    ''' through the field constructor and the FilterValue setter.
    ''' </summary>
    Public Enum FilterValues As Byte
        SingleItem = 0
        Grouping = 1
        Pallet = 2
        _Reserved_3 = 3
        _Reserved_4 = 4
        _Reserved_5 = 5
        _Reserved_6 = 6
        _Reserved_7 = 7
    End Enum

    ''' <summary>
    ''' The filter lives in the AFI of the protocol-control word, not in EPC memory. The getter
    ''' clears AFI bit 3 and validates the result, so an AFI of &amp;H1A yields 18 and throws. The
    ''' setter replaces the whole of mProtocolControl with a freshly encoded PC, so any other PC
    ''' bits are overwritten.
    ''' </summary>
    Public Property FilterValue As FilterValues
        Get
            Dim res = AFIToFilterValue(AFI)
            ValidateFilterValue(res)
            Return res
        End Get
        Set(value As FilterValues)
            ValidateFilterValue(value)
            Me.mProtocolControl = FilterValueToGen2PC(value)
        End Set
    End Property




#Region "EPC Tag Part Values"


    ''' <summary>
    ''' This is the Single Digit Item Type prefix used to denote the type of the remainder of the EPC contents.
    ''' </summary>
    ''' <value>This should be an alphanumeric character at the moment. Other decode schemes may be developed to support other character sets.</value>
    ''' <returns>This returns a single character string for the decoded Item Type character.</returns>
    Public Property TagType As String
        Get
            ' Bits 127 to 120, the first byte of EPC memory.
            Return GetEPCField(NameOf(TagType), NumBits - 1, NumBits - 8, 8, AddressOf DecodeTagType)
        End Get
        Set(value As String)
            SetEPCField(NameOf(TagType), NumBits - 1, NumBits - 8, 8, AddressOf EncodeTagType, value)
        End Set
    End Property

    ''' <summary>
    ''' Bits 119 to 88, four bytes with no encoder. The constructor writes 0 here, and IsValid
    ''' accepts only 0.
    ''' </summary>
    Public Property Reserved_1 As UInt32
        Get
            Return GetEPCField(NameOf(Reserved_1), NumBits - 9, NumBits - 40, 0, 0)
        End Get
        Set(value As UInt32)
            SetEPCField(NameOf(Reserved_1), NumBits - 9, NumBits - 40, 0, 0, value)
        End Set
    End Property

    ''' <summary>
    ''' This is the Single Digit Item Type prefix used to denote the type of the remainder of the EPC contents.
    ''' </summary>
    ''' <value>This should be an alphanumeric character at the moment. Other decode schemes may be developed to support other character sets.</value>
    ''' <returns>This returns a single character string for the decoded Item Type character.</returns>
    Public Property ItemType As String
        Get
            ' Bits 87 to 80, a single ASCII byte.
            Return GetEPCField(NameOf(ItemType), NumBits - 41, NumBits - 48, 8, AddressOf DecodeItemType)
        End Get
        Set(value As String)
            SetEPCField(NameOf(ItemType), NumBits - 41, NumBits - 48, 8, AddressOf EncodeItemType, value)
        End Set
    End Property

    ''' <summary>
    ''' This property represents the reference number
    ''' </summary>
    ''' <returns>This returns the string form of the Item Reference Number.</returns>
    Public Property ReferenceNumber As String
        Get
            ' Bits 79 to 32, six ASCII digit bytes. Year, Week and ReferenceSeqNbr read these same
            ' bits, so writing any of them changes this value: setting Year to "7" turns 417305
            ' into 717305.
            Return GetEPCField(NameOf(ReferenceNumber), NumBits - 49, NumBits - 96, 8, AddressOf DecodeReferenceNbr)
        End Get
        Set(value As String)
            SetEPCField(NameOf(ReferenceNumber), NumBits - 49, NumBits - 96, 8, AddressOf EncodeReferenceNbr, value)
        End Set
    End Property

    ''' <summary>
    ''' This property represents the date
    ''' </summary>
    ''' <returns>This returns the date of the tag</returns>
    Public Property Year As String
        Get
            ' The first ReferenceNumber byte, bits 79 to 72.
            Return GetEPCField(NameOf(Year), NumBits - 49, NumBits - 56, 8, AddressOf DecodeYear)
        End Get
        Set(value As String)
            SetEPCField(NameOf(Year), NumBits - 49, NumBits - 56, 8, AddressOf EncodeYear, value)
        End Set
    End Property

    ''' <summary>
    ''' This property represents the date
    ''' </summary>
    ''' <returns>This returns the date of the tag</returns>
    Public Property Week As String
        Get
            ' The second and third ReferenceNumber bytes, bits 71 to 56.
            Return GetEPCField(NameOf(Week), NumBits - 57, NumBits - 72, 8, AddressOf DecodeWeek)
        End Get
        Set(value As String)
            SetEPCField(NameOf(Week), NumBits - 57, NumBits - 72, 8, AddressOf EncodeWeek, value)
        End Set
    End Property

    ''' <summary>
    ''' This property represents the reference seqeuence number
    ''' </summary>
    ''' <returns>This returns the string form of the Item Reference Number Sequence.</returns>

    Public Property ReferenceSeqNbr As String
        Get
            ' The last three ReferenceNumber bytes, bits 55 to 32.
            Return GetEPCField(NameOf(ReferenceSeqNbr), NumBits - 73, NumBits - 96, 8, AddressOf DecodeReferenceSeqNbr)
        End Get
        Set(value As String)
            SetEPCField(NameOf(ReferenceSeqNbr), NumBits - 73, NumBits - 96, 8, AddressOf EncodeReferenceSeqNbr, value)
        End Set
    End Property

    ''' <summary>
    ''' This property represents the line number
    ''' </summary>
    Public Property LineNumber As String
        Get
            ' Bits 31 to 16. A one-character value sits in the lower byte with a zero byte in
            ' front of it (see EncodeFieldValue).
            Return GetEPCField(NameOf(LineNumber), NumBits - 97, NumBits - 112, 8, AddressOf DecodeFieldValue)
        End Get
        Set(value As String)
            SetEPCField(NameOf(LineNumber), NumBits - 97, NumBits - 112, 8, AddressOf EncodeFieldValue, value)
        End Set
    End Property

    ''' <summary>
    ''' This property represents the sequence number
    ''' </summary>
    Public Property SequenceNbr As String
        Get
            ' Bits 15 to 0, laid out the same way as LineNumber.
            Return GetEPCField(NameOf(SequenceNbr), NumBits - 113, NumBits - 128, 8, AddressOf DecodeFieldValue)
        End Get
        Set(value As String)
            SetEPCField(NameOf(SequenceNbr), NumBits - 113, NumBits - 128, 8, AddressOf EncodeFieldValue, value)
        End Set
    End Property

    Public ReadOnly Property UniqueId As UInt64
        Get
            ' Raw bits 59 to 0 are read as a number with no decoder. These 60 bits start inside
            ' the last Week byte and run through ReferenceSeqNbr, LineNumber and SequenceNbr, so
            ' TagType, ItemType, Year and the leading Week bits play no part.
            Return GetEPCField(NameOf(UniqueId), NumBits - 69, NumBits - 128)
        End Get
    End Property
    ''' <summary>
    ''' Returns a fully formatted data uniquely identifying this tag
    ''' </summary>
    Public ReadOnly Property UniqueData As String
        Get
            ' This gives text such as "@.a.417305:01.02". The filter is left out, so tags that
            ' differ only in filter produce the same text.
            Return String.Format("{0}.{1}.{2}:{3}.{4}", Me.TagType, Me.ItemType, Me.ReferenceNumber, Me.LineNumber, Me.SequenceNbr)
        End Get
    End Property

    ''' <summary>
    ''' The filter is written as its number, so Pallet becomes 2.
    ''' </summary>
    Public Overrides Function GetEncodingString() As String
        ' The tag URI body that ParseTagEncodingURI reads back, e.g. 0.@.a.417305.01.02.
        Return CByte(Me.FilterValue) & "." & Me.TagType & "." & Me.ItemType & "." & Me.ReferenceNumber & "." & Me.LineNumber & "." & Me.SequenceNbr
    End Function

    Public Function GetDisplayString() As String
        ' This gives text such as "Alvinix: [@.a.417305:01.02]".
        Return String.Format("Alvinix: [{0}]", Me.UniqueData)
    End Function

#End Region

#Region "Overrides"
    ''' <summary>
    ''' Accepts any object. One that is not a MelleLioTag reaches EPCMemory.Compare as Nothing.
    ''' </summary>
    Public Function CompareTo(ByVal obj As Object) As Integer
        Return [Compare](Me, TryCast(obj, MelleLioTag))
    End Function

    Public Function CompareTo(other As Alvinix128) As Integer Implements IComparable(Of Alvinix128).CompareTo
        Return [Compare](Me, other)
    End Function

    ''' <summary>
    ''' Equality means EPCMemory.Compare returns 0, so it matches the ordering used by CompareTo.
    ''' </summary>
    Public Overloads Function Equals(other As Alvinix128) As Boolean Implements IEquatable(Of Alvinix128).Equals
        Return [Compare](Me, other) = 0
    End Function

    ''' <summary>
    ''' The parameters are typed as MelleLioTag, so this also accepts tags of other MelleLioTag
    ''' kinds.
    ''' </summary>
    Public Overloads Shared Function [Compare](v1 As MelleLioTag, v2 As MelleLioTag) As Integer
        Return EPCMemory.Compare(v1, v2)
    End Function
#End Region

#Region "Validation"
    ''' <summary>
    ''' Checks the stored bytes of this tag. The checks are chained with AndAlso, so the first
    ''' failure skips the rest.
    ''' </summary>
    Public Function IsValid() As Boolean
        Dim res As Boolean

        res = True
        ' The range is tested on the raw byte, so a tag type outside '!' to '@' fails without
        ' being decoded.
        res = res AndAlso IsEPCFieldInRange(NameOf(TagType), NumBits - 1, NumBits - 8, MinTagTypeValue, MaxTagTypeValue)
        res = res AndAlso IsEPCFieldInRange(NameOf(Reserved_1), NumBits - 9, NumBits - 40, 0, 0)
        ' Here the ItemType byte only needs to lie in '0' to 'z'. The stricter lower-case-or-digit
        ' rule lives in DecodeItemType.
        res = res AndAlso IsEPCFieldInRange(NameOf(ItemType), NumBits - 41, NumBits - 48, MinChar, MaxChar)
        ' These four fields hold ASCII digits, so their decoded values are range-checked.
        res = res AndAlso Not IsFieldValueOutOfRange(NameOf(ReferenceNumber), CULng(Me.ReferenceNumber), MinReferenceNumber, MaxReferenceNumber)
        res = res AndAlso Not IsFieldValueOutOfRange(NameOf(Year), CULng(Me.Year), MinYear, MaxYear)
        ' Week "00" decodes as two digits but converts to 0, which fails the 1 to 52 range. "07"
        ' converts to 7 and passes.
        res = res AndAlso Not IsFieldValueOutOfRange(NameOf(Week), CULng(Me.Week), MinWeek, MaxWeek)
        res = res AndAlso Not IsFieldValueOutOfRange(NameOf(ReferenceSeqNbr), CULng(Me.ReferenceSeqNbr), MinReferenceSeqNbr, MaxReferenceSeqNbr)
        ' One or two characters, right-aligned: the last byte always holds a character.
        res = res AndAlso IsEPCFieldInRange(NameOf(LineNumber), NumBits - 105, NumBits - 112, MinChar, MaxChar)
        res = res AndAlso IsEPCFieldInRange(NameOf(SequenceNbr), NumBits - 121, NumBits - 128, MinChar, MaxChar)
        Return res
    End Function

    ''' <summary>
    ''' Runs pattern checks on another tag's decoded strings, but reads Reserved_1 from this
    ''' instance. TryCreateValid passes the tag itself, so on that path both refer to the same
    ''' memory. Each regex is unanchored and succeeds when any one character matches, so
    ''' ReferenceNumber needs only one digit here. The first failing check skips the rest.
    ''' </summary>
    Public Function isTagValid(CustomerTag As Alvinix128) As Boolean
        Dim result As Boolean

        'Perform pre-validation
        result = True
        ' Reading CustomerTag.TagType runs DecodeTagType, so bytes that do not decode throw here
        ' rather than giving False. TryCreateValid catches that exception.
        result = Regex.IsMatch(CustomerTag.TagType, "([!-@#-\$])")
        If result Then
            result = IsEPCFieldInRange(NameOf(Reserved_1), NumBits - 9, NumBits - 40, 0, 0)
        End If
        If result Then
            result = Regex.IsMatch(CustomerTag.ItemType, "([a-z0-9])")
        End If
        If result Then
            result = Regex.IsMatch(CustomerTag.ReferenceNumber, "([0-9])")
        End If
        If result Then
            result = Regex.IsMatch(CustomerTag.LineNumber, "([a-z0-9])")
        End If
        If result Then
            result = Regex.IsMatch(CustomerTag.SequenceNbr, "([a-z0-9])")
        End If

        Return result
    End Function


#End Region

#Region "Factory Methods"
    ''' <summary>
    ''' Data is the PC word followed by eight EPC words, nine words in all for 128 bits. Null input
    ''' or any other length returns Nothing.
    ''' </summary>
    Public Shared Function TryConvertTagDataToAlvinix128(Data As UInt16()) As Alvinix128
        If Data Is Nothing Then
            Return Nothing
        ElseIf Data.Length <> 9 Then
            Return Nothing
        End If
        Return TryConvertTagDataToAlvinix128(Data(0), ArrayEx.GetSubset(Data, 1, 8))
    End Function

    ''' <summary>
    ''' Returns Nothing unless EPCEncodingFactory produces an Alvinix128 from the hex built out of
    ''' these words.
    ''' </summary>
    Public Shared Function TryConvertTagDataToAlvinix128(Gen2PC As UInt16, EPCData As UInt16()) As Alvinix128
        If EPCData Is Nothing Then
            Return Nothing
        ElseIf EPCData.Length <> 8 Then
            Return Nothing
        End If
        Return TryCast(TryConvertTagDataToEPCEncoding(Gen2PC, EPCData), Alvinix128)
    End Function

    ''' <summary>
    ''' The hex goes through the factory only to recover the PC and EPC words. The tag is then
    ''' rebuilt by TryCreateValid, so the result must pass the AFI check and isTagValid whatever
    ''' type the factory produced. Null, empty or unparsable hex gives Nothing.
    ''' </summary>
    Public Shared Function TryConvertTagHexToAlvinix128(HexString As String) As Alvinix128
        Dim Tag As Alvinix128 = Nothing
        Dim encoding As EPCEncoding = Nothing
        If String.IsNullOrEmpty(HexString) Then
            Return Nothing
        End If
        encoding = TryConvertTagHexToEPCEncoding(HexString)

        If encoding IsNot Nothing Then
            Tag = TryCreateValid(encoding.ProtocolControl, encoding.GetEPCData())
        End If
        Return Tag

    End Function

    ''' <summary>
    ''' The tag for this data, checked against its own fields; Nothing when any check fails. The
    ''' constructor throws ArgumentException for an AFI outside &H08 to &H0A, and the fields throw
    ''' when they do not decode; both give Nothing.
    ''' </summary>
    Friend Shared Function TryCreateValid(Gen2PC As UInt16, EPCData As UInt16()) As Alvinix128
        Try
            Dim Tag As New Alvinix128(Gen2PC, EPCData)
            If Tag.isTagValid(Tag) Then Return Tag
        Catch
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Null or empty input returns Nothing without calling the factory. A raw URI that does not
    ''' parse, or that parses to another encoding, also returns Nothing.
    ''' </summary>
    Public Shared Function TryConvertRawURItoAlvinix128(RawURI As String) As Alvinix128
        If String.IsNullOrEmpty(RawURI) Then
            Return Nothing
        End If
        Return TryCast(TryConvertRawURIToEPCEncoding(RawURI), Alvinix128)
    End Function

    ''' <summary>
    ''' The Boolean from TryParseHex is not read, so the result is whatever it leaves in encoding.
    ''' Any exception gives Nothing.
    ''' </summary>
    Public Shared Function TryConvertTagHexToEPCEncoding(TagHex As String) As EPCEncoding
        Try
            Dim encoding As EPCEncoding = Nothing
            EPCEncodingFactory.TryParseHex(TagHex, encoding)
            Return encoding
        Catch e As Exception
            Return Nothing
        End Try
    End Function

    Public Shared Function TryConvertTagDataToEPCEncoding(Gen2PC As UInt16, EPCData As UInt16()) As EPCEncoding
        Try
            ' Gen2PC.ToString("X4") gives four upper-case hex digits, so &H1234 becomes "1234". A
            ' dash follows, then the EPC words as rendered by ArrayEx.AsString.
            Dim HexStr As String = Gen2PC.ToString("X4") & "-" & ArrayEx.AsString(EPCData, "X4", "")
            Dim encoding As EPCEncoding = Nothing
            EPCEncodingFactory.TryParseHex(HexStr, encoding)
            Return encoding
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The same pattern as the hex path: the parse result is ignored and an exception becomes
    ''' Nothing.
    ''' </summary>
    Public Shared Function TryConvertRawURIToEPCEncoding(RawURI As String) As EPCEncoding
        Try
            Dim encoding As EPCEncoding = Nothing
            EPCEncodingFactory.TryParseRawUri(RawURI, encoding)
            Return encoding
        Catch e As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Input matching neither form throws EPCUriInvalidException. Once the full pattern matches,
    ''' the body always has the six sections read below.
    ''' </summary>
    Public Shared Function ParseTagEncodingURI(Uri As String) As Alvinix128
        ' The short form, starting at "alvinix-128:", gets the URN prefix put in front before the
        ' full pattern is matched.
        If Regex.IsMatch(Uri, UriRegexPatternTagShort) Then
            Uri = UriTagTypePrefix & Uri
        End If
        If Regex.Match(Uri, UriRegexPatternTag).Success Then
            ' urn:mellelio:tag:alvinix-128:0.@.a.417305.01.02 splits into five parts, and index 4
            ' is the body. No body section admits ':', so the body is never split further.
            Dim UriTopLevelParts() As String = Uri.Split(New Char() {":"})
            Dim UriParts() As String = UriTopLevelParts(4).Split(New Char() {"."})
            ' Converting the string to the enum parses the digit, so "2" becomes Pallet. The regex
            ' allows only 0 to 3 here.
            Dim FilterValue As FilterValues = CType(UriParts(0), FilterValues)
            Dim TagType As String = UriParts(1)
            Dim ItemType = UriParts(2)
            Dim ReferenceNumber As String = UriParts(3)
            Dim LineNumber = UriParts(4)
            Dim SequenceNbr = UriParts(5)

            Try
                ' The constructor's encoders can still refuse text the regex let through, such as
                ' an upper-case item type "A", and that exception reaches the caller.
                Return New Alvinix128(FilterValue, TagType, ItemType, ReferenceNumber, LineNumber, SequenceNbr)
            Catch e As Exception
                Throw e
            End Try
        Else
            Throw New EPCUriInvalidException(EncodingScheme, Uri)
        End If
    End Function

    ''' <summary>
    ''' Any exception from parsing, including EPCUriInvalidException and field errors, becomes False
    ''' with Tag set to Nothing.
    ''' </summary>
    Public Shared Function TryParseTagEncodingURI(Str As String, ByRef Tag As Alvinix128) As Boolean
        Try
            Tag = ParseTagEncodingURI(Str)
            Return True
        Catch
            Tag = Nothing
            Return False
        End Try
    End Function
#End Region

#Region "Converter Methods"
    Public Shared Function FilterValueToAFI(FilterValue As FilterValues) As Byte
        ' Sets bit 3, so SingleItem 0 becomes &H08 and Pallet 2 becomes &H0A.
        Return CByte(&H8) Or FilterValue
    End Function

    Public Shared Function AFIToFilterValue(AFI As Byte) As FilterValues
        ' Clears only bit 3. &H0A gives Pallet and so does &H02, while higher bits survive: &H1A
        ' gives 18, which ValidateFilterValue rejects.
        Return CType(AFI And (Not &H8), FilterValues)
    End Function

    Public Shared Function FilterValueToGen2PC(FilterValue As FilterValues) As UInt16
        ' The PC carries the word count for NumBits, the True flag, and the AFI for the filter.
        ' IsValidGen2PC requires the NSI toggle bit to be set.
        Return EncodeProtocolControl(WordsForNumBits(Alvinix128.NumBits), True, FilterValueToAFI(FilterValue))
    End Function

    Public Shared Function Gen2PCToFilterValue(Gen2PC As UInt16) As FilterValues
        Return AFIToFilterValue(GetAFIFromPC(Gen2PC))
    End Function

    ''' <summary>
    ''' Three checks run in order: the word count must match NumBits, the NSI toggle bit must be
    ''' set, and the AFI must be &amp;H08 to &amp;H0A. A PC that passes here is not rejected by the
    ''' raw-word constructor's AFI test.
    ''' </summary>
    Public Shared Function IsValidGen2PC(Gen2PC As UInt16) As Boolean
        If GetNumWordsFromPC(Gen2PC) <> WordsForNumBits(Alvinix128.NumBits) Then
            Return False
        ElseIf Not GetNSIToggleBitFromPC(Gen2PC) Then
            Return False
        Else
            Dim afi = GetAFIFromPC(Gen2PC)
            Try
                ' Only AFI &H08 to &H0A pass, the range the constructor takes.
                If (afi < &H8) OrElse (afi > (&H8 Or 2)) Then Return False
            Catch e As Exception
                Return False
            End Try
            Return True
        End If
    End Function
#End Region

#Region "Overridables"

    ''' <summary>
    ''' Supplies this class's constants to the MelleLioTag base.
    ''' </summary>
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
#End Region

#Region "Protected Methods - Encoders & Decoders"
    Protected Shared Sub ValidateFilterValue(FilterValue As FilterValues)
        ' FilterValues is a Byte, so only values above 7 throw here, such as CType(9,
        ' FilterValues).
        If (FilterValue < MinFilterValue) Or (MaxFilterValue < FilterValue) Then
            Throw New EPCFieldOutOfRangeException(EncodingScheme, NameOf(FilterValue), FilterValue, MinFilterValue, MaxFilterValue)
        End If
    End Sub

    ''' <summary>
    ''' Exactly one character from '!' to '@' is accepted: empty input and input longer than
    ''' MaxTagTypeLength both throw. The regex is unanchored, but with a single character it tests
    ''' that character. UTF-8 gives one byte for each character in this range, filling the one-byte
    ''' field.
    ''' </summary>
    Protected Shared Function EncodeTagType(TagType As String) As Byte()
        If String.IsNullOrEmpty(TagType) Then
            Throw New EPCFieldInvalidException(EncodingScheme, NameOf(TagType), TagType, ZERO_LENGTH)
        ElseIf TagType.Length > MaxTagTypeLength Then
            Throw New EPCFieldOutOfRangeException(EncodingScheme, NameOf(TagType), TagType, 1, CByte(2))
        ElseIf Not Regex.IsMatch(TagType, "([!-@#-\$])") Then 'For 1 char only, add: [1]
            Throw New EPCFieldInvalidException(EncodingScheme, NameOf(TagType), TagType)
        Else
            Return System.Text.ASCIIEncoding.UTF8.GetBytes(TagType)
        End If
    End Function

    ''' <summary>
    ''' Null throws. An empty array passes the length test, builds "", and then fails the regex, as
    ''' does a zero byte, which the loop drops.
    ''' </summary>
    Protected Shared Function DecodeTagType(EncodedTagType As Byte()) As String
        If EncodedTagType Is Nothing Then
            Throw New EPCFieldInvalidException(EncodingScheme, NameOf(TagType), EncodedTagType, ZERO_LENGTH)
        ElseIf EncodedTagType.Length > MaxTagTypeLength Then
            Throw New EPCFieldOutOfRangeException(EncodingScheme, NameOf(TagType), EncodedTagType, 1, MaxTagTypeLength)
        End If
        Dim res As String = String.Empty
        Try
            For Each b As Byte In EncodedTagType
                ' Bytes outside MinTagTypeValue to MaxTagTypeValue are skipped rather than rejected.
                ' The regex below decides whether what remains is acceptable.
                If (b >= MinTagTypeValue And b <= MaxTagTypeValue) Then
                    res += ChrW(b)
                End If
            Next
        Catch e As Exception
            Throw New EPCFieldInvalidException(EncodingScheme, NameOf(TagType), EncodedTagType, "Invalid item type character(s)")
        End Try
        If Not Regex.IsMatch(res, "([!-@#-\$])") Then 'For 1 char only, add: [1]
            Throw New EPCFieldInvalidException(EncodingScheme, NameOf(TagType), EncodedTagType, "Item type not numeric")
        End If
        Return res
    End Function
    ''' <summary>
    ''' Exactly one lower-case letter or digit is accepted, so "A" fails the regex and throws.
    ''' </summary>
    Protected Shared Function EncodeItemType(ItemType As String) As Byte()
        If String.IsNullOrEmpty(ItemType) Then
            Throw New EPCFieldInvalidException(EncodingScheme, NameOf(ItemType), ItemType, ZERO_LENGTH)
        ElseIf ItemType.Length > MaxItemTypeLength Then
            Throw New EPCFieldOutOfRangeException(EncodingScheme, NameOf(ItemType), ItemType, 1, CByte(2))
        ElseIf Not Regex.IsMatch(ItemType, "([a-z0-9])") Then 'For 1 char only, add: [1]
            Throw New EPCFieldInvalidException(EncodingScheme, NameOf(ItemType), ItemType)
        Else
            Return System.Text.ASCIIEncoding.UTF8.GetBytes(ItemType)
        End If
    End Function

    ''' <summary>
    ''' The loop keeps '0' to 'z', which includes upper-case letters and some punctuation, but the
    ''' regex then needs a lower-case letter or digit. With one byte, &amp;H41 ('A') survives the
    ''' loop and then throws.
    ''' </summary>
    Protected Shared Function DecodeItemType(EncodedItemType As Byte()) As String
        If EncodedItemType Is Nothing Then
            Throw New EPCFieldInvalidException(EncodingScheme, NameOf(ItemType), EncodedItemType, ZERO_LENGTH)
        ElseIf EncodedItemType.Length > MaxItemTypeLength Then
            Throw New EPCFieldOutOfRangeException(EncodingScheme, NameOf(ItemType), EncodedItemType, 1, MaxItemTypeLength)
        End If
        Dim res As String = ""
        Try
            For Each b As Byte In EncodedItemType
                If (b >= MinChar And b <= MaxChar) Then
                    res += ChrW(b)
                End If
            Next
        Catch e As Exception
            Throw New EPCFieldInvalidException(EncodingScheme, NameOf(ItemType), EncodedItemType, "Invalid item type character(s)")
        End Try
        If Not Regex.IsMatch(res, "([a-z0-9])") Then 'For 1 char only, add: [1]
            Throw New EPCFieldInvalidException(EncodingScheme, NameOf(ItemType), EncodedItemType, "Item type not numeric")
        End If
        Return res
    End Function
    ''' <summary>
    ''' Both length tests together require exactly six characters, and [0-9]{6} over six characters
    ''' means all digits. "417305" encodes to &amp;H34 &amp;H31 &amp;H37 &amp;H33 &amp;H30 &amp;H35.
    ''' </summary>
    Protected Shared Function EncodeReferenceNbr(RefNbr As String) As Byte()
        If String.IsNullOrEmpty(RefNbr) Then
            Throw New EPCFieldInvalidException(EncodingScheme, NameOf(ReferenceNumber), RefNbr, ZERO_LENGTH)
        ElseIf RefNbr.Length > MaxReferenceNumberLength Or RefNbr.Length < MaxReferenceNumberLength Then
            Throw New EPCFieldOutOfRangeException(EncodingScheme, NameOf(ReferenceNumber), RefNbr, 1, CByte(2))
        ElseIf Not Regex.IsMatch(RefNbr, "([0-9]{6})") Then 'All digit characters only
            Throw New EPCFieldInvalidException(EncodingScheme, NameOf(ReferenceNumber), RefNbr)
        Else
            Return System.Text.ASCIIEncoding.UTF8.GetBytes(RefNbr)
        End If
    End Function

    ''' <summary>
    ''' Takes a byte array containing an encoded reference number and decodes it to a string.
    ''' </summary>
    ''' <param name="EncodedRefNbr"></param>
    ''' <returns></returns>
    Protected Shared Function DecodeReferenceNbr(EncodedRefNbr As Byte()) As String
        ' Out-of-range bytes are dropped, and six consecutive digits must remain. A shorter array,
        ' a zero byte or a letter leaves fewer than six digits, so it throws.
        If EncodedRefNbr Is Nothing Then
            Throw New EPCFieldInvalidException(EncodingScheme, NameOf(ReferenceNumber), EncodedRefNbr, ZERO_LENGTH)
        ElseIf EncodedRefNbr.Length > MaxReferenceNumberLength Then
            Throw New EPCFieldOutOfRangeException(EncodingScheme, NameOf(ReferenceNumber), EncodedRefNbr, 1, MaxReferenceNumberLength)
        End If
        Dim res As String = String.Empty
        Try
            For Each b As Byte In EncodedRefNbr
                If (b >= MinChar And b <= MaxChar) Then
                    res += ChrW(b)
                End If
            Next
        Catch e As Exception
            Throw New EPCFieldInvalidException(EncodingScheme, NameOf(ReferenceNumber), EncodedRefNbr, "Invalid reference number character(s)")
        End Try
        If Not Regex.IsMatch(res, "([0-9]{6})") Then 'All digit characters only
            Throw New EPCFieldInvalidException(EncodingScheme, NameOf(ReferenceNumber), EncodedRefNbr, "Non numeric reference number")
        End If

        Return res
    End Function
    ''' <summary>
    ''' Non-empty and at most YearLength, so exactly one digit.
    ''' </summary>
    Protected Shared Function EncodeYear(Year As String) As Byte()
        If String.IsNullOrEmpty(Year) Then
            Throw New EPCFieldInvalidException(EncodingScheme, NameOf(Year), Year, ZERO_LENGTH)
        ElseIf Year.Length > YearLength Then
            Throw New EPCFieldOutOfRangeException(EncodingScheme, NameOf(Year), Year, MinYear, MaxYear)
        ElseIf Not Regex.IsMatch(Year, "[0-9]") Then 'For 1 char only, add: [1]
            Throw New EPCFieldInvalidException(EncodingScheme, NameOf(Year), Year)
        Else
            Return System.Text.ASCIIEncoding.UTF8.GetBytes(Year)
        End If
    End Function

    ''' <summary>
    ''' Only '0' to '9' survive, so a zero byte leaves "" and throws.
    ''' </summary>
    Protected Shared Function DecodeYear(EncodedYear As Byte()) As String
        If EncodedYear Is Nothing Then
            Throw New EPCFieldInvalidException(EncodingScheme, NameOf(Year), EncodedYear, ZERO_LENGTH)
        ElseIf EncodedYear.Length > YearLength Then
            Throw New EPCFieldOutOfRangeException(EncodingScheme, NameOf(Year), EncodedYear, 1, YearLength)
        End If
        Dim res As String = String.Empty
        Try
            For Each b As Byte In EncodedYear
                If (b >= MinChar And b <= MaxNumChar) Then
                    res += ChrW(b)
                End If
            Next
        Catch e As Exception
            Throw New EPCFieldInvalidException(EncodingScheme, NameOf(Year), EncodedYear, "Invalid reference number character(s)")
        End Try
        If Not Regex.IsMatch(res, "[0-9]") Then 'For 1 char only, add: [1]
            Throw New EPCFieldInvalidException(EncodingScheme, NameOf(Year), EncodedYear, "Non numeric year")
        End If

        Return res
    End Function

    ''' <summary>
    ''' The length cap of 2 and [0-9]{2} together allow exactly two digits: "7" is rejected and "07"
    ''' accepted. The 1 to 52 range is left to IsValid.
    ''' </summary>
    Protected Shared Function EncodeWeek(Week As String) As Byte()
        If String.IsNullOrEmpty(Week) Then
            Throw New EPCFieldInvalidException(EncodingScheme, NameOf(Week), Week, ZERO_LENGTH)
        ElseIf Week.Length > WeekLength Then
            Throw New EPCFieldOutOfRangeException(EncodingScheme, NameOf(Week), Week, MinWeek, MaxWeek)
        ElseIf Not Regex.IsMatch(Week, "[0-9]{2}") Then 'For 2 char only, add: [2]
            Throw New EPCFieldInvalidException(EncodingScheme, NameOf(Week), Week)
        Else
            Return System.Text.ASCIIEncoding.UTF8.GetBytes(Week)
        End If
    End Function

    ''' <summary>
    ''' Only digit bytes are kept, and two must remain.
    ''' </summary>
    Protected Shared Function DecodeWeek(EncodedWeek As Byte()) As String
        If EncodedWeek Is Nothing Then
            Throw New EPCFieldInvalidException(EncodingScheme, NameOf(Week), EncodedWeek, ZERO_LENGTH)
        ElseIf EncodedWeek.Length > WeekLength Then
            Throw New EPCFieldOutOfRangeException(EncodingScheme, NameOf(Week), EncodedWeek, 1, WeekLength)
        End If
        Dim res As String = String.Empty
        Try
            For Each b As Byte In EncodedWeek
                If (b >= MinChar And b <= MaxNumChar) Then
                    res += ChrW(b)
                End If
            Next
        Catch e As Exception
            Throw New EPCFieldInvalidException(EncodingScheme, NameOf(Week), EncodedWeek, "Invalid reference number character(s)")
        End Try
        If Not Regex.IsMatch(res, "[0-9]{2}") Then 'For 2 char only, add: [2]
            Throw New EPCFieldInvalidException(EncodingScheme, NameOf(Week), EncodedWeek, "Non numeric year")
        End If

        Return res
    End Function
    ''' <summary>
    ''' Exactly three digits are accepted: "5" throws and "005" passes.
    ''' </summary>
    Protected Shared Function EncodeReferenceSeqNbr(ReferenceSeqNbr As String) As Byte()
        If String.IsNullOrEmpty(ReferenceSeqNbr) Then
            Throw New EPCFieldInvalidException(EncodingScheme, NameOf(ReferenceSeqNbr), ReferenceSeqNbr, ZERO_LENGTH)
        ElseIf ReferenceSeqNbr.Length > ReferenceSeqNbrLength Then
            Throw New EPCFieldOutOfRangeException(EncodingScheme, NameOf(ReferenceSeqNbr), ReferenceSeqNbr, MinReferenceSeqNbr, MaxReferenceSeqNbr)
        ElseIf Not Regex.IsMatch(ReferenceSeqNbr, "([0-9]{3})") Then 'For 3 chars ONLY, add reduced number: [2,3]
            Throw New EPCFieldInvalidException(EncodingScheme, NameOf(ReferenceSeqNbr), ReferenceSeqNbr)
        Else
            Return System.Text.ASCIIEncoding.UTF8.GetBytes(ReferenceSeqNbr)
        End If
    End Function

    ''' <summary>
    ''' Only digit bytes are kept, and three consecutive digits must remain.
    ''' </summary>
    Protected Shared Function DecodeReferenceSeqNbr(EncodedReferenceSeqNbr As Byte()) As String
        If EncodedReferenceSeqNbr Is Nothing Then
            Throw New EPCFieldInvalidException(EncodingScheme, NameOf(ReferenceSeqNbr), EncodedReferenceSeqNbr, ZERO_LENGTH)
        ElseIf EncodedReferenceSeqNbr.Length > ReferenceSeqNbrLength Then
            Throw New EPCFieldOutOfRangeException(EncodingScheme, NameOf(ReferenceSeqNbr), EncodedReferenceSeqNbr, 1, ReferenceSeqNbrLength)
        End If
        Dim res As String = String.Empty
        Try
            For Each b As Byte In EncodedReferenceSeqNbr
                If (b >= MinChar And b <= MaxNumChar) Then
                    res += ChrW(b)
                End If
            Next
        Catch e As Exception
            Throw New EPCFieldInvalidException(EncodingScheme, NameOf(ReferenceSeqNbr), EncodedReferenceSeqNbr, "Invalid reference number sequence character(s)")
        End Try
        If Not Regex.IsMatch(res, "([0-9]{3})") Then 'For 3 chars ONLY, add reduced number: [2,3]
            Throw New EPCFieldInvalidException(EncodingScheme, NameOf(ReferenceSeqNbr), EncodedReferenceSeqNbr, "Non numeric reference number sequence")
        End If
        Return res
    End Function
    ''' <summary>
    ''' One or two characters with at least one letter or digit. Exceptions name LineNumber even
    ''' when SequenceNbr uses this encoder.
    ''' </summary>
    Protected Shared Function EncodeFieldValue(FieldValue As String) As Byte()
        If String.IsNullOrEmpty(FieldValue) Then
            Throw New EPCFieldInvalidException(EncodingScheme, NameOf(LineNumber), FieldValue, ZERO_LENGTH)
        ElseIf FieldValue.Length > MaxFieldCharLength Then
            Throw New EPCFieldOutOfRangeException(EncodingScheme, NameOf(LineNumber), FieldValue, 1, MaxFieldCharLength)
        ElseIf Not Regex.IsMatch(FieldValue, "([0-9a-zA-Z]{1,2})") Then 'For 2 chars ONLY, add reduced number: [1,2]
            Throw New EPCFieldInvalidException(EncodingScheme, NameOf(LineNumber), FieldValue)
        End If

        ' Store the field across the bytes (filling from right to left)
        Dim result() As Byte = System.Text.ASCIIEncoding.UTF8.GetBytes(FieldValue)
        ' A single character is padded on the left with one zero byte (New Byte(0) {} has one
        ' element), so "7" becomes &H00 &H37, right-aligned in the two-byte field.
        If result.Length < 2 Then
            result = ArrayEx.Concat(New Byte(MaxFieldCharLength - result.Length - 1) {}, result)
        End If
        Return result

    End Function
    ''' <summary>
    ''' The zero padding byte lies below MinChar and is dropped, so &amp;H00 &amp;H37 decodes back
    ''' to "7". Two printable bytes give two characters.
    ''' </summary>
    Protected Shared Function DecodeFieldValue(EncodedFieldValue As Byte()) As String
        If EncodedFieldValue Is Nothing Then
            Throw New EPCFieldInvalidException(EncodingScheme, NameOf(LineNumber), EncodedFieldValue, ZERO_LENGTH)
        ElseIf EncodedFieldValue.Length > MaxFieldCharLength Then
            Throw New EPCFieldOutOfRangeException(EncodingScheme, NameOf(LineNumber), EncodedFieldValue, 1, MaxFieldCharLength)
        End If
        Dim res As String = ""
        Try
            For Each b As Byte In EncodedFieldValue
                If (b >= MinChar And b <= MaxChar) Then
                    res += ChrW(b)
                End If
            Next
        Catch e As Exception
            Throw New EPCFieldInvalidException(EncodingScheme, NameOf(LineNumber), EncodedFieldValue, "Invalid character(s)")
        End Try
        If Not Regex.IsMatch(res, "([0-9a-zA-Z]{1,2})") Then 'For 2 chars ONLY, add reduced number: [1,2]
            Throw New EPCFieldInvalidException(EncodingScheme, NameOf(LineNumber), EncodedFieldValue, "Invalid block/member string")
        End If
        Return res
    End Function

#End Region

#Region "Construction"
    ''' <summary>
    ''' The PC comes from the filter and the EPC words start as a zeroed buffer. The fields are then
    ''' written in order, and any encoder exception aborts construction. Year, Week and
    ''' ReferenceSeqNbr need no separate write because ReferenceNumber fills their bytes. Filters 3
    ''' to 7 are accepted here.
    ''' </summary>
    Public Sub New(FilterValue As FilterValues, TagType As String, ItemType As String, ReferenceNumber As String, LineNumber As String, SequenceNbr As String)
        MyBase.New
        ValidateFilterValue(FilterValue)
        ' This runs before the field setters, so the tag has its bit count, PC and zeroed words by
        ' the time they write.
        MyBase.InitMelleLioTag(Alvinix128.NumBits, FilterValueToGen2PC(FilterValue), New UInt16(WordsForNumBits(Alvinix128.NumBits) - 1) {})
        Me.TagType = TagType
        ' Clears the reserved bytes, which IsValid requires to be 0.
        Me.Reserved_1 = 0
        Me.ItemType = ItemType
        Me.ReferenceNumber = ReferenceNumber
        Me.LineNumber = LineNumber
        Me.SequenceNbr = SequenceNbr
    End Sub

    ''' <summary>
    ''' SerialNbr is the 11 characters that follow the tag type: ItemType (1), ReferenceNumber (6),
    ''' LineNumber (2) and SequenceNbr (2).
    ''' </summary>
    Public Sub New(FilterValue As FilterValues, TagType As String, SerialNbr As String)
        ' VB evaluates the arguments left to right, so CheckedSerialNbr runs before any Substring
        ' call. Null or wrong-length input therefore throws EPCFieldInvalidException rather than
        ' failing inside Substring. The check sits inside the call because Me.New must be the
        ' first statement.
        Me.New(FilterValue, TagType, CheckedSerialNbr(SerialNbr).Substring(0, 1), SerialNbr.Substring(1, 6), SerialNbr.Substring(7, 2), SerialNbr.Substring(9, 2))
    End Sub

    Private Shared Function CheckedSerialNbr(SerialNbr As String) As String
        If SerialNbr Is Nothing OrElse SerialNbr.Length <> 11 Then Throw New EPCFieldInvalidException(EncodingScheme, NameOf(SerialNbr), SerialNbr)
        Return SerialNbr
    End Function

    ''' <summary>
    ''' Used by TryCreateValid. The PC is checked here, but the EPC words are passed on without a
    ''' length check.
    ''' </summary>
    Protected Friend Sub New(Gen2PC As UInt16, EPCData As UInt16())
        MyBase.New
        Dim AFI = GetAFIFromPC(Gen2PC)
        ' Only AFI &H08 to &H0A pass, which is what FilterValueToAFI produces for SingleItem,
        ' Grouping and Pallet. Filters 3 to 7 pass ValidateFilterValue but are refused here. The
        ' check runs before InitMelleLioTag, so a rejected header never initialises the tag.
        If ((AFI < &H8) OrElse (AFI > (&H8 Or 2))) Then
            Throw New ArgumentException(String.Format("Tag not numeric Gen2 PC={0} A=0x{1} is not a numeric Alvinix header.", Gen2PC, AFI), NameOf(Gen2PC))
        End If
        MyBase.InitMelleLioTag(Alvinix128.NumBits, Gen2PC, EPCData)
    End Sub
#End Region

End Class
End Namespace
