Imports System.Text.RegularExpressions
Imports StringProtection.EncryptedStrings

Namespace RFID.EPCglobal.TDS
    ''' <summary>
    ''' A GRAI-96 tag is 96 bits, numbered from 95 down to 0. The header sits in bits 95..88 and the
    ''' Filter Value in 87..85. The Partition Value sits in 84..82. Company Prefix and Asset Type
    ''' share bits 81..38, and the Serial Number fills bits 37..0.
    ''' </summary>
    <CLSCompliant(False)>
    Public Class GRAI96
        Inherits EPCTag
        Implements IComparable(Of GRAI96)
        Implements IEquatable(Of GRAI96)

        ''' <summary>
        ''' The Filter Value field is 3 bits wide, so these eight members cover every value it can
        ''' hold.
        ''' </summary>
        Public Enum FilterValues As Byte
            AllOthers = 0
            _Reserved_1
            _Reserved_2
            _Reserved_3
            _Reserved_4
            _Reserved_5
            _Reserved_6
            _Reserved_7
        End Enum

        ''' <summary>
        ''' The value of the EPC header for an EPC Type 1 (GRAI-96).
        ''' </summary>
        Public Const HeaderValue As Byte = &H33

        ''' <summary>
        ''' The total number of bits as the EPC tag's encoding scheme specified.
        ''' </summary>
        Public Const EncodingLength As Integer = 96

        ''' <summary>
        ''' The EPC tag's encoding scheme.
        ''' </summary>
        Public Const EncodingScheme As String = "GRAI-96"

        ''' <summary>
        ''' The EPC tag's type used in Pure Identity EPC URIs.
        ''' </summary>
        Public Const UriEPCTagType As String = "grai-96"

        ''' <summary>
        ''' The EPC tag's 'pure-identity' pattern element.
        ''' </summary>
        Public Const UriPureIdType As String = "grai"

        ''' <summary>
        ''' The regex pattern to represent the Filter Value portion in the EPC tag URI body.
        ''' </summary>
        Protected Const RegexPattern_FilterValue As String = "[0-7]"

        ''' <summary>
        ''' The regex pattern to represent a concatenation of the Company Prefix and Asset Type
        ''' portions in the EPC tag URI body.
        ''' </summary>
        Protected Const RegexPattern_CompanyPrefix_AND_AssetType As String =
            "([0-9]{12}\.|[0-9]{11}\.[0-9]{1}|[0-9]{10}\.[0-9]{2}|[0-9]{9}\.[0-9]{3}|[0-9]{8}\.[0-9]{4}|[0-9]{7}\.[0-9]{5}|[0-9]{6}\.[0-9]{6})"

        ''' <summary>
        ''' The regex pattern to represent the Serial Number portion in the EPC tag URI body.
        ''' </summary>
        Protected Const RegexPattern_SerialNumber As String = "(0|[1-9][0-9]{0,11})"

        ''' <summary>
        ''' The regex pattern to represent the EPC tag URI body.
        ''' </summary>
        Public Const UriEPCTagBodyRegexPattern As String =
            RegexPattern_FilterValue & "\." & RegexPattern_CompanyPrefix_AND_AssetType & "\." & RegexPattern_SerialNumber

        ''' <summary>
        ''' The regex pattern to represent the EPC tag URI body with the preceding UriEPCTagType.
        ''' </summary>
        Public Const UriEPCTagEncodingRegexPattern As String =
            "^urn:epc:tag:" & UriEPCTagType & ":" & UriEPCTagBodyRegexPattern & "$"

        ''' <summary>
        ''' Minimum allowed value when setting the FilterValu portion of the tag.
        ''' </summary>
        Public Const MinFilterValue As Byte = 0

        ''' <summary>
        ''' Maximum allowed value when setting the FilterValue portion of the tag.
        ''' </summary>
        Public Const MaxFilterValue As Byte = 7

        ''' <summary>
        ''' Minimum allowed value when setting the Partition Value portion of the tag.
        ''' </summary>
        Public Const MinPartitionValue As Byte = 0

        ''' <summary>
        ''' Maximum allowed value when setting the Partition Value portion of the tag.
        ''' </summary>
        Public Const MaxPartitionValue As Byte = 6

        ''' <summary>
        ''' Minimum allowed numeric value in the Company Prefix portion.
        ''' </summary>
        Public Const MinCompanyPrefix As ULong = 0

        ''' <summary>
        ''' Minimum allowed numeric value in the Asset Type portion.
        ''' </summary>
        Public Const MinAssetType As ULong = 0

        ''' <summary>
        ''' Minimum allowed numeric value in the Serial Number portion.
        ''' </summary>
        Public Const MinSerialNumber As ULong = 0

        ''' <summary>
        ''' Maximum allowed numeric value in the Serial Number portion.
        ''' </summary>
        Public Const MaxSerialNumber As ULong = 274877906943UL

        ''' <summary>
        ''' The total number of bits after the first 8 bits, which hold the EPC header.
        ''' </summary>
        Protected Const TotalDataBits As Integer = 44

        ''' <summary>
        ''' The total number of digits/numbers, which include Company Prefix value and
        '''  Asset Type value.
        ''' </summary>
        Protected Const TotalDataDigits As Integer = 12

        ''' <summary>
        ''' The mapping table to convert Partition Value to number of bits
        '''  to represent the Company Prefix portion of the EPC tag.
        ''' </summary>
        Protected Shared ReadOnly CompanyPrefixNumBitsTable As Integer() = New Integer() {
            40, 37, 34, 30, 27, 24, 20
        }

        ''' <summary>
        ''' The mapping table to convert Partition Value to number of decimal digits
        '''  to represent the Company Prefix portion of the EPC tag.
        ''' </summary>
        Protected Shared ReadOnly CompanyPrefixLengthTable As Integer() = New Integer() {
            TotalDataDigits, 11, 10, 9, 8, 7, 6
        }

        ''' <summary>
        ''' Creates an instance of GRAI96 EPC tag.
        ''' </summary>
        ''' <param name="FilterValue">The Filter Value portion in the tag.</param>
        ''' <param name="PartitionValue">The Partition Value portion in the tag.</param>
        ''' <param name="CompanyPrefix">The Company Prefix portion in the tag.</param>
        ''' <param name="AssetType">The Asset Type portion in the tag.</param>
        ''' <param name="SerialNumber">The Serial Number portion in the tag.</param>
        Public Sub New(FilterValue As Byte, PartitionValue As Byte,
                       CompanyPrefix As ULong, AssetType As ULong, SerialNumber As ULong)
            ' PartitionValue is assigned before CompanyPrefix and AssetType. Changing it zeroes
            ' both fields, and their bit ranges and maximums depend on it. Assigning either field
            ' first would write it with the wrong layout or lose it.
            MyBase.New(EncodingLength, GRAI96.HeaderValue)

            Me.FilterValue = FilterValue
            Me.PartitionValue = PartitionValue
            Me.CompanyPrefix = CompanyPrefix
            Me.AssetType = AssetType
            Me.SerialNumber = SerialNumber
        End Sub

        ''' <summary>
        ''' The Filter Value portion in the tag.
        ''' </summary>
        Public Property FilterValue() As Byte
            Get
                ' Bits 87..85 give 3 bits, which matches the range 0..7.
                Return CByte(GetEPCField(DecryptString(8730), 87, 85, MinFilterValue, MaxFilterValue))
            End Get
            Set(value As Byte)
                SetEPCField(DecryptString(8730), 87, 85, MinFilterValue, MaxFilterValue, CULng(value))
            End Set
        End Property

        ''' <summary>
        ''' The Partition Value portion in the tag.
        ''' </summary>
        Public Property PartitionValue() As Byte
            Get
                ' Bits 84..82 can hold 0..7, but only 0..6 have entries in the partition tables.
                Return CByte(GetEPCField(DecryptString(49410), 84, 82, CULng(MinPartitionValue), CULng(MaxPartitionValue)))
            End Get
            Protected Set(value As Byte)
                ' Both fields together always span bits 81..38 under any partition. Zeroing them
                ' clears the whole span, so no bits from the old layout show up in the new fields.
                ' When the value is unchanged, nothing is cleared and both fields keep their
                ' contents.
                If value <> PartitionValue Then
                    'If we are switching to a different Partition Value then we need to reset the
                    '  related encoding fields to avoid overlap with the new partition's field
                    '  boundaries.
                    Me.CompanyPrefix = 0
                    Me.AssetType = 0
                    ' The fields are zeroed before this write, so they are cleared using the old
                    ' partition's boundaries and maximums.
                    SetEPCField(DecryptString(49410), 84, 82, CULng(MinPartitionValue), CULng(MaxPartitionValue), CULng(value))
                End If
            End Set
        End Property

        ''' <summary>
        ''' The Company Prefix portion in the tag.
        ''' </summary>
        Public Property CompanyPrefix() As ULong
            Get
                ' The low bit is 82 minus the field width. For partition 0 the field is 40 bits
                ' wide and uses bits 81..42. For partition 6 it is 20 bits wide and uses bits
                ' 81..62.
                Return GetEPCField(DecryptString(49444), 81, 82 - Me.CompanyPrefixNumBits, MinCompanyPrefix, MaxCompanyPrefix)
            End Get
            Set(value As ULong)
                SetEPCField(DecryptString(49444), 81, 82 - Me.CompanyPrefixNumBits, MinCompanyPrefix, MaxCompanyPrefix, value)
            End Set
        End Property

        ''' <summary>
        ''' The Asset Type portion in the tag.
        ''' </summary>
        Public Property AssetType() As ULong
            Get
                ' The field starts just below the Company Prefix and always ends at bit 38. Its
                ' width is 44 minus the prefix width: 4 bits for partition 0 and 24 bits for
                ' partition 6.
                Return GetEPCField(DecryptString(51806), 81 - Me.CompanyPrefixNumBits, 38, MinAssetType, MaxAssetType)
            End Get
            Set(value As ULong)
                SetEPCField(DecryptString(51806), 81 - Me.CompanyPrefixNumBits, 38, MinAssetType, MaxAssetType, value)
            End Set
        End Property

        ''' <summary>
        ''' The Serial Number portion in the tag.
        ''' </summary>
        Public Property SerialNumber() As ULong
            Get
                ' Bits 37..0 give 38 bits. MaxSerialNumber, 274877906943, equals 2^38 - 1.
                Return GetEPCField(DecryptString(44950), 37, 0, MinSerialNumber, MaxSerialNumber)
            End Get
            Set(value As ULong)
                SetEPCField(DecryptString(44950), 37, 0, MinSerialNumber, MaxSerialNumber, value)
            End Set
        End Property

        ''' <summary>
        ''' The maximum allowed numeric value in the Company Prefix portion based on the
        '''  Partition Value.
        ''' </summary>
        Public ReadOnly Property MaxCompanyPrefix() As ULong
            Get
                ' For partition 3 the prefix has 9 digits, so the maximum is 999999999.
                Return GRAI96.GetMaxCompanyPrefix(Me.PartitionValue)
            End Get
        End Property

        ''' <summary>
        ''' The number of bits used by the Company Prefix portion based on the
        '''  Partition Value.
        ''' </summary>
        Public ReadOnly Property CompanyPrefixNumBits() As Integer
            Get
                Return GRAI96.GetCompanyPrefixNumBits(Me.PartitionValue)
            End Get
        End Property

        ''' <summary>
        ''' The number of decimal digits used by the Company Prefix portion based
        '''  on the Partition Value.
        ''' </summary>
        Public ReadOnly Property CompanyPrefixLength() As Integer
            Get
                Return GRAI96.GetCompanyPrefixLength(Me.PartitionValue)
            End Get
        End Property

        ''' <summary>
        ''' The maximum allowed numeric value in the Asset Type portion based on the
        '''  Partition Value.
        ''' </summary>
        Public ReadOnly Property MaxAssetType() As ULong
            Get
                Return GRAI96.GetMaxAssetType(Me.PartitionValue)
            End Get
        End Property

        ''' <summary>
        ''' The number of bits used by the Asset Type portion based on the
        '''  Partition Value.
        ''' </summary>
        Public ReadOnly Property AssetTypeNumBits() As Integer
            Get
                Return GRAI96.GetAssetTypeNumBits(Me.PartitionValue)
            End Get
        End Property

        ''' <summary>
        ''' The number of digits used by the Asset Type portion based on the
        '''  Partition Value.
        ''' </summary>
        Public ReadOnly Property AssetTypeLength() As Integer
            Get
                Return GRAI96.GetAssetTypeLength(Me.PartitionValue)
            End Get
        End Property

        ''' <summary>
        ''' Returns tag encoding as numbers in text format.
        ''' </summary>
        ''' <returns>Tag encoding in number text format.</returns>
        Public Overrides Function GetEncodingString() As String
            ' The result looks like "filter.prefix.assettype.serial", the same body that
            ' ParseEPCTagUri reads back.
            Return Me.FilterValue.ToString & "." & Me.GetGS1IdString
        End Function

        ''' <summary>
        ''' Returns tag data as numeric values in text format.
        ''' </summary>
        ''' <returns>Tag data as numeric values in text format.</returns>
        Public Overrides Function GetGS1IdString() As String
            Dim CompanyPrefixLen As Integer = Me.CompanyPrefixLength
            ' The prefix and asset type digits always add up to 12. For example, a 7-digit prefix
            ' leaves 5 asset type digits.
            Dim AssetTypeLen As Integer = GRAI96.TotalDataDigits - Me.CompanyPrefixLength
            Dim dataString As String = ""

            ' The digit count from the partition is added to the format string, so the width of
            ' the prefix text follows the partition.
            dataString = Me.CompanyPrefix.ToString(DecryptString(49506) & CompanyPrefixLen.ToString) & "."

            ' Under partition 0 the asset type has no digits. The middle part is then empty, as in
            ' "123456789012..5", and ParseEPCTagUri reads that empty part as 0.
            If AssetTypeLen > 0 Then
                dataString &= Me.AssetType.ToString(DecryptString(49506) & AssetTypeLen.ToString)
            End If

            ' The serial is written without a format, so it has no leading zeros, as the serial
            ' pattern requires.
            dataString &= "." & Me.SerialNumber.ToString

            Return dataString
        End Function

        ''' <summary>
        ''' Compares this instance to a another instance and returns an integer indicating
        '''  whether the tag values are less than, equal to, or greater than the other.
        ''' </summary>
        ''' <returns>A signed number indicating the relative value of this tag and the 'other'
        ''' object parameter.</returns>
        Public Overloads Function CompareTo(obj As Object) As Integer

            ' An argument that is not an EPCEncoding reaches Compare as Nothing.
            Return GRAI96.Compare(Me, TryCast(obj, EPCEncoding))
        End Function

        ''' <summary>
        ''' Compares this instance to a specified instance and returns an integer indicating
        '''  whether the tag values are less than, equal to, or greater than the other.
        ''' </summary>
        ''' <param name="other">Another instance to compare to.</param>
        ''' <returns>A signed number indicating the relative value of this tag and the 'other'
        ''' object parameter.</returns>
        Public Overloads Function CompareTo(other As GRAI96) As Integer _
            Implements IComparable(Of GRAI96).CompareTo

            Return GRAI96.Compare(Me, other)
        End Function

        ''' <summary>
        ''' Determines whether the tag value equals to the specified instance.
        ''' </summary>
        ''' <param name="other">Another instance to compare for equality.</param>
        ''' <returns>True if the tag values are equal, false otherwise.</returns>
        Public Overloads Function Equals(other As GRAI96) As Boolean _
            Implements IEquatable(Of GRAI96).Equals

            ' Equality is defined through Compare, so Equals and a result of 0 from CompareTo
            ' always agree.
            Return GRAI96.Compare(Me, other) = 0
        End Function

        ''' <summary>
        ''' Compares two instances and returns an integer indicating whether the first value
        '''  is less than, equal to, or greater than the second.
        ''' </summary>
        ''' <param name="v1">The first object to compare.</param>
        ''' <param name="v2">The second object to compare.</param>
        ''' <returns>A signed number indicating the relative value of two objects.</returns>
        Public Shared Shadows Function Compare(v1 As EPCEncoding, v2 As EPCEncoding) As Integer

            ' This hides the inherited Compare and passes both values to EPCMemory.Compare.
            Return EPCMemory.Compare(v1, v2)
        End Function

        ''' <summary>
        ''' Parses the encoding information from a Pure Identity EPC URI string of this
        '''  tag's type.
        ''' </summary>
        ''' <param name="Uri">A Pure Identity EPC URI string.</param>
        ''' <returns>A valid instance of this tag type when the URI string's values are acceptable
        ''' to that type.</returns>
        Public Shared Function ParseEPCTagUri(Uri As String) As EPCTag

            ' Regex.Match throws ArgumentNullException when Uri is Nothing.
            If Not Regex.Match(Uri, DecryptString(52224)).Success Then
                Throw New EPCUriInvalidException(DecryptString(49198), Uri)
            End If

            ' Index 4 is the body only in the "urn:epc:tag:grai-96:body" form, which has four
            ' colons before the body.
            Dim UriParts As String() = Uri.Split(New Char() {":"c})
            ' The body splits into filter, prefix, asset type and serial. The asset type part is
            ' empty when the prefix has 12 digits.
            Dim BodyParts As String() = UriParts(4).Split(New Char() {"."c})

            Dim FilterValue As Byte = CByte(BodyParts(0))
            ' The partition comes from the number of prefix digits, not from a digit in the URI.
            ' For example, 12 digits give partition 0 and 6 digits give partition 6.
            Dim PartitionValue As Byte = GRAI96.LookupPartitionValue(BodyParts(1).Length)
            Dim CompanyPrefix As ULong = CULng(BodyParts(1))
            Dim AssetType As ULong
            If BodyParts(2) = "" Then
                AssetType = 0
            Else
                AssetType = CULng(BodyParts(2))
            End If
            ' The serial pattern allows up to 12 digits, which can exceed MaxSerialNumber
            ' (274877906943). The pattern alone does not bound this value.
            Dim SerialNumber As ULong = CULng(BodyParts(3))

            ' The ranges of the parsed values are checked by the property setters that the
            ' constructor calls.
            Return New GRAI96(FilterValue, PartitionValue, CompanyPrefix,
                                AssetType, SerialNumber)
        End Function

        ''' <summary>
        ''' Retrieves the related value of the maximum allowed numeric value in the
        '''  Company Prefix portion based on the given value of the Partition Value.
        ''' </summary>
        ''' <param name="PartitionValue">A valid value for the Partition Value field.</param>
        ''' <returns>The maximum allowed numeric value in the Company Prefix portion
        '''  based on the given Partition Value.</returns>
        Public Overloads Shared Function GetMaxCompanyPrefix(PartitionValue As Integer) As ULong

            ' Math.Pow returns a Double, and every power up to 10^12 is exact in a Double. A
            ' 12-digit prefix gives a maximum of 999999999999, which fits in 40 bits, whose limit
            ' is 1099511627775.
            Return CULng(Math.Pow(10, GRAI96.GetCompanyPrefixLength(PartitionValue))) - 1UL
        End Function

        ''' <summary>
        ''' Retrieves the related value of the number of bits used by the Company Prefix
        '''  portion based on the give value of the Partition Value.
        ''' </summary>
        ''' <param name="PartitionValue">A valid value for the Partition Value field.</param>
        ''' <returns>Number of bits used by the Company Prefix portion based on the
        '''  given Partition Value.</returns>
        Public Overloads Shared Function GetCompanyPrefixNumBits(PartitionValue As Integer) As Integer

            GRAI96.VerifyPartitionValueIsInRange(PartitionValue)

            ' The partition value is used directly as the table index, so the range check above
            ' must come first.
            Return GRAI96.CompanyPrefixNumBitsTable(PartitionValue)
        End Function

        ''' <summary>
        ''' Retrieves the related value of the number of decimal digits used by the
        '''  Company Prefix portion based on the given Partition Value.
        ''' </summary>
        ''' <param name="PartitionValue">A valid value for the Partition Value field.</param>
        ''' <returns>Number of digits used by the Company Prefix portion based on the
        '''  given Partition Value.</returns>
        Public Overloads Shared Function GetCompanyPrefixLength(PartitionValue As Integer) As Integer

            GRAI96.VerifyPartitionValueIsInRange(PartitionValue)

            Return GRAI96.CompanyPrefixLengthTable(PartitionValue)
        End Function

        ''' <summary>
        ''' Retrieves the related value of the maximum allowed numeric value in the
        '''  Asset Type portion based on the given value of the Partition Value.
        ''' </summary>
        ''' <param name="PartitionValue">A valid value for the Partition Value field.</param>
        ''' <returns>The maximum allowed numeric value in the Asset Type portion
        '''  based on the given Partition Value.</returns>
        Public Overloads Shared Function GetMaxAssetType(PartitionValue As Integer) As ULong

            ' Under partition 0 the asset type has 0 digits, so 10^0 - 1 makes the maximum 0.
            Return CULng(Math.Pow(10, GRAI96.GetAssetTypeLength(PartitionValue))) - 1UL
        End Function

        ''' <summary>
        ''' Retrieves the related value of the number of bits used by the Asset Type
        '''  portion based on the give value of the Partition Value.
        ''' </summary>
        ''' <param name="PartitionValue">A valid value for the Partition Value field.</param>
        ''' <returns>Number of bits used by the Asset Type portion based on the
        '''  given Partition Value.</returns>
        Public Overloads Shared Function GetAssetTypeNumBits(PartitionValue As Integer) As Integer

            GRAI96.VerifyPartitionValueIsInRange(PartitionValue)

            ' For partition 3, 44 - 30 gives 14 bits. That holds up to 16383, which is more than
            ' the 3-digit maximum of 999.
            Return GRAI96.TotalDataBits - GRAI96.CompanyPrefixNumBitsTable(PartitionValue)
        End Function

        ''' <summary>
        ''' Retrieves the related value of the number of decimal digits used by the
        '''  Asset Type portion based on the given Partition Value.
        ''' </summary>
        ''' <param name="PartitionValue">A valid value for the Partition Value field.</param>
        ''' <returns>Number of digits used by the Asset Type portion based
        '''  on the given Partition Value.</returns>
        Public Overloads Shared Function GetAssetTypeLength(PartitionValue As Integer) As Integer

            GRAI96.VerifyPartitionValueIsInRange(PartitionValue)

            Return GRAI96.TotalDataDigits - GRAI96.CompanyPrefixLengthTable(PartitionValue)
        End Function

        ''' <summary>
        ''' INTERNAL Constructor!
        ''' If "EPCData" is provided, this constructor will digest the bits in the EPCData parameter
        ''' according to the tag's encoding schema and attempted to extract the
        ''' relevant fields values.
        ''' </summary>
        ''' <param name="gen2pc">The Gen2 Protocol Control value of the tag if it can be found, and
        '''  if not found = [Gen2ProtocolControlNotFound]</param>
        ''' <param name="epcData">An array of 16-bit integers that contain the tag's memory value.
        '''  The actual data size cannot exceed the number of bits defined for this tag's encoding
        '''  scheme.</param>
        Protected Friend Sub New(Gen2PC As UShort, EPCData As UShort())
            ' The header and length checks against EPCData are left to InitEPCTag.
            Me.InitEPCTag(GRAI96.EncodingLength, Gen2PC, EPCData, GRAI96.HeaderValue)
        End Sub

        Protected Overrides ReadOnly Property _EncodingScheme() As String
            Get
                Return DecryptString(49198)
            End Get
        End Property

        Protected Overrides ReadOnly Property _UriEPCTagType() As String
            Get
                Return DecryptString(48832)
            End Get
        End Property

        Protected Overrides ReadOnly Property _UriPureIdType() As String
            Get
                Return DecryptString(52212)
            End Get
        End Property

        ''' <summary>
        ''' The result is 12 minus the prefix length. A length of 13 or more gives a negative
        ''' number, and CByte throws OverflowException for it.
        ''' </summary>
        Protected Shared Function LookupPartitionValue(CompanyPrefixLength As Integer) As Byte

            Return CByte(TotalDataDigits - CompanyPrefixLength)
        End Function

        ''' <summary>
        ''' Checks if the given value is within the range of the related field's
        '''  minimum and maximum allowed values.
        ''' </summary>
        ''' <param name="PartitionValue">The value of the Partition Value field to check.</param>
        Protected Shared Sub VerifyPartitionValueIsInRange(PartitionValue As Integer)

            ' Values 0..6 pass this check. Anything else throws before a partition table is
            ' indexed.
            If PartitionValue < MinPartitionValue _
            Or PartitionValue > MaxPartitionValue Then
                Throw New EPCFieldOutOfRangeException(DecryptString(49198), DecryptString(49410),
                                                        PartitionValue, MinPartitionValue, MaxPartitionValue)
            End If
        End Sub

    End Class
End Namespace
