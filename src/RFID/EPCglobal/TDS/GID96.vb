' Models two EPC tag encodings, GID-96 and GRAI-170, as subclasses of EPCTag. Their properties
' read and write bit ranges of the tag's memory through the base class's GetEPCField and
' SetEPCField. Each class builds a Tag URI regex from sub-field patterns, and its shared
' ParseEPCTagUri checks a URI against that regex, splits out the fields and hands them to the
' public constructor, which writes them into memory one property at a time. GetEncodingString and
' GetGS1IdString rebuild the dotted field text from those same properties. Comparison and equality
' both go through EPCMemory.Compare, and the protected overrides pass the scheme name and URI type
' names to the base class.
Imports System.Text.RegularExpressions

Namespace RFID.EPCglobal.TDS

        ''' <summary>
        ''' Represents an EPCglobal GID-96 EPC Tag
        ''' </summary>
        <CLSCompliant(False)>
        Public Class GID96
            Inherits EPCTag
            Implements IComparable(Of GID96), IEquatable(Of GID96)


            ''' <summary>
            ''' Represents the header value for GID-96 EPC Tags.
            ''' </summary>
            Public Const HeaderValue As Byte = &H35 'Hex 35, Decimal 53

            ''' <summary>
            ''' Represents the number of bits used to encode a GID-96 EPC.
            ''' </summary>
            Public Const EncodingLength As Integer = 96 'bits

            ''' <summary>
            ''' Represents name of the encoding scheme for the GID-96 EPC.
            ''' </summary>
            Public Const EncodingScheme As String = "GID-96"

            ''' <summary>
            ''' Represents the "type" value that is used to identify a GID-96 EPC Tag 
            ''' in the URI/XML representation of an EPC Tag.
            ''' </summary>
            Public Const UriEPCTagType As String = "gid-96"

            ''' <summary>
            ''' Represents the "type" value that is used to identify a the Pure Identity 
            ''' URI/XML representation of an ID code for a GID-96 EPC Tag.
            ''' </summary>
            Public Const UriPureIdType As String = "gid"


            'Tag Data Sub-Fields
            Protected Const RegexPattern_GeneralManagerNumber As String = "(0|[1-9][0-9]{0,8})"
            ''' <summary>
            ''' Each of the three sub-field patterns allows either a lone 0 or a number with no
            ''' leading zeros, with at most 9, 8 and 11 digits. Those are the digit counts of the
            ''' maximum values below: 268,435,455, 16,777,215 and 68,719,476,735.
            ''' </summary>
            Protected Const RegexPattern_ObjectClass As String = "(0|[1-9][0-9]{0,7})"
            Protected Const RegexPattern_SerialNumber As String = "(0|[1-9][0-9]{0,10})"

            ''' <summary>
            ''' Regular expression used to match over GID-96 EPC Tag Data
            ''' </summary>
            Public Const UriEPCTagBodyRegexPattern As String = "" & RegexPattern_GeneralManagerNumber & "\." & RegexPattern_ObjectClass & "\." & RegexPattern_SerialNumber

            ''' <summary>
            ''' Regular expression used to match whether or not a string 
            ''' encoding a Tag URI is encoded with GID-96.
            ''' </summary>
            Public Const UriEPCTagEncodingRegexPattern As String = "^urn:epc:tag:" & UriEPCTagType & ":" & UriEPCTagBodyRegexPattern & "$"

            ''' <summary>
            ''' Each maximum is the largest value that fits the field's bit width (2^28-1, 2^24-1
            ''' and 2^36-1), matching the bit counts that follow.
            ''' </summary>
            Public Const MinGeneralManagerNumber As ULong = &H0 'decimal 0
            Public Const MaxGeneralManagerNumber As ULong = &HFFFFFFF 'decimal 268,435,455
            Public Const MinObjectClass As ULong = &H0 'decimal 0
            Public Const MaxObjectClass As ULong = &HFFFFFF 'decimal 16,777,215
            Public Const MinSerialNumber As ULong = &H0 'decimal 0
            Public Const MaxSerialNumber As ULong = &HFFFFFFFFF 'decimal 68,719,476,735

            ''' <summary>
            ''' Fields are packed from the low end: SerialNumber takes bits 35..0, ObjectClass
            ''' 59..36 and GeneralManagerNumber 87..60. That is 88 bits, which leaves the top 8 of
            ''' the 96 bits outside these properties.
            ''' </summary>
            Protected Const GeneralManagerNumberBits As Integer = 28
            Protected Const ObjectClassBits As Integer = 24
            Protected Const SerialNumberBits As Integer = 36


            ''' <param name="GeneralManagerNumber">The numeric General Manager Number (EPC Manager Prefix)</param>
            ''' <param name="ObjectClass">The numeric Object Class</param>
            ''' <param name="SerialNumber">The numeric Serial Number</param>
            Public Sub New(ByVal GeneralManagerNumber As ULong, ByVal ObjectClass As ULong, ByVal SerialNumber As ULong)
                ' The base is sized and given the header first, so the three property setters
                ' below write into memory that already exists.
                MyBase.New(GID96.EncodingLength, GID96.HeaderValue)
                Me.GeneralManagerNumber = GeneralManagerNumber
                Me.ObjectClass = ObjectClass
                Me.SerialNumber = SerialNumber
            End Sub


            ''' <summary>The numeric General Manager Number (EPC Manager Prefix)</summary>
            Public Property GeneralManagerNumber As ULong
                Get
                    ' The high bit is 28+24+36-1 = 87 and the low bit is 36+24 = 60, a 28-bit
                    ' span. The getter and setter must use identical bounds, or a written value
                    ' would be read back from different bits.
                    Return GetEPCField("GeneralManagerNumber", GID96.GeneralManagerNumberBits + GID96.ObjectClassBits + GID96.SerialNumberBits - 1, GID96.SerialNumberBits + GID96.ObjectClassBits, MinGeneralManagerNumber, MaxGeneralManagerNumber)
                End Get
                Set(ByVal value As ULong)
                    SetEPCField("GeneralManagerNumber", GID96.GeneralManagerNumberBits + GID96.ObjectClassBits + GID96.SerialNumberBits - 1, GID96.SerialNumberBits + GID96.ObjectClassBits, MinGeneralManagerNumber, MaxGeneralManagerNumber, value)
                End Set
            End Property

            ''' <summary>The numeric Object Class</summary>
            Public Property ObjectClass As ULong
                Get
                    ' Bits 24+36-1 = 59 down to 36, directly above the serial number.
                    Return GetEPCField("ObjectClass", GID96.ObjectClassBits + GID96.SerialNumberBits - 1, GID96.SerialNumberBits, MinObjectClass, MaxObjectClass)
                End Get
                Set(ByVal value As ULong)
                    SetEPCField("ObjectClass", GID96.ObjectClassBits + GID96.SerialNumberBits - 1, GID96.SerialNumberBits, MinObjectClass, MaxObjectClass, value)
                End Set
            End Property

            ''' <summary>The numeric Serial Number</summary>
            Public Property SerialNumber As ULong
                Get
                    ' Bits 35 down to 0, the lowest 36 bits.
                    Return GetEPCField("SerialNumber", GID96.SerialNumberBits - 1, 0, MinSerialNumber, MaxSerialNumber)
                End Get
                Set(ByVal value As ULong)
                    SetEPCField("SerialNumber", GID96.SerialNumberBits - 1, 0, MinSerialNumber, MaxSerialNumber, value)
                End Set
            End Property

            ''' <summary>
            ''' For GID-96 the tag URI body and the GS1 ID string are the same text, since there is
            ''' no filter or partition field to prepend.
            ''' </summary>
            Public Overrides Function GetEncodingString() As String
                Return GetGS1IdString()
            End Function

            Public Overrides Function GetGS1IdString() As String
                ' Numbers are written without padding, so fields 1, 2 and 3 give "1.2.3", the same
                ' shape the URI regex accepts with no leading zeros.
                Return GeneralManagerNumber.ToString & "." & ObjectClass.ToString & "." & SerialNumber.ToString
            End Function

#Region "Implimentation of IComparable(Of GID96)"
            ''' <summary>
            ''' A non-EPCEncoding argument becomes Nothing through TryCast and is passed on to
            ''' Compare as Nothing, rather than raising a cast error.
            ''' </summary>
            Public Overloads Function CompareTo(ByVal obj As Object) As Integer
                Return Compare(Me, TryCast(obj, EPCEncoding))
            End Function
            Public Overloads Function CompareTo(ByVal other As GID96) As Integer Implements System.IComparable(Of GID96).CompareTo
                Return Compare(Me, other)
            End Function
#End Region

#Region "Implimentation of IEquatable(Of GID96)"
            ''' <summary>
            ''' Equality is defined as a zero comparison result, so Equals and CompareTo always
            ''' agree.
            ''' </summary>
            Public Overloads Function Equals(ByVal other As GID96) As Boolean Implements System.IEquatable(Of GID96).Equals
                Return (0 = Compare(Me, other))
            End Function
            ''' <summary>
            ''' Takes EPCEncoding rather than GID96, so ordering and equality are decided entirely
            ''' by EPCMemory.Compare on the underlying encodings.
            ''' </summary>
            Public Shared Overloads Function Compare(ByVal v1 As EPCEncoding, ByVal v2 As EPCEncoding) As Integer
                Return EPCMemory.Compare(v1, v2)
            End Function
#End Region

            Public Shared Overloads Function ParseEPCTagUri(ByVal Uri As String) As EPCTag
                ' The anchored pattern allows no ':' in the body and requires exactly two dots in
                ' it, so the splits below always yield five URI parts and three body parts.
                If (Regex.Match(Uri, UriEPCTagEncodingRegexPattern).Success) Then
                    ' Example: "urn:epc:tag:gid-96:5.17.42" splits into urn, epc, tag, gid-96 and
                    ' 5.17.42, so element 4 is the body.
                    Dim EPCTagUriParts As String() = Uri.Split(":"c)
                    Dim EPCTagBodyParts As String() = EPCTagUriParts(4).Split("."c)
                    ' The regex limits each field to at most 11 digits, which always fits a ULong,
                    ' so these conversions cannot overflow.
                    Dim GeneralManagerNumberValue As ULong = CType(EPCTagBodyParts(0), ULong)
                    Dim ObjectClass As ULong = CType(EPCTagBodyParts(1), ULong)
                    Dim SerialNumber As ULong = CType(EPCTagBodyParts(2), ULong)
                    Return New GID96(GeneralManagerNumberValue, ObjectClass, SerialNumber)
                Else
                    ' Any string that fails the pattern, including a URI for a different scheme,
                    ' is reported with the scheme name and the rejected text.
                    Throw New EPCUriInvalidException(EncodingScheme, Uri)
                End If
            End Function

            ''' <summary>
            ''' Builds a tag from raw memory (the Gen2 PC word plus 16-bit EPC words) instead of
            ''' from field values, initialising the base with the GID-96 length and header.
            ''' </summary>
            Protected Friend Sub New(ByVal Gen2PC As UShort, ByVal EPCData() As UShort)
                MyBase.New()
                Me.InitEPCTag(GID96.EncodingLength, Gen2PC, EPCData, GID96.HeaderValue)
            End Sub


            ''' <summary>
            ''' These three overrides let shared EPCTag code report this subclass's scheme name and
            ''' URI type strings.
            ''' </summary>
            Protected Overrides ReadOnly Property _EncodingScheme As String
                Get
                    Return GID96.EncodingScheme
                End Get
            End Property

            Protected Overrides ReadOnly Property _UriEPCTagType As String
                Get
                    Return GID96.UriEPCTagType
                End Get
            End Property

            Protected Overrides ReadOnly Property _UriPureIdType As String
                Get
                    Return GID96.UriPureIdType
                End Get
            End Property

        End Class

        ''' <summary>
        ''' A GRAI-170 tag's 170 bits hold a 3-bit filter, a 3-bit partition, a 44-bit company
        ''' prefix and asset type pair split by the partition, and a 112-bit serial number field.
        ''' Unlike GID-96, the company prefix and asset type positions move with the partition
        ''' value.
        ''' </summary>
        <CLSCompliant(False)>
        Public Class GRAI170
            Inherits EPCTag
            Implements IComparable(Of GRAI170), IEquatable(Of GRAI170)

            ''Values for the "Filter Value" EPC Tag Data Sub-Field
            Public Enum FilterValues As Byte
                ''' <summary>
                ''' Only 0 has a meaning here; 1 to 7 are placeholders, so every value the 3-bit
                ''' field can hold has a name.
                ''' </summary>
                AllOthers = 0
                _Reserved_1 = 1
                _Reserved_2 = 2
                _Reserved_3 = 3
                _Reserved_4 = 4
                _Reserved_5 = 5
                _Reserved_6 = 6
                _Reserved_7 = 7
            End Enum

            ''' <summary>
            ''' Bit positions below are written as 169 minus an offset, 169 being the highest bit of
            ''' the 170.
            ''' </summary>
            Public Const HeaderValue As Byte = &H37 'Hex 37, Decimal 55
            Public Const EncodingLength As Integer = 170 'bits

            ''' <summary>
            ''' Represents name of the encoding scheme for the GRAI-170 EPC.
            ''' </summary>
            Public Const EncodingScheme As String = "GRAI-170"

            ''' <summary>
            ''' Represents the "type" value that is used to identify a GRAI-170 EPC Tag 
            ''' in the URI/XML representation of an EPC Tag.
            ''' </summary>
            Public Const UriEPCTagType As String = "grai-170"

            ''' <summary>
            ''' Represents the "type" value that is used to identify a the Pure Identity 
            ''' URI/XML representation of an ID code for a GRAI-170 EPC Tag.
            ''' </summary>
            Public Const UriPureIdType As String = "grai"

            'Tag Data Sub-Fields
            Protected Const RegexPattern_FilterValue As String = "[0-7]"
            ''' <summary>
            ''' Each alternative pairs a company prefix of 12 down to 6 digits with an asset type
            ''' that fills the rest of 12 digits. With a 12-digit prefix the asset type is empty, so
            ''' the URI body contains "..", as in "0.123456789012..X1".
            ''' </summary>
            Protected Const RegexPattern_CompanyPrefix_AND_AssetType As String = "([0-9]{12}\.|[0-9]{11}\.[0-9]{1}|[0-9]{10}\.[0-9]{2}|[0-9]{9}\.[0-9]{3}|[0-9]{8}\.[0-9]{4}|[0-9]{7}\.[0-9]{5}|[0-9]{6}\.[0-9]{6})"
            ''' <summary>
            ''' Serial numbers are 1 to 16 characters from the listed ranges, which include '.' and
            ''' ':', so parsing must limit how far it splits on those characters.
            ''' </summary>
            Protected Const RegexPattern_SerialNumber As String = "([!""%-/0-9:-?A-Z_a-z]{1,16})"

            ''' <summary>
            ''' Regular expression used to match over GRAI-170 EPC Tag Data
            ''' </summary>
            Public Const UriEPCTagBodyRegexPattern As String = "" & RegexPattern_FilterValue & "\." & RegexPattern_CompanyPrefix_AND_AssetType & "\." & RegexPattern_SerialNumber

            ''' <summary>
            ''' Regular expression used to match whether or not a string 
            ''' encoding a Tag URI is encoded with GRAI-170.
            ''' </summary>
            Public Const UriEPCTagEncodingRegexPattern As String = "^urn:epc:tag:" & UriEPCTagType & ":" & UriEPCTagBodyRegexPattern & "$"

            ''' <summary>
            ''' Partition values 0 to 6 index the seven-entry tables below. Company prefix and asset
            ''' type maxima are not constants because they depend on the partition.
            ''' </summary>
            Public Const MinFilterValue As Byte = 0 'decimal 0
            Public Const MaxFilterValue As Byte = 7 'decimal 7
            Public Const MinPartitionValue As Byte = 0 'decimal 0
            Public Const MaxPartitionValue As Byte = 6 'decimal 6
            Public Const MinCompanyPrefix As ULong = &H0 'decimal 0
            Public Const MinAssetType As ULong = &H0 'decimal 0
            Public Const MinSerialNumberLength As Integer = 1
            Public Const MaxSerialNumberLength As Integer = 16

            ''' <summary>
            ''' The company prefix and asset type always share 44 bits and 12 decimal digits between
            ''' them; the partition decides the split.
            ''' </summary>
            Protected Const TotalDataBits As Integer = 44
            Protected Const TotalDataDigits As Integer = 12

            'Partition Table entries for GRAI-170
            Protected Shared ReadOnly CompanyPrefixNumBitsTable() As Integer = {40, 37, 34, 30, 27, 24, 20}
            ''' <summary>
            ''' Both tables are indexed by partition value: partition 0 gives a 40-bit, 12-digit
            ''' prefix and partition 6 a 20-bit, 6-digit prefix. The asset type gets the remainder,
            ''' so partition 3 gives a 30-bit, 9-digit prefix and a 14-bit, 3-digit asset type (max
            ''' 999).
            ''' </summary>
            Protected Shared ReadOnly CompanyPrefixLengthTable() As Integer = {TotalDataDigits, 11, 10, 9, 8, 7, 6}


            ''' <summary>
            ''' Setter order matters: PartitionValue must be set before CompanyPrefix and AssetType,
            ''' because their bit positions and maxima are derived from it. Changing the partition
            ''' afterwards would clear them.
            ''' </summary>
            Public Sub New(ByVal FilterValue As Byte, ByVal PartitionValue As Byte, ByVal CompanyPrefix As ULong, ByVal AssetType As ULong, ByVal SerialNumber As String)
                MyBase.New(GRAI170.EncodingLength, GRAI170.HeaderValue)
                Me.FilterValue = FilterValue
                Me.PartitionValue = PartitionValue
                Me.CompanyPrefix = CompanyPrefix
                Me.AssetType = AssetType
                Me.SerialNumber = SerialNumber
            End Sub


            Public Property FilterValue As Byte
                Get
                    ' The filter occupies bits 161 down to 159, the 3 bits just below the top 8.
                    Return GetEPCField("FilterValue", 169 - 8, 169 - 10, MinFilterValue, MaxFilterValue)
                End Get
                Set(ByVal value As Byte)
                    SetEPCField("FilterValue", 169 - 8, 169 - 10, MinFilterValue, MaxFilterValue, value)
                End Set
            End Property
            Public Property PartitionValue As Byte
                Get
                    ' The partition occupies bits 158 down to 156.
                    Return GetEPCField("PartitionValue", 169 - 11, 169 - 13, MinPartitionValue, MaxPartitionValue)
                End Get
                Protected Set(ByVal value As Byte)
                    ' When the value is unchanged nothing is written, so re-setting the same
                    ' partition keeps the existing company prefix and asset type. Otherwise both
                    ' fields are zeroed while the old partition is still stored, so the zeros land
                    ' on the old layout's bits. Without this, leftover bits would be reread under
                    ' the new split as different numbers.
                    If value <> Me.PartitionValue Then
                        '*THEN* we need to clear out the subsequent bit fields
                        Me.CompanyPrefix = 0
                        Me.AssetType = 0
                        ' Written last, after the clears, so the new split starts with zeroed data
                        ' bits.
                        SetEPCField("PartitionValue", 169 - 11, 169 - 13, MinPartitionValue, MaxPartitionValue, value)
                    End If
                End Set
            End Property
            Public Property CompanyPrefix As ULong
                Get
                    ' Starts at bit 155 and spans CompanyPrefixNumBits bits: bits 155..116 for
                    ' partition 0, and 155..136 for partition 6.
                    Return GetEPCField("CompanyPrefix", 169 - 14, 169 - 14 - CompanyPrefixNumBits + 1, MinCompanyPrefix, MaxCompanyPrefix)
                End Get
                Set(ByVal value As ULong)
                    SetEPCField("CompanyPrefix", 169 - 14, 169 - 14 - CompanyPrefixNumBits + 1, MinCompanyPrefix, MaxCompanyPrefix, value)
                End Set
            End Property

            Public Property AssetType As ULong
                Get
                    ' Runs from just below the company prefix down to bit 112, so its width is 44
                    ' minus the prefix bits; for partition 0 that is bits 115..112, 4 bits.
                    Return GetEPCField("AssetType", 169 - 14 - CompanyPrefixNumBits, 169 - 57, MinAssetType, MaxAssetType)
                End Get
                Set(ByVal value As ULong)
                    SetEPCField("AssetType", 169 - 14 - CompanyPrefixNumBits, 169 - 57, MinAssetType, MaxAssetType, value)
                End Set
            End Property

            Public Property SerialNumber As String
                Get
                    ' The serial field spans bits 111 down to 0, 112 bits, which equals 16
                    ' characters times the 7 passed here; decoding goes through
                    ' DecodeSerialNumber.
                    Return GetEPCField("SerialNumber", 169 - 58, 169 - 169, 7, AddressOf DecodeSerialNumber)
                End Get
                Set(ByVal value As String)
                    ' Encoding goes through EncodeSerialNumber, which trims, validates and sizes
                    ' the bytes before anything is written.
                    SetEPCField("SerialNumber", 169 - 58, 169 - 169, 7, AddressOf EncodeSerialNumber, value)
                End Set
            End Property

            ''' <summary>
            ''' These derived values read the stored partition each time, so they change as soon as
            ''' PartitionValue changes.
            ''' </summary>
            Public ReadOnly Property MaxCompanyPrefix As ULong
                Get
                    Return GetMaxCompanyPrefix(Me.PartitionValue)
                End Get
            End Property
            Public ReadOnly Property CompanyPrefixNumBits As Integer
                Get
                    Return GetCompanyPrefixNumBits(Me.PartitionValue)
                End Get
            End Property
            Public ReadOnly Property CompanyPrefixLength As Integer
                Get
                    Return GetCompanyPrefixLength(Me.PartitionValue)
                End Get
            End Property

            Public ReadOnly Property MaxAssetType As ULong
                Get
                    Return GetMaxAssetType(Me.PartitionValue)
                End Get
            End Property
            Public ReadOnly Property AssetTypeNumBits As Integer
                Get
                    Return GetAssetTypeNumBits(Me.PartitionValue)
                End Get
            End Property
            Public ReadOnly Property AssetTypeLength As Integer
                Get
                    Return GetAssetTypeLength(Me.PartitionValue)
                End Get
            End Property


            ''' <summary>
            ''' The tag URI body is the filter value followed by the GS1 ID, e.g. "3." +
            ''' "1234567.00042.A1".
            ''' </summary>
            Public Overrides Function GetEncodingString() As String
                Return Me.FilterValue.ToString & "." & Me.GetGS1IdString
            End Function

            Public Overrides Function GetGS1IdString() As String
                Dim CompanyPrefixLen As Integer = Me.CompanyPrefixLength
                ' The asset type's digit count is whatever the prefix leaves of 12 digits, which
                ' is 0 for partition 0.
                Dim AssetTypeLen As Integer = TotalDataDigits - Me.CompanyPrefixLength

                ' The "D" format pads with leading zeros to the partition's digit count, restoring
                ' zeros the numeric value lost. For example, partition 5 with prefix 1234567 and
                ' asset type 42 gives "1234567." and then "00042".
                Dim GS1Id As String = Me.CompanyPrefix.ToString("D" & CompanyPrefixLen.ToString) & "."
                ' With a 12-digit prefix nothing is added here, giving "prefix..serial", the form
                ' the URI regex expects.
                If (AssetTypeLen > 0) Then GS1Id &= Me.AssetType.ToString("D" & AssetTypeLen.ToString)
                GS1Id &= "." & Me.SerialNumber
                Return GS1Id
            End Function


#Region "Implimentation of IComparable(Of GRAI170)"
            ''' <summary>
            ''' As in GID96, a non-EPCEncoding argument reaches Compare as Nothing.
            ''' </summary>
            Public Overloads Function CompareTo(ByVal obj As Object) As Integer
                Return Compare(Me, TryCast(obj, EPCEncoding))
            End Function
            Public Overloads Function CompareTo(ByVal other As GRAI170) As Integer Implements System.IComparable(Of GRAI170).CompareTo
                Return Compare(Me, other)
            End Function
#End Region

#Region "Implimentation of IEquatable(Of GRAI170)"
            ''' <summary>
            ''' Equality is a zero result from the same Compare, keeping Equals consistent with
            ''' CompareTo.
            ''' </summary>
            Public Overloads Function Equals(ByVal other As GRAI170) As Boolean Implements System.IEquatable(Of GRAI170).Equals
                Return (0 = Compare(Me, other))
            End Function
            ''' <summary>
            ''' Delegates to EPCMemory.Compare on the encodings, so the result does not go through
            ''' the GRAI-170 field properties.
            ''' </summary>
            Public Shared Overloads Function Compare(ByVal v1 As EPCEncoding, ByVal v2 As EPCEncoding) As Integer
                Return EPCMemory.Compare(v1, v2)
            End Function
#End Region

            Public Shared Overloads Function ParseEPCTagUri(ByVal Uri As String) As EPCTag
                ' The split limits below matter because serial numbers may contain ':' and '.'.
                If (Regex.Match(Uri, UriEPCTagEncodingRegexPattern).Success) Then
                    ' A limit of 5 keeps any ':' in the serial inside element 4.
                    Dim EPCTagUriParts() As String = Uri.Split(New Char() {":"c}, 5)
                    ' A limit of 4 yields filter, company prefix, asset type and serial, leaving
                    ' any '.' in the serial intact. For example, "0.123456789012..X1" gives 0,
                    ' 123456789012, an empty string and X1.
                    Dim EPCTagBodyParts() As String = EPCTagUriParts(4).Split(New Char() {"."c}, 4)
                    ' The regex guarantees a single digit from 0 to 7, so this implicit string
                    ' conversion fits a Byte.
                    Dim FilterValue As Byte = EPCTagBodyParts(0)
                    ' The prefix's digit count, leading zeros included, selects the partition: 12
                    ' digits give 0 and 6 digits give 6.
                    Dim PartitionValue As Byte = LookupPartitionValue(EPCTagBodyParts(1).Length)
                    ' Converting to a number drops leading zeros here; GetGS1IdString's padding
                    ' restores them.
                    Dim CompanyPrefix As ULong = EPCTagBodyParts(1)
                    Dim AssetType As ULong
                    ' An empty asset type only occurs with a 12-digit prefix and is stored as 0.
                    If EPCTagBodyParts(2) = "" Then AssetType = 0UL Else AssetType = CType(EPCTagBodyParts(2), ULong)
                    Dim SerialNumber As String = EPCTagBodyParts(3)
                    Return New GRAI170(FilterValue, PartitionValue, CompanyPrefix, AssetType, SerialNumber)
                Else
                    Throw New EPCUriInvalidException(EncodingScheme, Uri)
                End If
            End Function

            Public Shared Function GetMaxCompanyPrefix(ByVal PartitionValue As Int32) As ULong
                ' Computed as 10 raised to the prefix digit count, minus 1; for example, 7 digits
                ' gives 9,999,999.
                Return CType(10 ^ GetCompanyPrefixLength(PartitionValue), ULong) - 1UL
            End Function

            ''' <summary>
            ''' These lookups check the range first, so an out-of-range partition raises
            ''' EPCFieldOutOfRangeException instead of an array index error.
            ''' </summary>
            Public Shared Function GetCompanyPrefixNumBits(ByVal PartitionValue As Int32) As Integer
                VerifyPartitionValueIsInRange(PartitionValue)
                Return CompanyPrefixNumBitsTable(PartitionValue)
            End Function
            Public Shared Function GetCompanyPrefixLength(ByVal PartitionValue As Int32) As Integer
                VerifyPartitionValueIsInRange(PartitionValue)
                Return CompanyPrefixLengthTable(PartitionValue)
            End Function
            ''' <summary>
            ''' For partition 0 the asset type has 0 digits, so the maximum is 10^0 - 1 = 0 and only
            ''' 0 fits.
            ''' </summary>
            Public Shared Function GetMaxAssetType(ByVal PartitionValue As Int32) As ULong
                Return CType((10 ^ GetAssetTypeLength(PartitionValue)), ULong) - 1UL
            End Function
            ''' <summary>
            ''' These are the bits left over from the 44 shared bits; partition 6 gives 44 - 20 =
            ''' 24.
            ''' </summary>
            Public Shared Function GetAssetTypeNumBits(ByVal PartitionValue As Int32) As Integer
                VerifyPartitionValueIsInRange(PartitionValue)
                Return TotalDataBits - CompanyPrefixNumBitsTable(PartitionValue)
            End Function
            Public Shared Function GetAssetTypeLength(ByVal PartitionValue As Int32) As Integer
                VerifyPartitionValueIsInRange(PartitionValue)
                Return TotalDataDigits - CompanyPrefixLengthTable(PartitionValue)
            End Function
            ''' <summary>
            ''' Valid means GS1 alphanumeric content and a length from 1 to 16.
            ''' </summary>
            Public Shared Function IsValidSerialNumber(ByVal SerialNumber As String) As Boolean
                Return EPCTag.IsValidGS1Alphanum(SerialNumber) AndAlso (MinSerialNumberLength <= SerialNumber.Length And (SerialNumber.Length <= MaxSerialNumberLength))
            End Function
            ''' <summary>
            ''' Trimming happens before validation, so surrounding spaces neither count toward the
            ''' 16-character limit nor get encoded.
            ''' </summary>
            Public Shared Function EncodeSerialNumber(ByVal SerialNumber As String) As Byte()

                'Step 1: Trim the string to remove any leading or ending spaces
                SerialNumber = SerialNumber.Trim()

                'Step 2: Validate the string as far as its content is concerned.
                If (Not IsValidSerialNumber(SerialNumber)) Then
                    Throw New EPCFieldInvalidException(EncodingScheme, "SerialNumber", SerialNumber)
                End If

                'Step 3: Encode using GS1 Alphanum Character Code, using 16 characters
                Dim EncodedSerial() As Byte = EPCglobal.TDS.EPCTag.EncodeGS1Alphanum(SerialNumber)
                ' ReDim Preserve sizes the result to exactly 16 elements, so a shorter encoding is
                ' followed by zero bytes to fill the fixed serial field.
                ReDim Preserve EncodedSerial(MaxSerialNumberLength - 1)
                Return EncodedSerial
            End Function

            Public Shared Function DecodeSerialNumber(ByVal EncodedSerialNumber() As Byte) As String
                Dim serial As String = Nothing
                Try
                    ' Any failure inside the decoder is rethrown as EPCFieldInvalidException
                    ' carrying the raw bytes, so callers see one exception type for a bad field.
                    serial = EPCTag.DecodeGS1Alphanum(EncodedSerialNumber)
                Catch ex As Exception
                    Throw New EPCFieldInvalidException(EncodingScheme, "Decoded Serial Number", EncodedSerialNumber)
                End Try
                ' Decoded text is checked with the same rules as encoding, so a serial that could
                ' not have been written is rejected on read.
                If (Not IsValidSerialNumber(serial)) Then
                    Throw New EPCFieldInvalidException(EncodingScheme, "SerialNumber", serial)
                End If
                Return serial
            End Function

            ''' <summary>
            ''' Builds a tag from the Gen2 PC word and raw 16-bit EPC words, using the GRAI-170
            ''' length and header.
            ''' </summary>
            Protected Friend Sub New(ByVal Gen2PC As UShort, ByVal EPCData() As UShort)
                MyBase.New()
                Me.InitEPCTag(GRAI170.EncodingLength, Gen2PC, EPCData, GRAI170.HeaderValue)
            End Sub


            ''' <summary>
            ''' These overrides supply this scheme's name and URI types to shared EPCTag code.
            ''' </summary>
            Protected Overrides ReadOnly Property _EncodingScheme As String
                Get
                    Return GRAI170.EncodingScheme
                End Get
            End Property

            Protected Overrides ReadOnly Property _UriEPCTagType As String
                Get
                    Return GRAI170.UriEPCTagType
                End Get
            End Property

            Protected Overrides ReadOnly Property _UriPureIdType As String
                Get
                    Return GRAI170.UriPureIdType
                End Get
            End Property


            ''' <summary>
            ''' This inverts CompanyPrefixLengthTable: 12 minus the digit count gives the partition,
            ''' so 9 digits map to 3.
            ''' </summary>
            Protected Shared Function LookupPartitionValue(ByVal CompanyPrefixLength As Integer) As Byte
                Return CType(TotalDataDigits - CompanyPrefixLength, Byte)
            End Function
            Protected Shared Sub VerifyPartitionValueIsInRange(ByVal PartitionValue As Int32)
                ' The Int32 parameter means negative values are caught too; the 0 to 6 range
                ' matches the seven table entries.
                If (PartitionValue < MinPartitionValue Or PartitionValue > MaxPartitionValue) Then
                    Throw New EPCFieldOutOfRangeException(EncodingScheme, "PartitionValue", PartitionValue, MinPartitionValue, MaxPartitionValue)
                End If
            End Sub

        End Class


End Namespace
