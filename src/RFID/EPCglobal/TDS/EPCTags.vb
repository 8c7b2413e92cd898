' Encodes and decodes 96-bit SGTIN and SSCC EPC tags as fields packed into bit ranges of a tag's
' EPC memory, and adds two fallback tag types for headers with no known scheme and for blank
' memory. Each field property reads or writes its bit range through the inherited GetEPCField and
' SetEPCField, passing that field's name, positions and bounds. Some ranges are fixed and others
' depend on the partition, which splits a shared bit and digit budget between the company prefix
' and the field after it. For that reason the partition must be set before those fields, and
' changing it clears them. Tags are built from a tag URI (regex, split, then the public
' constructor) or from raw Gen2 PC and EPC words through the Protected Friend constructors, and
' all comparison and equality defer to EPCMemory.Compare.
Imports System.Text.RegularExpressions

Namespace RFID.EPCglobal.TDS

''' <summary>
''' Decoded 96-bit SGTIN
''' </summary>
<System.CLSCompliant(False)> _
Public Class SGTIN96
    Inherits EPCTag
    Implements IComparable(Of SGTIN96)
    Implements IEquatable(Of SGTIN96)

#Region "Header Value"
    ''' <summary>
    ''' SGTIN-96 Encoding Header Value from TDS 1.9, Table 14-1
    ''' </summary>
    Public Const HeaderValue As Byte = &H30 'Decimal 48
#End Region

#Region "Encoding Details"
    ''' <summary>
    ''' Every SGTIN-96 has the same 96-bit length and header; only the field contents vary between
    ''' tags.
    ''' </summary>
    Public Const EncodingLength As Integer = 96
    Public Const EncodingScheme As String = "SGTIN-96"

    ''' <summary>
    ''' The "sgtin-96" literal should be used in this spot per TDS 1.9,
    ''' Section 6.1
    ''' </summary>
    Public Const UriEPCTagType As String = "sgtin-96"
    ''' <summary>
    ''' Type names for the urn:epc:tag:sgtin-96 tag URI and for the pure identity form; the
    ''' _UriEPCTagType and _UriPureIdType overrides below return them.
    ''' </summary>
    Public Const UriPureIdType As String = "sgtin"

    ''' <summary>
    ''' Regular expression pattern for each of the fields of a SGTIN-96
    ''' Encoded as an EPC Pure Identity Binary URI
    ''' </summary>
#Region "Regular Expression Pattern"
    ''' <summary>
    ''' A single digit from 0 to 7, matching the 3-bit filter field.
    ''' </summary>
    Protected Const RegexPattern_FilterValue As String = "[0-7]"
    ''' <summary>
    ''' Each alternative pairs a company prefix of 12 down to 6 digits with an item reference that
    ''' brings the total to 13 digits; the prefix digit count later selects the partition.
    ''' </summary>
    Protected Const RegexPattern_CompanyPrefix_AND_ItemReference As String = "([0-9]{12}\.[0-9]{1}|[0-9]{11}\.[0-9]{2}|[0-9]{10}\.[0-9]{3}|[0-9]{9}\.[0-9]{4}|[0-9]{8}\.[0-9]{5}|[0-9]{7}\.[0-9]{6}|[0-9]{6}\.[0-9]{7})"
    ''' <summary>
    ''' Either 0 or up to 12 digits with no leading zero. A 12-digit value can exceed
    ''' MaxSerialNumber, so the value limit comes from the serial setter's bounds rather than from
    ''' this pattern.
    ''' </summary>
    Protected Const RegexPattern_SerialNumber As String = "(0|[1-9][0-9]{0,11})"

    ''' <summary>
    ''' The regular expression pattern for the portion of the EPC Pure Identity
    ''' URI following the "urn:epc:tag:sgtin-96:"
    ''' </summary>
    Public Const UriEPCTagBodyRegexPattern As String = _
        RegexPattern_FilterValue & "\." & _
        RegexPattern_CompanyPrefix_AND_ItemReference & "\." & _
        RegexPattern_SerialNumber

    ''' <summary>
    ''' The regular expression pattern for the full EPC Pure Identity
    ''' URI for a SGTIN-96
    ''' </summary>
    Public Const UriEPCTagEncodingRegexPattern As String = _
        "^urn:epc:tag:" & UriEPCTagType & ":" & _
        UriEPCTagBodyRegexPattern & "$"
#End Region

#Region "Min and Max"
    ''' <summary>
    ''' Filter and partition bounds fit their 3-bit fields; partition stops at 6 because the lookup
    ''' tables below have seven rows.
    ''' </summary>
    Public Const MinFilterValue As Byte = &H0
    Public Const MaxFilterValue As Byte = &H7
    Public Const MinPartitionValue As Byte = &H0
    Public Const MaxPartitionValue As Byte = &H6

    ''' <summary>
    ''' Only the minimums of the company prefix and item reference are constants; their maximums
    ''' depend on the partition and come from GetMaxCompanyPrefix and GetMaxItemReference.
    ''' </summary>
    Public Const MinCompanyPrefix As UInt64 = &H0
    Public Const MinItemReference As UInt64 = &H0
    Public Const MinSerialNumber As UInt64 = &H0
    ''' <summary>
    ''' &amp;H3FFFFFFFFF is 38 one-bits, 274877906943, the largest value the serial range 37 down to
    ''' 0 can hold.
    ''' </summary>
    Public Const MaxSerialNumber As UInt64 = &H3FFFFFFFFFUL
#End Region

    ''' <summary>
    ''' Names for the eight values the 3-bit filter field can hold; the FilterValue property takes
    ''' and returns a Byte, so callers convert to and from this enum themselves.
    ''' </summary>
    Public Enum FilterValues As Byte
        AllOthers = &H0
        RetailConsumerTradeItem = &H1
        StandardTradeItemGrouping = &H2
        SingleShippingConsumerTradeItem = &H3
        InnerTradeItemGrouping = &H4
        '5-7 Reserved
        _Reserved_5 = &H5
        _Reserved_6 = &H6
        _Reserved_7 = &H7
    End Enum

    ''' <summary>
    ''' Budgets shared by the company prefix and the item reference: for every partition their
    ''' widths add up to 44 bits and 13 digits, and the item reference sizes are derived by
    ''' subtraction.
    ''' </summary>
    Protected Const TotalDataBits As Integer = 44
    Protected Const TotalDataDigits As Integer = 13

#End Region


    ''' <summary>
    ''' Each assignment goes through a property setter, which passes the value with its bounds to
    ''' SetEPCField.
    ''' </summary>
    Public Sub New(ByVal FilterValue As Byte, ByVal PartitionValue As Byte, _
            ByVal CompanyPrefix As UInt64, ByVal ItemReference As UInt64, ByVal SerialNumber As UInt64)
        MyBase.New(EncodingLength, SGTIN96.HeaderValue)

        ' PartitionValue must be assigned before CompanyPrefix and ItemReference, because their
        ' bit positions and maximums are computed from the partition currently stored; reversing
        ' the order would place them using the previous partition.
        Me.FilterValue = FilterValue
        Me.PartitionValue = PartitionValue
        Me.CompanyPrefix = CompanyPrefix
        Me.ItemReference = ItemReference
        Me.SerialNumber = SerialNumber
    End Sub

#Region "Properties"

    ''' <summary>
    ''' Filter occupies bit positions 87 down to 85 and is bounded to 0 through 7.
    ''' </summary>
    Public Property FilterValue() As Byte
        Get
            Return CByte(Me.GetEPCField( _
                ">Filter<", _
                87, _
                85, _
                SGTIN96.MinFilterValue, _
                SGTIN96.MaxFilterValue _
                ))
        End Get
        Set(ByVal value As Byte)
            Me.SetEPCField( _
                ">Filter<", _
                87, _
                85, _
                SGTIN96.MinFilterValue, _
                SGTIN96.MaxFilterValue, _
                value)
        End Set
    End Property

    ''' <summary>
    ''' Partition occupies positions 84 down to 82; its value, 0 through 6, picks a row of the
    ''' static lookup tables. Its setter is Protected, so outside code fixes the partition only
    ''' through a constructor or a parse.
    ''' </summary>
    Public Property PartitionValue() As Byte
        Get
            Return CByte(Me.GetEPCField( _
                ">Partition<", _
                84, _
                82, _
                SGTIN96.MinPartitionValue, _
                SGTIN96.MaxPartitionValue _
                ))
        End Get
        Protected Set(ByVal value As Byte)
            ' Make sure that this is not the same Partition
            ' Changing the partition value will update all EPC fields
            If (value <> Me.PartitionValue) Then
                ' Get rid of everything that includes a partition
                Me.CompanyPrefix = 0
                Me.ItemReference = 0
                ' Both dependent fields were cleared while the old partition still defined their
                ' boundaries, so no bits from the old layout survive under the new one; only then
                ' is the new partition written.
                Me.SetEPCField( _
                    ">Partition<", _
                    84, _
                    82, _
                    SGTIN96.MinPartitionValue, _
                    SGTIN96.MaxPartitionValue, _
                    value)
            End If
        End Set
    End Property

    Public Property CompanyPrefix() As UInt64
        Get
            ' Positions 81 down to 82 - CompanyPrefixNumBits span exactly CompanyPrefixNumBits
            ' bits. With partition 5 (24 bits) that is 81 to 58, and the upper bound passed is
            ' 9999999, the largest 7-digit value.
            Return Me.GetEPCField( _
                ">Company Prefix<", _
                81, _
                82 - Me.CompanyPrefixNumBits, _
                SGTIN96.MinCompanyPrefix, _
                Me.MaxCompanyPrefix _
                )
        End Get
        Set(ByVal value As UInt64)
            Me.SetEPCField( _
                ">Company Prefix<", _
                81, _
                82 - Me.CompanyPrefixNumBits, _
                SGTIN96.MinCompanyPrefix, _
                Me.MaxCompanyPrefix, _
                value)
        End Set
    End Property

    Public Property ItemReference() As UInt64
        Get
            ' Starts right below the company prefix and always ends at position 38, so its width
            ' is 81 - N - 38 + 1 = 44 - N for prefix width N. Partition 5 gives 57 down to 38,
            ' which is 20 bits bounded by 999999.
            Return Me.GetEPCField( _
                ">Item Reference<", _
                81 - Me.CompanyPrefixNumBits, _
                38, _
                SGTIN96.MinItemReference, _
                Me.MaxItemReference _
                )
        End Get
        Set(ByVal value As UInt64)
            Me.SetEPCField( _
                ">Item Reference<", _
                81 - Me.CompanyPrefixNumBits, _
                38, _
                SGTIN96.MinItemReference, _
                Me.MaxItemReference, _
                value)
        End Set
    End Property

    ''' <summary>
    ''' Fixed positions 37 down to 0, 38 bits, whose all-ones value is MaxSerialNumber; the serial
    ''' does not depend on the partition.
    ''' </summary>
    Public Property SerialNumber() As UInt64
        Get
            Return Me.GetEPCField( _
                ">Serial Number<", _
                37, _
                0, _
                SGTIN96.MinSerialNumber, _
                SGTIN96.MaxSerialNumber _
                )
        End Get
        Set(ByVal value As UInt64)
            Me.SetEPCField( _
                ">Serial Number<", _
                37, _
                0, _
                SGTIN96.MinSerialNumber, _
                SGTIN96.MaxSerialNumber, _
                value)
        End Set
    End Property

    ''' <summary>
    ''' These derived properties read PartitionValue from the bits again on each call and look it up
    ''' in the shared static tables; nothing is cached.
    ''' </summary>
    Public ReadOnly Property MaxCompanyPrefix() As UInt64
        Get
            Return SGTIN96.GetMaxCompanyPrefix(Me.PartitionValue)
        End Get
    End Property

    Public ReadOnly Property CompanyPrefixNumBits() As Integer
        Get
            Return SGTIN96.GetCompanyPrefixNumBits(Me.PartitionValue)
        End Get
    End Property

    Public ReadOnly Property CompanyPrefixLength() As Integer
        Get
            Return SGTIN96.GetCompanyPrefixLength(Me.PartitionValue)
        End Get
    End Property

    ''' <summary>
    ''' Item reference limits are what remains of the 44-bit and 13-digit budgets after the company
    ''' prefix takes its share.
    ''' </summary>
    Public ReadOnly Property MaxItemReference() As UInt64
        Get
            Return SGTIN96.GetMaxItemReference(Me.PartitionValue)
        End Get
    End Property

    Public ReadOnly Property ItemReferenceNumBits() As Integer
        Get
            Return SGTIN96.GetItemReferenceNumBits(Me.PartitionValue)
        End Get
    End Property

    Public ReadOnly Property ItemReferenceLength() As Integer
        Get
            Return SGTIN96.GetItemReferenceLength(Me.PartitionValue)
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Filter digit, separator, then the GS1 id string; filter 3 yields 3 followed by the separator
    ''' and the id.
    ''' </summary>
    Public Overrides Function GetEncodingString() As String
        Return Me.FilterValue.ToString + EPCUtility.EPCEncodingSeparator + Me.GetGS1IdString
    End Function

    Public Overrides Function GetGS1IdString() As String
        ' Padding to the partition's digit counts restores leading zeros lost when the fields were
        ' stored as integers. With partition 5, prefix 614141 formatted with D7 becomes 0614141
        ' and item reference 812345 formatted with D6 stays 812345; the serial is written
        ' unpadded.
        Dim NumberOfCompanyPrefixDigits As Integer = Me.CompanyPrefixLength
        ' TotalDataDigits minus the prefix length is the same value ItemReferenceLength returns.
        Dim NumberOfItemReferenceDigits As Integer = TotalDataDigits - Me.CompanyPrefixLength
        Const StrFormat As String = "D"

        Return CompanyPrefix.ToString(StrFormat & NumberOfCompanyPrefixDigits.ToString) & EPCUtility.EPCEncodingSeparator & _
                ItemReference.ToString(StrFormat & NumberOfItemReferenceDigits.ToString) & EPCUtility.EPCEncodingSeparator & _
                SerialNumber.ToString
    End Function

    ''' <summary>
    ''' Returns the GTIN-14 struction
    ''' </summary>
    Public Function GetGTINString() As String
        ' Same padding as GetGS1IdString, then the item reference's first digit moves in front of
        ' the company prefix. Prefix 0614141 with item reference 812345 gives 8, 0614141, the
        ' separator, then 12345.
        Dim NumberOfCompanyPrefixDigits As Integer = Me.CompanyPrefixLength
        Dim NumberOfItemReferenceDigits As Integer = TotalDataDigits - Me.CompanyPrefixLength
        Const StrFormat As String = "D"

        Dim ItemRefStr = ItemReference.ToString(StrFormat & NumberOfItemReferenceDigits.ToString)
        ' ItemReferenceLength is between 1 and 7, so the padded string always has a first
        ' character for Substring(0, 1) to take.
        Return ItemRefStr.Substring(0, 1) & CompanyPrefix.ToString(StrFormat & NumberOfCompanyPrefixDigits.ToString) & _
            EPCUtility.EPCEncodingSeparator & ItemRefStr.Substring(1)
    End Function

    ''' <summary>
    ''' TryCast turns an argument that is not an EPCEncoding into Nothing; all ordering is left to
    ''' EPCMemory.Compare.
    ''' </summary>
    Public Function CompareTo(ByVal obj As Object) As Integer
        Return SGTIN96.Compare(Me, TryCast(obj, EPCEncoding))
    End Function
    Public Function CompareTo(ByVal other As SGTIN96) As Integer Implements IComparable(Of SGTIN96).CompareTo
        Return SGTIN96.Compare(Me, other)
    End Function

    ''' <summary>
    ''' Equality is defined as Compare returning 0, so it follows the same memory comparison as
    ''' ordering.
    ''' </summary>
    Public Overloads Function Equals(ByVal other As SGTIN96) As Boolean Implements IEquatable(Of SGTIN96).Equals
        Return SGTIN96.Compare(Me, other) = 0
    End Function

    ''' <summary>
    ''' Shared and typed on EPCEncoding so any two encodings can be compared; both CompareTo
    ''' overloads and Equals route here.
    ''' </summary>
    Public Shared Function Compare(ByVal v1 As EPCEncoding,  _
                                 ByVal v2 As EPCEncoding) As Integer
        Return EPCMemory.Compare(v1, v2)
    End Function

    ''' <summary>
    ''' Formats a message naming the rejected URI and the scheme, then throws ArgumentException with
    ''' the parameter name Uri.
    ''' </summary>
    Protected Shared Sub ThrowUriInvalidEx( _
                ByVal EncodingScheme As String, _
                ByVal Uri As String)
        Dim ErrorMessage As String = _
            String.Format( _
            "The URI ""{0}"" is not a valid {1} encoding.", _
            Uri, EncodingScheme)
        Throw New ArgumentException(ErrorMessage, "Uri")
    End Sub

    ''' <summary>
    ''' Input must match the anchored tag URI pattern in full, otherwise EPCUriInvalidException is
    ''' thrown; a Nothing Uri makes Regex.Match throw ArgumentNullException before that.
    ''' </summary>
    Public Shared Function ParseEPCTagUri(ByVal Uri As String) As EPCTag
        Dim FilterValue As Byte
        Dim PartitionValue As Byte
        Dim CompanyPrefix As UInt64
        Dim ItemReference As UInt64
        Dim SerialNumber As UInt64

        Dim RxMatch As Match = Regex.Match(Uri, SGTIN96.UriEPCTagEncodingRegexPattern)
        If (RxMatch.Success = True) Then
            ' Splitting on colons gives urn, epc, tag, sgtin-96 and the body at index 4; the body
            ' then splits on dots into exactly four fields, because the pattern admits no other
            ' dots or colons.
            Dim BodyFields As String() = Uri.Split(":"c)(4).Split("."c)
            FilterValue = CByte(BodyFields(0))
            ' Partition comes from the prefix's digit count including leading zeros, so it is
            ' taken from the string before CULng drops them: a 7-digit prefix gives 12 - 7 = 5.
            PartitionValue = LookupPartitionValue(BodyFields(1).Length)
            CompanyPrefix = CULng(BodyFields(1))
            ItemReference = CULng(BodyFields(2))
            SerialNumber = CULng(BodyFields(3))
        Else
            Throw New EPCUriInvalidException(EncodingScheme, Uri)
        End If

        ' The constructor applies the partition before the fields that depend on it, and each
        ' value goes to SetEPCField with its bounds.
        Return New SGTIN96(FilterValue, PartitionValue, _
            CompanyPrefix, ItemReference, SerialNumber)
    End Function

#Region "Static Members"

    ''' <summary>
    ''' Ten raised to the prefix digit count, minus 1: partition 0 gives 999999999999 and partition
    ''' 6 gives 999999. Math.Pow returns a Double, which holds these powers of ten exactly; an
    ''' out-of-range partition throws in the length lookup first.
    ''' </summary>
    Public Shared Function GetMaxCompanyPrefix(ByVal PartitionValue As Integer) As UInt64
        Return CULng(Math.Pow(10.0R, GetCompanyPrefixLength(PartitionValue))) - 1UL
    End Function

    ''' <summary>
    ''' The range check throws EPCFieldOutOfRangeException for partitions outside 0 through 6 before
    ''' the table is indexed.
    ''' </summary>
    Public Shared Function GetCompanyPrefixNumBits(ByVal PartitionValue As Integer) As Integer
        VerifyPartitionValueIsInRange(PartitionValue)
        Return CompanyPrefixNumBitsTable(PartitionValue)
    End Function
    ''' <summary>
    ''' Company prefix bits per partition 0 through 6. Two raised to each width covers the matching
    ''' digit count; for example, 2^40 exceeds the largest 12-digit value and 2^20 the largest
    ''' 6-digit value.
    ''' </summary>
    Protected Shared ReadOnly CompanyPrefixNumBitsTable As Integer() = {40, 37, 34, 30, 27, 24, 20}

    Public Shared Function GetCompanyPrefixLength(ByVal PartitionValue As Integer) As Integer
        VerifyPartitionValueIsInRange(PartitionValue)
        Return CompanyPrefixLengthTable(PartitionValue)
    End Function
    ''' <summary>
    ''' Company prefix digit counts per partition; the row index equals 12 minus the digit count,
    ''' which LookupPartitionValue inverts.
    ''' </summary>
    Protected Shared ReadOnly CompanyPrefixLengthTable As Integer() = {12, 11, 10, 9, 8, 7, 6}

    Public Shared Function GetMaxItemReference(ByVal PartitionValue As Integer) As UInt64
        Return CULng(Math.Pow(10.0R, GetItemReferenceLength(PartitionValue))) - 1UL
    End Function

    ''' <summary>
    ''' Item reference bits are what remains of 44 after the prefix: partition 3 gives 44 - 30 = 14
    ''' bits for up to 4 digits, and 2^14 = 16384 covers 9999.
    ''' </summary>
    Public Shared Function GetItemReferenceNumBits(ByVal PartitionValue As Integer) As Integer
        VerifyPartitionValueIsInRange(PartitionValue)
        Return SGTIN96.TotalDataBits - CompanyPrefixNumBitsTable(PartitionValue)
    End Function

    Public Shared Function GetItemReferenceLength(ByVal PartitionValue As Integer) As Integer
        VerifyPartitionValueIsInRange(PartitionValue)
        Return SGTIN96.TotalDataDigits - CompanyPrefixLengthTable(PartitionValue)
    End Function

    ''' <summary>
    ''' Inverse of CompanyPrefixLengthTable: 12 digits map to 0 and 6 digits to 6. It has no range
    ''' check of its own; ParseEPCTagUri calls it only after its pattern has limited the prefix to 6
    ''' through 12 digits.
    ''' </summary>
    Protected Shared Function LookupPartitionValue(ByVal CompanyPrefixLength As Integer) As Byte
        Return CByte(12 - CompanyPrefixLength)
    End Function

    ''' <summary>
    ''' Bounds come from the partition Min and Max constants, and the exception reports the value
    ''' and that range under the Partition field name.
    ''' </summary>
    Protected Shared Sub VerifyPartitionValueIsInRange(ByVal PartitionValue As Integer)
        ' Throw an exception if the Partition Value is out of bounds
        If (PartitionValue < SGTIN96.MinPartitionValue) _
        Or (SGTIN96.MaxPartitionValue < PartitionValue) Then
            Throw New EPCFieldOutOfRangeException(SGTIN96.EncodingScheme, _
                ">Partition<", _
                PartitionValue, _
                SGTIN96.MinPartitionValue, SGTIN96.MaxPartitionValue)
        End If
    End Sub

#End Region

#Region "Upward Casters"


    ''' <summary>
    ''' Builds a tag from a raw Gen2 PC word and EPC data words; InitEPCTag receives the 96-bit
    ''' length and the SGTIN header, and the properties then decode fields directly from those bits.
    ''' </summary>
    Protected Friend Sub New(ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16)
        MyBase.New()
        Me.InitEPCTag(SGTIN96.EncodingLength, Gen2PC, EPCData, SGTIN96.HeaderValue)
    End Sub

    ''' <summary>
    ''' These overrides give instance access to the class constants for code that holds only an
    ''' EPCTag reference.
    ''' </summary>
    Protected Overrides ReadOnly Property _EncodingScheme() As String
        Get
            Return SGTIN96.EncodingScheme
        End Get
    End Property
    Protected Overrides ReadOnly Property _UriEPCTagType() As String
        Get
            Return SGTIN96.UriEPCTagType
        End Get
    End Property

    Protected Overrides ReadOnly Property _UriPureIdType() As String
        Get
            Return SGTIN96.UriPureIdType
        End Get
    End Property

#End Region

End Class

''' <summary>
''' Decoded 96-bit SSCC
''' </summary>
<System.CLSCompliant(False)> _
Public Class SSCC96
    Inherits EPCTag
    Implements IComparable(Of SSCC96)
    Implements IEquatable(Of SSCC96)

#Region "Header Value"
    ''' <summary>
    ''' SSCC-96 Encoding Header Value from TDS 1.9, Table 14-1
    ''' </summary>
    Public Const HeaderValue As Byte = &H31 'Decimal 49
#End Region

#Region "Encoding Details"
    ''' <summary>
    ''' SSCC-96 shares SGTIN-96's length but has its own header value, and its fields after the
    ''' partition are laid out differently.
    ''' </summary>
    Public Const EncodingLength As Integer = 96
    Public Const EncodingScheme As String = "SSCC-96"

    ''' <summary>
    ''' The "sscc-96" literal should be used in this spot per TDS 1.9,
    ''' Section 6.1
    ''' </summary>
    Public Const UriEPCTagType As String = "sscc-96"
    Public Const UriPureIdType As String = "sscc"

    ''' <summary>
    ''' Regular expression pattern for each of the fields of a SSCC-96
    ''' Encoded as an EPC Pure Identity Binary URI
    ''' </summary>
#Region "Regular Expression Patterns"
    Protected Const RegexPattern_FilterValue As String = "[0-7]"
    ''' <summary>
    ''' A company prefix of 12 down to 6 digits paired with a serial that brings the total to 17
    ''' digits. The serial has no pattern of its own, so it may carry leading zeros.
    ''' </summary>
    Protected Const RegexPattern_CompanyPrefix_AND_SerialNumber As String = "([0-9]{12}\.[0-9]{5}|[0-9]{11}\.[0-9]{6}|[0-9]{10}\.[0-9]{7}|[0-9]{9}\.[0-9]{8}|[0-9]{8}\.[0-9]{9}|[0-9]{7}\.[0-9]{10}|[0-9]{6}\.[0-9]{11})"
    ''' <summary>
    ''' The regular expression pattern for the portion of the EPC Pure Identity
    ''' URI following the "urn:epc:tag:sscc-96:"
    ''' </summary>
    Public Const UriEPCTagBodyRegexPattern As String = _
        RegexPattern_FilterValue & "\." & _
        RegexPattern_CompanyPrefix_AND_SerialNumber

    ''' <summary>
    ''' The regular expression pattern for the full EPC Pure Identity
    ''' URI for a SSCC-96
    ''' </summary>
    Public Const UriEPCTagEncodingRegexPattern As String = _
        "^urn:epc:tag:" & UriEPCTagType & ":" & _
        UriEPCTagBodyRegexPattern & "$"
#End Region

#Region "Min and Max"
    Public Const MinFilterValue As Byte = &H0
    Public Const MaxFilterValue As Byte = &H7
    Public Const MinPartitionValue As Byte = &H0
    Public Const MaxPartitionValue As Byte = &H6

    Public Const MinCompanyPrefix As UInt64 = &H0
    Public Const MinSerialNumber As UInt64 = &H0

    ''' <summary>
    ''' Unallocated is the portion following the Serial Number field
    ''' This needs to be 0.
    ''' </summary>
    Public Const MinUnallocated As UInt64 = &H0
    ''' <summary>
    ''' With minimum and maximum both 0, the only value the unallocated range admits is 0.
    ''' </summary>
    Public Const MaxUnallocated As UInt64 = &H0
#End Region

    Public Enum FilterValues As Byte
        AllOthers = &H0
        RetailConsumerTradeItem = &H1
        StandardTradeItemGrouping = &H2
        SingleShippingConsumerTradeItem = &H3
        InnerTradeItemGrouping = &H4
        '5-7 Reserved
        _Reserved_5 = &H5
        _Reserved_6 = &H6
        _Reserved_7 = &H7
    End Enum

    ''' <summary>
    ''' Budgets shared by the company prefix and the serial number: for every partition their widths
    ''' add up to 58 bits and 17 digits.
    ''' </summary>
    Protected Const TotalDataBits As Integer = 58
    Protected Const TotalDataDigits As Integer = 17

#End Region

#Region "Constructors"

    Public Sub New( _
            ByVal FilterValue As Byte, _
            ByVal PartitionValue As Byte, _
            ByVal CompanyPrefix As UInt64, _
            ByVal SerialNumber As UInt64)
        MyBase.New(SSCC96.EncodingLength, SSCC96.HeaderValue)

        Me.FilterValue = FilterValue
        ' Partition is set before CompanyPrefix and SerialNumber because both take their positions
        ' and limits from it.
        Me.PartitionValue = PartitionValue
        Me.CompanyPrefix = CompanyPrefix
        Me.SerialNumber = SerialNumber
        ' The unallocated range is written explicitly as 0, the only value its bounds allow.
        Me.Unallocated = SSCC96.MinUnallocated
    End Sub

#End Region

#Region "Properties"

    Public Property FilterValue() As Byte
        Get
            Return CByte(Me.GetEPCField( _
                ">Filter<", _
                87, _
                85, _
                SSCC96.MinFilterValue, _
                SSCC96.MaxFilterValue _
                ))
        End Get
        Set(ByVal value As Byte)
            Me.SetEPCField( _
                ">Filter<", _
                87, _
                85, _
                SSCC96.MinFilterValue, _
                SSCC96.MaxFilterValue, _
                value)
        End Set
    End Property

    Public Property PartitionValue() As Byte
        Get
            Return CByte(Me.GetEPCField( _
                ">Partition<", _
                84, _
                82, _
                SSCC96.MinPartitionValue, _
                SSCC96.MaxPartitionValue _
                ))
        End Get
        Protected Set(ByVal value As Byte)
            ' Make sure that this is not the same Partition
            ' Changing the partition value will update all EPC fields
            If (value <> Me.PartitionValue) Then
                ' Get rid of everything that includes a partition
                Me.CompanyPrefix = 0
                Me.SerialNumber = 0
                ' Company prefix and serial were cleared under the old layout before the new
                ' partition is written, so no bits carry over into the new layout.
                Me.SetEPCField( _
                    ">Partition<", _
                    84, _
                    82, _
                    SSCC96.MinPartitionValue, _
                    SSCC96.MaxPartitionValue, _
                    value)
            End If
        End Set
    End Property

    Public Property CompanyPrefix() As UInt64
        Get
            ' Same placement as SGTIN-96's prefix: positions 81 down to 82 - CompanyPrefixNumBits.
            Return Me.GetEPCField( _
                ">Company Prefix<", _
                81, _
                82 - Me.CompanyPrefixNumBits, _
                SSCC96.MinCompanyPrefix, _
                Me.MaxCompanyPrefix _
                )
        End Get
        Set(ByVal value As UInt64)
            Me.SetEPCField( _
                ">Company Prefix<", _
                81, _
                82 - Me.CompanyPrefixNumBits, _
                SSCC96.MinCompanyPrefix, _
                Me.MaxCompanyPrefix, _
                value)
        End Set
    End Property

    Public Property SerialNumber() As UInt64
        Get
            ' Runs from just below the prefix down to position 24, giving 81 - N - 24 + 1 = 58 - N
            ' bits for prefix width N. Partition 5 gives 57 down to 24, which is 34 bits bounded
            ' by 9999999999.
            Return Me.GetEPCField( _
                ">Serial Number<", _
                81 - Me.CompanyPrefixNumBits, _
                24, _
                SSCC96.MinSerialNumber, _
                Me.MaxSerialNumber _
                )
        End Get
        Set(ByVal value As UInt64)
            Me.SetEPCField( _
                ">Serial Number<", _
                81 - Me.CompanyPrefixNumBits, _
                24, _
                SSCC96.MinSerialNumber, _
                Me.MaxSerialNumber, _
                value)
        End Set
    End Property

    ''' <summary>
    ''' Bits 23 down to 0 follow the serial and must stay 0; the setter is Protected, so only this
    ''' class and subclasses write the range.
    ''' </summary>
    Public Property Unallocated() As UInt64
        Get
            Return Me.GetEPCField( _
                ">Unallocated<", _
                23, _
                0, _
                SSCC96.MinUnallocated, _
                SSCC96.MaxUnallocated _
                )
        End Get
        Protected Set(ByVal value As UInt64)
            Me.SetEPCField( _
                ">Unallocated<", _
                23, _
                0, _
                SSCC96.MinUnallocated, _
                SSCC96.MaxUnallocated, _
                value)
        End Set
    End Property

    Public ReadOnly Property MaxCompanyPrefix() As UInt64
        Get
            Return SSCC96.GetMaxCompanyPrefix(Me.PartitionValue)
        End Get
    End Property

    Public ReadOnly Property CompanyPrefixNumBits() As Integer
        Get
            Return SSCC96.GetCompanyPrefixNumBits(Me.PartitionValue)
        End Get
    End Property

    Public ReadOnly Property CompanyPrefixLength() As Integer
        Get
            Return SSCC96.GetCompanyPrefixLength(Me.PartitionValue)
        End Get
    End Property

    ''' <summary>
    ''' Serial limits per partition, the counterpart of SGTIN-96's item reference properties.
    ''' </summary>
    Public ReadOnly Property MaxSerialNumber() As UInt64
        Get
            Return SSCC96.GetMaxSerialNumber(Me.PartitionValue)
        End Get
    End Property

    Public ReadOnly Property SerialNumberNumBits() As Integer
        Get
            Return SSCC96.GetSerialNumberNumBits(Me.PartitionValue)
        End Get
    End Property

    Public ReadOnly Property SerialNumberLength() As Integer
        Get
            Return SSCC96.GetSerialNumberLength(Me.PartitionValue)
        End Get
    End Property
#End Region

#Region "EPC Encoding"

    Public Overrides Function GetEncodingString() As String
        Return Me.FilterValue.ToString + EPCUtility.EPCEncodingSeparator + Me.GetGS1IdString()
    End Function

    Public Overrides Function GetGS1IdString() As String
        Dim NumberOfCompanyPrefixDigits As Integer = Me.CompanyPrefixLength
        Dim NumberOfSerialNumberDigits As Integer = TotalDataDigits - Me.CompanyPrefixLength
        Const StrFormat As String = "D"
        ' Both fields are zero-padded. With partition 5, prefix 614141 and serial 1234567, the
        ' result is 0614141, the separator, then 0001234567.
        Return CompanyPrefix.ToString(StrFormat + NumberOfCompanyPrefixDigits.ToString) & EPCUtility.EPCEncodingSeparator & _
            SerialNumber.ToString(StrFormat + NumberOfSerialNumberDigits.ToString)
    End Function

    Public Function CompareTo(ByVal obj As Object) As Integer
        Return SSCC96.Compare(Me, TryCast(obj, EPCEncoding))
    End Function
    Public Function CompareTo(ByVal other As SSCC96) As Integer Implements IComparable(Of SSCC96).CompareTo
        Return SSCC96.Compare(Me, other)
    End Function

    Public Overloads Function Equals(ByVal other As SSCC96) As Boolean Implements IEquatable(Of SSCC96).Equals
        Return SSCC96.Compare(Me, other) = 0
    End Function

    Public Shared Function Compare(ByVal v1 As EPCEncoding, ByVal v2 As EPCEncoding) As Integer
        Return EPCMemory.Compare(v1, v2)
    End Function

    ''' <summary>
    ''' Same flow as the SGTIN-96 parser, except that the body splits into three fields: filter,
    ''' prefix and serial.
    ''' </summary>
    Public Shared Function ParseEPCTagUri(ByVal Uri As String) As EPCTag
        Dim FilterValue As Byte
        Dim PartitionValue As Byte
        Dim CompanyPrefix As UInt64
        Dim SerialNumber As UInt64

        Dim RxMatch As Match = Regex.Match(Uri, SSCC96.UriEPCTagEncodingRegexPattern)
        If (RxMatch.Success = True) Then
            Dim BodyFields As String() = Uri.Split(":"c)(4).Split("."c)
            FilterValue = CByte(BodyFields(0))
            ' Digit count including leading zeros picks the partition; a 12-digit prefix gives 0.
            PartitionValue = LookupPartitionValue(BodyFields(1).Length)
            CompanyPrefix = CULng(BodyFields(1))
            SerialNumber = CULng(BodyFields(2))
        Else
            Throw New EPCUriInvalidException(EncodingScheme, Uri)
        End If

        Return New SSCC96(FilterValue, PartitionValue, _
            CompanyPrefix, SerialNumber)
    End Function

#Region "Static Members"

    Public Shared Function GetMaxCompanyPrefix(ByVal PartitionValue As Integer) As UInt64
        Return CULng(Math.Pow(10.0R, GetCompanyPrefixLength(PartitionValue))) - 1UL
    End Function

    Public Shared Function GetCompanyPrefixNumBits(ByVal PartitionValue As Integer) As Integer
        VerifyPartitionValueIsInRange(PartitionValue)
        Return CompanyPrefixNumBitsTable(PartitionValue)
    End Function
    Protected Shared ReadOnly CompanyPrefixNumBitsTable As Integer() = {40, 37, 34, 30, 27, 24, 20}

    Public Shared Function GetCompanyPrefixLength(ByVal PartitionValue As Integer) As Integer
        VerifyPartitionValueIsInRange(PartitionValue)
        Return CompanyPrefixLengthTable(PartitionValue)
    End Function
    Protected Shared ReadOnly CompanyPrefixLengthTable As Integer() = {12, 11, 10, 9, 8, 7, 6}

    ''' <summary>
    ''' Partition 0 gives 17 - 12 = 5 digits, so the maximum is 99999; partition 6 gives 11 digits,
    ''' so the maximum is 99999999999.
    ''' </summary>
    Public Shared Function GetMaxSerialNumber(ByVal PartitionValue As Integer) As UInt64
        Return CULng(Math.Pow(10.0R, GetSerialNumberLength(PartitionValue))) - 1UL
    End Function

    ''' <summary>
    ''' Serial bits are 58 minus the prefix bits; partition 6 leaves 38 bits, and 2^38 covers any
    ''' 11-digit value.
    ''' </summary>
    Public Shared Function GetSerialNumberNumBits(ByVal PartitionValue As Integer) As Integer
        VerifyPartitionValueIsInRange(PartitionValue)
        Return SSCC96.TotalDataBits - CompanyPrefixNumBitsTable(PartitionValue)
    End Function

    Public Shared Function GetSerialNumberLength(ByVal PartitionValue As Integer) As Integer
        VerifyPartitionValueIsInRange(PartitionValue)
        Return SSCC96.TotalDataDigits - CompanyPrefixLengthTable(PartitionValue)
    End Function

    Protected Shared Function LookupPartitionValue(ByVal CompanyPrefixLength As Integer) As Byte
        Return CByte(12 - CompanyPrefixLength)
    End Function

    Protected Shared Sub VerifyPartitionValueIsInRange(ByVal PartitionValue As Integer)
        ' Throw an exception if the Partition Value is out of bounds
        If (PartitionValue < SSCC96.MinPartitionValue) _
        Or (SSCC96.MaxPartitionValue < PartitionValue) Then
            Throw New EPCFieldOutOfRangeException(SSCC96.EncodingScheme, _
                ">Partition<", _
                PartitionValue, _
                SSCC96.MinPartitionValue, SSCC96.MaxPartitionValue)
        End If
    End Sub

#End Region

#End Region

#Region "Upward Casters"


    Protected Overrides ReadOnly Property _EncodingScheme() As String
        Get
            Return EncodingScheme
        End Get
    End Property
    Protected Overrides ReadOnly Property _UriEPCTagType() As String
        Get
            Return UriEPCTagType
        End Get
    End Property

    Protected Overrides ReadOnly Property _UriPureIdType() As String
        Get
            Return UriPureIdType
        End Get
    End Property


    ''' <summary>
    ''' Raw-data constructor matching SGTIN-96's, passing the 96-bit length and the SSCC header to
    ''' InitEPCTag.
    ''' </summary>
    Protected Friend Sub New(ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16)
        MyBase.New()
        Me.InitEPCTag(SSCC96.EncodingLength, Gen2PC, EPCData, SSCC96.HeaderValue)
    End Sub

#End Region

End Class

''' <summary>
''' A generic EPCTag for undefined EPC TDS 1.9 Encodings
''' </summary>
''' <remarks>
''' This is best used when parsing an EPC Type that is not currently supported
''' in this library.  Instances of this will support the GEN2 data and provides
''' base functionality for that data.  This will remain read-only because the 
''' upwards cast depends on the header, which may not be enough information to
''' properly set the data.
''' </remarks>
<System.CLSCompliant(False)> _
Public Class UndefinedEPCTag
    Inherits EPCTag
    Implements IComparable(Of UndefinedEPCTag), IEquatable(Of UndefinedEPCTag)

    ''' <summary>
    ''' Scheme name returned by _EncodingScheme, since these tags have no scheme of their own.
    ''' </summary>
    Public Const TagEncodingName As String = "Undefined"

    ''' <summary>
    ''' CTOR - Used when encoding an undefined EPCEncoding
    ''' </summary>
    ''' <param name="NumBits">Number of bits encoded by the EPC Encoding</param>
    ''' <param name="Header">The Header bits</param>
    Public Sub New(ByVal NumBits As Integer, ByVal Header As Byte)
        MyBase.New(NumBits, Header)
        ' Headers that EPCTagFactory recognizes are rejected with a message naming their scheme,
        ' so this public constructor builds only headers that no defined scheme claims.
        If EPCTagFactory.IsDefinedHeaderByte(Header) Then
            Throw New ArgumentException( _
                        String.Format("Header Byte ""{0}"" is defined for the ""{1}"" Encoding Scheme.", _
                        Header, EPCTagFactory.GetEncodingScheme(Header)), _
                        "Header")
        End If
    End Sub

    ''' <summary>
    ''' Without a known field layout there is no URI or GS1 form, so both string methods return
    ''' Nothing and callers must handle that.
    ''' </summary>
    Public Overrides Function GetEncodingString() As String
        Return Nothing
    End Function

    Public Overrides Function GetGS1IdString() As String
        Return Nothing
    End Function

    Public Function CompareTo(ByVal obj As Object) As Integer
        Return UndefinedEPCTag.Compare( _
                     Me, _
                     TryCast(obj, EPCEncoding))
    End Function
    Public Function CompareTo(ByVal other As UndefinedEPCTag) As Integer Implements IComparable(Of UndefinedEPCTag).CompareTo
        Return UndefinedEPCTag.Compare(Me, other)
    End Function

    Public Overloads Function Equals(ByVal other As UndefinedEPCTag) As Boolean Implements IEquatable(Of UndefinedEPCTag).Equals
        Return UndefinedEPCTag.Compare(Me, other) = 0
    End Function
    Public Overloads Shared Function Compare(ByVal v1 As EPCEncoding, ByVal v2 As EPCEncoding) As Integer
        Return EPCMemory.Compare(v1, v2)
    End Function

#Region "Upward Casters"

    Protected Friend Sub New(ByVal NumBits As Integer, ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16)
        MyBase.New()
        ' Unlike the other raw-data constructors, this InitEPCTag call passes no expected header,
        ' and the bit count comes from the caller rather than a constant.
        Me.InitEPCTag(NumBits, Gen2PC, EPCData)
    End Sub

    Protected Overrides ReadOnly Property _EncodingScheme() As String
        Get
            Return TagEncodingName
        End Get
    End Property
    ''' <summary>
    ''' Nothing for both URI type names, in line with the Nothing returned by the string methods.
    ''' </summary>
    Protected Overrides ReadOnly Property _UriEPCTagType() As String
        Get
            Return Nothing
        End Get
    End Property

    Protected Overrides ReadOnly Property _UriPureIdType() As String
        Get
            Return Nothing
        End Get
    End Property


#End Region

End Class

''' <summary>
''' Unprogrammed EPC Tag Memory
''' </summary>
''' <remarks>A Singulated Tag with a blank EPC memory bank
''' is unable to be addressed via the EPC Standard.</remarks>
<System.CLSCompliant(False)> _
Public Class UnprogrammedEPCTag
    Inherits EPCTag
    Implements IComparable(Of UnprogrammedEPCTag), IEquatable(Of UnprogrammedEPCTag)

    ''' <summary>
    ''' Header 0 marks blank EPC memory; the bit length varies by tag, so there is no length
    ''' constant.
    ''' </summary>
    Public Const HeaderValue As Byte = &H0
    Public Const EncodingScheme As String = "Unprogrammed EPC"

    Public Sub New(ByVal NumBits As Integer)
        MyBase.New(NumBits, UnprogrammedEPCTag.HeaderValue)
        ' Valid lengths run from 8, the width of the Byte header, up to the inherited
        ' MaxEPCDataBits, both inclusive; anything else throws ArgumentOutOfRangeException naming
        ' NumBits.
        If (NumBits < 8) OrElse (MaxEPCDataBits < NumBits) Then
            Dim errmsg As String = String.Format( _
                "{0} value {1} is out of range [{2}, {3}].", _
                "NumBits", _
                NumBits, _
                8, MaxEPCDataBits)
            Throw New ArgumentOutOfRangeException("NumBits", errmsg)
        End If
    End Sub

    ''' <summary>
    ''' A blank tag has no identity to format, so both string forms are Nothing.
    ''' </summary>
    Public Overrides Function GetEncodingString() As String
        Return Nothing
    End Function
    Public Overrides Function GetGS1IdString() As String
        Return Nothing
    End Function

    Public Function CompareTo(ByVal obj As Object) As Integer
        Return UnprogrammedEPCTag.Compare( _
                     Me, _
                     TryCast(obj, EPCEncoding))
    End Function
    Public Function CompareTo(ByVal other As UnprogrammedEPCTag) As Integer Implements IComparable(Of UnprogrammedEPCTag).CompareTo
        Return UnprogrammedEPCTag.Compare(Me, other)
    End Function

    Public Overloads Function Equals(ByVal other As UnprogrammedEPCTag) As Boolean Implements IEquatable(Of UnprogrammedEPCTag).Equals
        Return UnprogrammedEPCTag.Compare(Me, other) = 0
    End Function
    Public Overloads Shared Function Compare(ByVal v1 As EPCEncoding, ByVal v2 As EPCEncoding) As Integer
        Return EPCMemory.Compare(v1, v2)
    End Function

#Region "Upward Casters"

    ''' <summary>
    ''' Takes the length from the caller while still passing header 0 to InitEPCTag; this
    ''' constructor has no 8 to MaxEPCDataBits check.
    ''' </summary>
    Protected Friend Sub New(ByVal NumBits As Integer, ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16)
        MyBase.New()
        Me.InitEPCTag(NumBits, Gen2PC, EPCData, UnprogrammedEPCTag.HeaderValue)
    End Sub

    Protected Overrides ReadOnly Property _EncodingScheme() As String
        Get
            Return UnprogrammedEPCTag.EncodingScheme
        End Get
    End Property
    ''' <summary>
    ''' Blank memory has no URI forms, so both URI type names are Nothing.
    ''' </summary>
    Protected Overrides ReadOnly Property _UriEPCTagType() As String
        Get
            Return Nothing
        End Get
    End Property

    Protected Overrides ReadOnly Property _UriPureIdType() As String
        Get
            Return Nothing
        End Get
    End Property


#End Region

End Class

End Namespace
