Imports System.Text.RegularExpressions
Imports StringProtection.EncryptedStrings

Namespace RFID.EPCglobal.TDS
    ''' <summary>
    ''' A GSRN-96 tag is 96 bits. The header sits in bits 95..88, the Filter Value in 87..85 and the
    ''' Partition Value in 84..82. Company Prefix and Service Reference share bits 81..24, and the
    ''' Unallocated field fills bits 23..0.
    ''' </summary>
    <CLSCompliant(False)>
    Public Class GSRN96
        Inherits EPCTag
        Implements IComparable(Of GSRN96)
        Implements IEquatable(Of GSRN96)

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
        ''' The value of the EPC header for an EPC Type 1 (GSRN-96).
        ''' </summary>
        Public Const HeaderValue As Byte = &H2D

        ''' <summary>
        ''' The total number of bits as the EPC tag's encoding scheme specified.
        ''' </summary>
        Public Const EncodingLength As Integer = 96

        ''' <summary>
        ''' The EPC tag's encoding scheme.
        ''' </summary>
        Public Const EncodingScheme As String = "GSRN-96"

        ''' <summary>
        ''' The EPC tag's type used in Pure Identity EPC URIs.
        ''' </summary>
        Public Const UriEPCTagType As String = "gsrn-96"

        ''' <summary>
        ''' The EPC tag's 'pure-identity' pattern element.
        ''' </summary>
        Public Const UriPureIdType As String = "gsrn"

        ''' <summary>
        ''' The regex pattern to represent the Filter Value portion in the EPC tag URI body.
        ''' </summary>
        Protected Const RegexPattern_FilterValue As String = "[0-7]"

        ''' <summary>
        ''' The regex pattern to represent the Company Prefix portion in the EPC tag URI body.
        ''' </summary>
        Protected Const RegexPattern_CompanyPrefix As String = "[0-9]{6,12}"

        ''' <summary>
        ''' The regex pattern to represent the Service Reference portion in the EPC tag URI body.
        ''' </summary>
        Protected Const RegexPattern_ServiceReference As String = "[0-9]{5,11}"

        ''' <summary>
        ''' The regex pattern to represent a concatenation of the Company Prefix and
        ''' Service Reference portions in the EPC tag URI body
        ''' </summary>
        Protected Const RegexPattern_CompanyPrefix_AND_ServiceReference As String =
            "([0-9]{12}\.[0-9]{5}|[0-9]{11}\.[0-9]{6}|[0-9]{10}\.[0-9]{7}|[0-9]{9}\.[0-9]{8}|[0-9]{8}\.[0-9]{9}|[0-9]{7}\.[0-9]{10}|[0-9]{6}\.[0-9]{11})"

        ''' <summary>
        ''' The regex pattern to represent the EPC tag URI body.
        ''' </summary>
        Public Const UriEPCTagBodyRegexPattern As String =
            RegexPattern_FilterValue & "\." & RegexPattern_CompanyPrefix_AND_ServiceReference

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
        ''' Minimum allowed numeric value in the Service Reference portion.
        ''' </summary>
        Public Const MinServiceReference As ULong = 0

        ''' <summary>
        ''' Minimum allowed numeric value in the Unallocated portion.
        ''' </summary>
        Public Const MinUnallocated As ULong = 0

        ''' <summary>
        ''' Maximum allowed numeric value in the Unallocated portion.
        ''' </summary>
        Public Const MaxUnallocated As ULong = 0

        ''' <summary>
        ''' The total number of bits after the first 8 bits, which hold the EPC header.
        ''' </summary>
        Protected Const TotalDataBits As Integer = 58

        ''' <summary>
        ''' The total number of digits/numbers, which include Company Prefix value and
        '''  Service Reference value.
        ''' </summary>
        Protected Const TotalDataDigits As Integer = 17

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
            12, 11, 10, 9, 8, 7, 6
        }

        ''' <summary>
        ''' Creates an instance of GSRN96 EPC tag.
        ''' </summary>
        ''' <param name="FilterValue">The Filter Value portion in the tag.</param>
        ''' <param name="PartitionValue">The Partition Value portion in the tag.</param>
        ''' <param name="CompanyPrefix">The Company Prefix portion in the tag.</param>
        ''' <param name="ServiceReference">The Service Reference portion in the tag.</param>
        Public Sub New(FilterValue As Byte, PartitionValue As Byte,
                       CompanyPrefix As ULong, ServiceReference As ULong)
            ' PartitionValue is assigned before CompanyPrefix and ServiceReference because
            ' changing it zeroes both fields and moves their bit ranges.
            MyBase.New(EncodingLength, GSRN96.HeaderValue)

            Me.FilterValue = FilterValue
            Me.PartitionValue = PartitionValue
            Me.CompanyPrefix = CompanyPrefix
            Me.ServiceReference = ServiceReference
            ' MaxUnallocated is 0, so 0 is the only value this field accepts.
            Me.Unallocated = 0
        End Sub

        ''' <summary>
        ''' The Filter Value portion in the tag.
        ''' </summary>
        Public Property FilterValue() As Byte
            Get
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
                ' Both fields together always span bits 81..24 under any partition. Zeroing them
                ' clears the whole span before the new layout takes effect. When the value is
                ' unchanged, nothing is cleared.
                If value <> PartitionValue Then
                    'If we are switching to a different Partition Value then we need to reset the
                    '  related encoding fields to avoid overlap with the new partition's field
                    '  boundaries.
                    Me.CompanyPrefix = 0
                    Me.ServiceReference = 0
                    ' The fields are zeroed before this write, so they are cleared using the old
                    ' partition's boundaries.
                    SetEPCField(DecryptString(49410), 84, 82, CULng(MinPartitionValue), CULng(MaxPartitionValue), CULng(value))
                End If
            End Set
        End Property

        ''' <summary>
        ''' The Company Prefix portion in the tag.
        ''' </summary>
        Public Property CompanyPrefix() As ULong
            Get
                ' The low bit is 82 minus the field width. For partition 0 the prefix uses bits
                ' 81..42.
                Return GetEPCField(DecryptString(49444), 81, 82 - Me.CompanyPrefixNumBits, MinCompanyPrefix, MaxCompanyPrefix)
            End Get
            Set(value As ULong)
                SetEPCField(DecryptString(49444), 81, 82 - Me.CompanyPrefixNumBits, MinCompanyPrefix, MaxCompanyPrefix, value)
            End Set
        End Property

        ''' <summary>
        ''' The Service Reference portion in the tag.
        ''' </summary>
        Public Property ServiceReference() As ULong
            Get
                ' The field always ends at bit 24 and is 58 minus the prefix width wide. Partition
                ' 0 gives 18 bits, whose limit of 262143 covers the 5-digit maximum of 99999.
                ' Partition 6 gives 38 bits, whose limit of 274877906943 covers the 11-digit
                ' maximum of 99999999999.
                Return GetEPCField(DecryptString(52588), 81 - Me.CompanyPrefixNumBits, 24, MinServiceReference, MaxServiceReference)
            End Get
            Set(value As ULong)
                SetEPCField(DecryptString(52588), 81 - Me.CompanyPrefixNumBits, 24, MinServiceReference, MaxServiceReference, value)
            End Set
        End Property

        ''' <summary>
        ''' The Unallocated portion in the tag.
        ''' </summary>
        Public Property Unallocated() As ULong
            Get
                ' The field is 24 bits wide, but its maximum is 0, so only 0 can be stored in it.
                Return GetEPCField(DecryptString(52626), 23, 0, MinUnallocated, MaxUnallocated)
            End Get
            Protected Set(value As ULong)
                SetEPCField(DecryptString(52626), 23, 0, MinUnallocated, MaxUnallocated, value)
            End Set
        End Property

        ''' <summary>
        ''' The maximum allowed numeric value in the Company Prefix portion based on the
        '''  Partition Value.
        ''' </summary>
        Public ReadOnly Property MaxCompanyPrefix() As ULong
            Get
                ' For partition 0 the prefix has 12 digits, so the maximum is 999999999999.
                Return GSRN96.GetMaxCompanyPrefix(Me.PartitionValue)
            End Get
        End Property

        ''' <summary>
        ''' The number of bits used by the Company Prefix portion based on the
        '''  Partition Value.
        ''' </summary>
        Public ReadOnly Property CompanyPrefixNumBits() As Integer
            Get
                Return GSRN96.GetCompanyPrefixNumBits(Me.PartitionValue)
            End Get
        End Property

        ''' <summary>
        ''' The number of decimal digits used by the Company Prefix portion based
        '''  on the Partition Value.
        ''' </summary>
        Public ReadOnly Property CompanyPrefixLength() As Integer
            Get
                Return GSRN96.GetCompanyPrefixLength(Me.PartitionValue)
            End Get
        End Property

        ''' <summary>
        ''' The maximum allowed numeric value in the Service Reference portion based on the
        '''  Partition Value.
        ''' </summary>
        Public ReadOnly Property MaxServiceReference() As ULong
            Get
                Return GSRN96.GetMaxServiceReference(Me.PartitionValue)
            End Get
        End Property

        ''' <summary>
        ''' The number of bits used by the Service Reference portion based on the
        '''  Partition Value.
        ''' </summary>
        Public ReadOnly Property ServiceReferenceNumBits() As Integer
            Get
                Return GSRN96.GetServiceReferenceNumBits(Me.PartitionValue)
            End Get
        End Property

        ''' <summary>
        ''' The number of digits used by the Service Reference portion based on the
        '''  Partition Value.
        ''' </summary>
        Public ReadOnly Property ServiceReferenceLength() As Integer
            Get
                Return GSRN96.GetServiceReferenceLength(Me.PartitionValue)
            End Get
        End Property

        ''' <summary>
        ''' Returns tag encoding as numbers in text format.
        ''' </summary>
        ''' <returns>Tag encoding in number text format.</returns>
        Public Overrides Function GetEncodingString() As String
            ' The result looks like "filter.prefix.servicereference"; there is no serial part.
            Return Me.FilterValue.ToString & "." & Me.GetGS1IdString
        End Function

        ''' <summary>
        ''' Returns tag data as numeric values in text format.
        ''' </summary>
        ''' <returns>Tag data as numeric values in text format.</returns>
        Public Overrides Function GetGS1IdString() As String
            Dim CompanyPrefixLen As Integer = Me.CompanyPrefixLength
            ' The prefix and service reference digits always add up to 17. For example, a 12-digit
            ' prefix leaves 5 digits, and a 6-digit prefix leaves 11.
            Dim ServiceReferenceLen As Integer = GSRN96.TotalDataDigits - Me.CompanyPrefixLength

            ' The service reference always has at least 5 digits, so this method does not need the
            ' empty-part case that GRAI96 handles.
            Return Me.CompanyPrefix.ToString(DecryptString(49506) & CompanyPrefixLen.ToString) & "." &
                   Me.ServiceReference.ToString(DecryptString(49506) & ServiceReferenceLen.ToString)
        End Function

        ''' <summary>
        ''' Compares this instance to a another instance and returns an integer indicating
        '''  whether the tag values are less than, equal to, or greater than the other.
        ''' </summary>
        ''' <returns>A signed number indicating the relative value of this tag and the 'other'
        ''' object parameter.</returns>
        Public Overloads Function CompareTo(obj As Object) As Integer

            ' An argument that is not an EPCEncoding reaches Compare as Nothing.
            Return GSRN96.Compare(Me, TryCast(obj, EPCEncoding))
        End Function

        ''' <summary>
        ''' Compares this instance to a specified instance and returns an integer indicating
        '''  whether the tag values are less than, equal to, or greater than the other.
        ''' </summary>
        ''' <param name="other">Another instance to compare to.</param>
        ''' <returns>A signed number indicating the relative value of this tag and the 'other'
        ''' object parameter.</returns>
        Public Overloads Function CompareTo(other As GSRN96) As Integer _
            Implements IComparable(Of GSRN96).CompareTo

            Return GSRN96.Compare(Me, other)
        End Function

        ''' <summary>
        ''' Determines whether the tag value equals to the specified instance.
        ''' </summary>
        ''' <param name="other">Another instance to compare for equality.</param>
        ''' <returns>True if the tag values are equal, false otherwise.</returns>
        Public Overloads Function Equals(other As GSRN96) As Boolean _
            Implements IEquatable(Of GSRN96).Equals

            ' Equality is defined through Compare, so Equals and a result of 0 from CompareTo
            ' always agree.
            Return GSRN96.Compare(Me, other) = 0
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
            If Not Regex.Match(Uri, DecryptString(52652)).Success Then
                Throw New EPCUriInvalidException(DecryptString(49236), Uri)
            End If

            ' Index 4 is the body only in the "urn:epc:tag:gsrn-96:body" form, which has four
            ' colons before the body.
            Dim UriParts As String() = Uri.Split(New Char() {":"c})
            ' The body splits into exactly three parts: filter, prefix and service reference.
            Dim BodyParts As String() = UriParts(4).Split(New Char() {"."c})

            Dim FilterValue As Byte = CByte(BodyParts(0))
            ' The partition comes from the number of prefix digits. For example, 12 digits give
            ' partition 0 and 6 digits give partition 6.
            Dim PartitionValue As Byte = GSRN96.LookupPartitionValue(BodyParts(1).Length)
            Dim CompanyPrefix As ULong = CULng(BodyParts(1))
            ' In UriEPCTagBodyRegexPattern the service reference length is tied to the prefix
            ' length, so the two always add up to 17 digits.
            Dim ServiceReference As ULong = CULng(BodyParts(2))

            Return New GSRN96(FilterValue, PartitionValue,
                              CompanyPrefix, ServiceReference)
        End Function

        ''' <summary>
        ''' Retrieves the related value of the maximum allowed numeric value in the
        '''  Company Prefix portion based on the given value of the Partition Value.
        ''' </summary>
        ''' <param name="PartitionValue">A valid value for the Partition Value field.</param>
        ''' <returns>The maximum allowed numeric value in the Company Prefix portion
        '''  based on the given Partition Value.</returns>
        Public Overloads Shared Function GetMaxCompanyPrefix(PartitionValue As Integer) As ULong

            ' Math.Pow returns a Double, and every power up to 10^12 is exact in a Double.
            Return CULng(Math.Pow(10, GSRN96.GetCompanyPrefixLength(PartitionValue))) - 1UL
        End Function

        ''' <summary>
        ''' Retrieves the related value of the number of bits used by the Company Prefix
        '''  portion based on the give value of the Partition Value.
        ''' </summary>
        ''' <param name="PartitionValue">A valid value for the Partition Value field.</param>
        ''' <returns>Number of bits used by the Company Prefix portion based on the
        '''  given Partition Value.</returns>
        Public Overloads Shared Function GetCompanyPrefixNumBits(PartitionValue As Integer) As Integer

            GSRN96.VerifyPartitionValueIsInRange(PartitionValue)

            ' The partition value is used directly as the table index, so the range check above
            ' must come first.
            Return GSRN96.CompanyPrefixNumBitsTable(PartitionValue)
        End Function

        ''' <summary>
        ''' Retrieves the related value of the number of decimal digits used by the
        '''  Company Prefix portion based on the given Partition Value.
        ''' </summary>
        ''' <param name="PartitionValue">A valid value for the Partition Value field.</param>
        ''' <returns>Number of digits used by the Company Prefix portion based on the
        '''  given Partition Value.</returns>
        Public Overloads Shared Function GetCompanyPrefixLength(PartitionValue As Integer) As Integer

            GSRN96.VerifyPartitionValueIsInRange(PartitionValue)

            Return GSRN96.CompanyPrefixLengthTable(PartitionValue)
        End Function

        ''' <summary>
        ''' Retrieves the related value of the maximum allowed numeric value in the
        '''  Service Reference portion based on the given value of the Partition Value.
        ''' </summary>
        ''' <param name="PartitionValue">A valid value for the Partition Value field.</param>
        ''' <returns>The maximum allowed numeric value in the Service Reference portion
        '''  based on the given Partition Value.</returns>
        Public Overloads Shared Function GetMaxServiceReference(PartitionValue As Integer) As ULong

            ' Service reference lengths run from 5 to 11 digits, so 10^11 is the largest power
            ' used.
            Return CULng(Math.Pow(10, GSRN96.GetServiceReferenceLength(PartitionValue))) - 1UL
        End Function

        ''' <summary>
        ''' Retrieves the related value of the number of bits used by the Service Reference
        '''  portion based on the give value of the Partition Value.
        ''' </summary>
        ''' <param name="PartitionValue">A valid value for the Partition Value field.</param>
        ''' <returns>Number of bits used by the Service Reference portion based on the
        '''  given Partition Value.</returns>
        Public Overloads Shared Function GetServiceReferenceNumBits(PartitionValue As Integer) As Integer

            GSRN96.VerifyPartitionValueIsInRange(PartitionValue)

            ' For partition 3, 58 - 30 gives 28 bits, which covers the 8-digit maximum of
            ' 99999999.
            Return GSRN96.TotalDataBits - GSRN96.CompanyPrefixNumBitsTable(PartitionValue)
        End Function

        ''' <summary>
        ''' Retrieves the related value of the number of decimal digits used by the
        '''  Service Reference portion based on the given Partition Value.
        ''' </summary>
        ''' <param name="PartitionValue">A valid value for the Partition Value field.</param>
        ''' <returns>Number of digits used by the Service Reference portion based
        '''  on the given Partition Value.</returns>
        Public Overloads Shared Function GetServiceReferenceLength(PartitionValue As Integer) As Integer

            GSRN96.VerifyPartitionValueIsInRange(PartitionValue)

            ' For partition 3, 17 - 9 gives 8 digits.
            Return GSRN96.TotalDataDigits - GSRN96.CompanyPrefixLengthTable(PartitionValue)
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
            Me.InitEPCTag(GSRN96.EncodingLength, Gen2PC, EPCData,
                          GSRN96.HeaderValue)
        End Sub

        Protected Overrides ReadOnly Property _EncodingScheme() As String
            Get
                Return DecryptString(49236)
            End Get
        End Property

        Protected Overrides ReadOnly Property _UriEPCTagType() As String
            Get
                Return DecryptString(48758)
            End Get
        End Property

        Protected Overrides ReadOnly Property _UriPureIdType() As String
            Get
                Return DecryptString(52992)
            End Get
        End Property

        Protected Shared Function LookupPartitionValue(CompanyPrefixLength As Integer) As Byte

            ' The literal 12 is the longest prefix length. TotalDataDigits cannot be used here
            ' because in this class it is 17. A length above 12 gives a negative number, and CByte
            ' throws OverflowException for it.
            Return CByte(12 - CompanyPrefixLength)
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
                Throw New EPCFieldOutOfRangeException(DecryptString(49236), DecryptString(49410),
                                                        PartitionValue, MinPartitionValue, MaxPartitionValue)
            End If
        End Sub

    End Class
End Namespace
