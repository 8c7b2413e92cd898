' Models a 113-bit GDTI tag whose fields are bit ranges in the EPC memory of the EPCTag base, read
' and written through GetEPCField and SetEPCField. The partition value decides how the 41 data
' bits from bit 98 to bit 58, and the 12 data digits, are split between company prefix and
' document type. For that reason those properties and the Max/NumBits/Length helpers all read the
' current partition first. The serial number is a digit string kept in bits 57 to 0 behind an
' indicator digit 1, which preserves leading zeros. ParseEPCTagUri builds an instance from a tag
' URI, and GetEncodingString gives back the matching dotted body.
Imports System.Text.RegularExpressions

Namespace RFID.EPCglobal.TDS
    <System.CLSCompliant(False)>
    Public Class GDTI113 : Inherits EPCTag : Implements IComparable(Of GDTI113), IEquatable(Of GDTI113)

#Region " Const Declarations "


        ''' <summary>
        ''' Passed with EncodingLength to the base constructor and to InitEPCTag, so every instance
        ''' of this class is created with this header.
        ''' </summary>
        Public Const HeaderValue As Byte = &H3A
        ''' <summary>
        ''' Total bit length of the encoding; the fields below occupy bits 104 down to 0.
        ''' </summary>
        Public Const EncodingLength As Integer = 113
        Public Const EncodingScheme As String = "GDTI-113"
        Public Const UriEPCTagType As String = "gdti-113"
        Public Const UriPureIdType As String = "gdti"

        Protected Const RegexPattern_FilterValue As String = "[0-7]"
        ''' <summary>
        ''' Company prefix and document type always total 12 digits with a dot between them, and the
        ''' prefix takes 6 to 12 of them. A 12-digit prefix leaves the document type empty, so the
        ''' dot is followed directly by the next dot.
        ''' </summary>
        Protected Const RegexPattern_CompanyPrefix_AND_DocumentType As String = "([0-9]{12}\.|[0-9]{11}\.[0-9]{1}|[0-9]{10}\.[0-9]{2}|[0-9]{9}\.[0-9]{3}|[0-9]{8}\.[0-9]{4}|[0-9]{7}\.[0-9]{5}|[0-9]{6}\.[0-9]{6})"
        ''' <summary>
        ''' One to 17 digits, leading zeros allowed, since the serial is kept as text.
        ''' </summary>
        Protected Const RegexPattern_SerialNumber As String = "([0-9]{1,17})"
        Public Const UriEPCTagBodyRegexPattern As String = RegexPattern_FilterValue & "\." &
                                                           RegexPattern_CompanyPrefix_AND_DocumentType & "\." &
                                                           RegexPattern_SerialNumber
        ''' <summary>
        ''' Anchored so that only a whole URN with exactly this tag type matches; ParseEPCTagUri
        ''' relies on that before it splits the string.
        ''' </summary>
        Public Const UriEPCTagEncodingRegexPattern As String = "^urn:epc:tag:" & UriEPCTagType & ":" & UriEPCTagBodyRegexPattern & "$"

        Public Const MinFilterValue As Byte = 0
        Public Const MaxFilterValue As Byte = 7

        Public Const MinPartitionValue As Byte = 0
        Public Const MaxPartitionValue As Byte = 6

        Public Const MinCompanyPrefix As ULong = 0
        Public Const MinDocumentType As ULong = 0
        Public Const MinSerialNumber As ULong = 0
        Public Const MaxSerialNumber As ULong = 99999999999999999

        Public Const MinSerialNumberLength As Integer = 1
        Public Const MaxSerialNumberLength As Integer = 17

        ''' <summary>
        ''' Bits and digits shared by company prefix and document type under every partition; the
        ''' document type's width is whatever remains after the partition's prefix width is
        ''' subtracted.
        ''' </summary>
        Protected Const TotalDataBits As Integer = 41
        Protected Const TotalDataDigits As Integer = 12

        ''' <summary>
        ''' Indexed by partition value 0 to 6; partition 5 gives the prefix 24 bits, leaving the
        ''' document type 41 - 24 = 17.
        ''' </summary>
        Protected Shared ReadOnly CompanyPrefixNumBitsTable() As Integer =
            {40, 37, 34, 30, 27, 24, 20}
        ''' <summary>
        ''' Always 12 minus the partition value, which LookupPartitionValue inverts; partition 5
        ''' gives 7 prefix digits and 12 - 7 = 5 document type digits.
        ''' </summary>
        Protected Shared ReadOnly CompanyPrefixLengthTable() As Integer =
            {12, 11, 10, 9, 8, 7, 6}

#End Region

#Region " Enums "

        Public Enum FilterValues As Byte
            AllOthers = 0
            _Reserved_1 = 1
            _Reserved_2 = 2
            _Reserved_3 = 3
            _Reserved_4 = 4
            _Reserved_5 = 5
            _Reserved_6 = 6
            _Reserved_7 = 7
        End Enum

#End Region

#Region " Constructor "

        ''' <summary>
        ''' PartitionValue must be set before CompanyPrefix and DocumentType. A partition change
        ''' clears both of them, and their bit positions and bounds depend on the partition.
        ''' </summary>
        Public Sub New(ByVal FilterValue As Byte,
                       ByVal PartitionValue As Byte,
                       ByVal CompanyPrefix As ULong,
                       ByVal DocumentType As ULong,
                       ByVal SerialNumber As String)
            MyBase.New(EncodingLength, HeaderValue)

            Me.FilterValue = FilterValue
            Me.PartitionValue = PartitionValue
            Me.CompanyPrefix = CompanyPrefix
            Me.DocumentType = DocumentType
            Me.SerialNumber = SerialNumber
        End Sub

#End Region

#Region " Properties "

#Region " Fields "

        Public Property FilterValue() As Byte
            Get
                ' Three bits, 104 to 102, holding 0 to 7.
                Return CByte(Me.GetEPCField("Filter Value", 104, 102, MinFilterValue, MaxFilterValue))
            End Get
            Set(ByVal value As Byte)
                Me.SetEPCField("Filter Value", 104, 102, MinFilterValue, MaxFilterValue, value)
            End Set
        End Property

        Public Property PartitionValue As Byte
            Get
                ' Three bits, 101 to 99; only 0 to 6 are accepted, matching the partition tables.
                ' The setter is Protected.
                Return CByte(Me.GetEPCField("Partition Value", 101, 99, MinPartitionValue, MaxPartitionValue))
            End Get
            Protected Set(ByVal value As Byte)
                ' Setting the same value does nothing, so an unchanged partition never wipes the
                ' existing fields. Both fields are zeroed while the old partition still defines
                ' their widths. Together they always span bits 98 to 58, so once the new partition
                ' is written both read 0 under the new layout as well.
                If value <> Me.PartitionValue Then
                    '
                    ' We have changed the partition value, so we need to reset the CompanyPrefix and DocumentType
                    ' fields to prevent overflow errors. The Standard does not specify that the CompanyPrefix or 
                    ' DocumentType fields should be cleared, but it is good practice to keep the object valid at
                    ' all times.
                    '
                    Me.CompanyPrefix = 0
                    Me.DocumentType = 0
                    Me.SetEPCField("Partition Value", 101, 99, MinPartitionValue, MaxPartitionValue, value)
                End If
            End Set
        End Property

        Public Property CompanyPrefix As ULong
            Get
                ' Starts at bit 98 and spans CompanyPrefixNumBits bits; for partition 0 that is 40
                ' bits ending at bit 59, bounded by 999999999999.
                Return Me.GetEPCField("Company Prefix", 98, 99 - Me.CompanyPrefixNumBits, MinCompanyPrefix, Me.MaxCompanyPrefix)
            End Get
            Set(ByVal value As ULong)
                Me.SetEPCField("Company Prefix", 98, 99 - Me.CompanyPrefixNumBits, MinCompanyPrefix, Me.MaxCompanyPrefix, value)
            End Set
        End Property

        Public Property DocumentType As ULong
            Get
                ' Fills whatever the prefix leaves of bits 98 to 58. For partition 6 the prefix
                ' ends at bit 79 and the document type takes bits 78 to 58, up to 999999. For
                ' partition 0 it is the single bit 58, with a maximum of 0.
                Return Me.GetEPCField("Document Type", 98 - Me.CompanyPrefixNumBits, 58, MinDocumentType, Me.MaxDocumentType)
            End Get
            Set(ByVal value As ULong)
                Me.SetEPCField("Document Type", 98 - Me.CompanyPrefixNumBits, 58, MinDocumentType, Me.MaxDocumentType, value)
            End Set
        End Property

        Public Property SerialNumber As String
            Get
                ' Bits 57 to 0 hold the number produced by EncodeSerialNumber. DecodeSerialNumber
                ' turns it back into text and throws if the indicator digit is absent, as when
                ' these bits are all zero.
                Return Me.GetEPCField("Serial Number", 57, 0, AddressOf DecodeSerialNumber)
            End Get
            Set(ByVal value As String)
                Me.SetEPCField("Serial Number", 57, 0, AddressOf EncodeSerialNumber, value)
            End Set
        End Property

#End Region

#Region " Virtual Fields "

        ''' <summary>
        ''' Each derived property re-reads PartitionValue from memory on every access, so it tracks
        ''' the current layout.
        ''' </summary>
        Public ReadOnly Property MaxCompanyPrefix() As ULong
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

        Public ReadOnly Property MaxDocumentType() As ULong
            Get
                Return GetMaxDocumentType(Me.PartitionValue)
            End Get
        End Property

        Public ReadOnly Property DocumentTypeNumBits As Integer
            Get
                Return GetDocumentTypeNumBits(Me.PartitionValue)
            End Get
        End Property

        Public ReadOnly Property DocumentTypeLength As Integer
            Get
                Return GetDocumentTypeLength(Me.PartitionValue)
            End Get
        End Property

#End Region

#End Region

#Region " Public Methods "

        Public Overrides Function GetEncodingString() As String
            ' Example: filter 3, partition 5, prefix 614141, document type 12345 and serial 007
            ' give 3.0614141.12345.007. That is the body ParseEPCTagUri accepts after
            ' urn:epc:tag:gdti-113:.
            Return Me.FilterValue.ToString & "." & Me.GetGS1IdString
        End Function

        Public Overrides Function GetGS1IdString() As String

            ' Company Prefix
            Dim CompanyPrefixLen = Me.CompanyPrefixLength
            Dim DocumentTypeLen = TotalDataDigits - Me.CompanyPrefixLength
            ' Zero-padding to the partition's digit count restores leading zeros the numeric field
            ' cannot hold, e.g. prefix 614141 with 7 digits becomes 0614141.
            Dim GS1Id As String = Me.CompanyPrefix.ToString("D" & CompanyPrefixLen.ToString) & "."

            ' Document Type
            If DocumentTypeLen > 0 Then
                ' Under partition 0 the document type has no digits, so nothing follows this dot
                ' and the result contains two dots in a row.
                GS1Id &= Me.DocumentType.ToString("D" & DocumentTypeLen.ToString)
            End If

            ' Serial Number
            GS1Id = GS1Id & "." & Me.SerialNumber

            Return GS1Id
        End Function

        Public Overloads Function CompareTo(ByVal obj As Object) As Integer
            ' Any argument that is not an EPCEncoding reaches Compare as Nothing.
            Return GDTI113.Compare(Me, TryCast(obj, EPCEncoding))
        End Function

        Public Overloads Function CompareTo(ByVal other As GDTI113) As Integer Implements IComparable(Of GDTI113).CompareTo
            Return GDTI113.Compare(Me, other)
        End Function

        Public Overloads Function Equals(ByVal other As GDTI113) As Boolean Implements IEquatable(Of GDTI113).Equals
            ' Equality means Compare returns 0, which keeps it consistent with CompareTo.
            Return GDTI113.Compare(Me, other) = 0
        End Function

#Region " Shared Methods "

        Public Shared Function Compare(ByVal v1 As EPCEncoding, ByVal v2 As EPCEncoding) As Integer
            ' Ordering is delegated entirely to EPCMemory.Compare.
            Return EPCMemory.Compare(v1, v2)
        End Function

#Region " ParseEPCTagUri() "

        Public Shared Function ParseEPCTagUri(ByVal Uri As String) As EPCTag

            Dim EPCBody() As String

            ' Validation comes first, so the splitting and conversions below only ever see a
            ' well-formed body.
            If Regex.Match(Uri, UriEPCTagEncodingRegexPattern).Success = False Then
                Throw New EPCUriInvalidException(EncodingScheme, Uri)
            End If
            ' Colon piece 4 is the body, e.g. 3.0614141.12345.007, which splits into filter,
            ' prefix, document type and serial.
            EPCBody = Uri.Split(":"c)(4).Split("."c)

            Dim FilterValue = CType(EPCBody(0), Byte)
            ' The prefix's digit count selects the partition: 7 digits give 12 - 7 = 5.
            Dim PartitionValue = LookupPartitionValue(EPCBody(1).Length)
            Dim CompanyPrefix = CType(EPCBody(1), ULong)
            ' A 12-digit prefix leaves this piece empty, so the document type becomes 0, the only
            ' value partition 0 allows.
            Dim DocumentType As ULong = If(EPCBody(2) = "", 0UL, CType(EPCBody(2), ULong))
            ' Kept as text so that leading zeros survive into EncodeSerialNumber.
            Dim SerialNumber = EPCBody(3)

            ' The constructor applies the partition before the prefix and document type, so both
            ' are written with this partition's widths and bounds.
            Return New GDTI113(FilterValue, PartitionValue, CompanyPrefix, DocumentType, SerialNumber)
        End Function

#End Region

#Region " Get/SetPartitionQualities() "

        Public Shared Function GetMaxCompanyPrefix(ByVal PartitionValue As Integer) As ULong
            ' 10 raised to the prefix length, minus 1: partition 2 gives 10 digits and 9999999999.
            ' It goes through GetCompanyPrefixLength, so an out-of-range partition throws there.
            Return CType(10 ^ GetCompanyPrefixLength(PartitionValue), ULong) - 1UL
        End Function

        Public Shared Function GetCompanyPrefixNumBits(ByVal PartitionValue As Integer) As Integer
            ' The check runs before indexing, so a bad partition raises
            ' EPCFieldOutOfRangeException instead of an array index error.
            GDTI113.VerifyPartitionValueIsInRange(PartitionValue)
            Return GDTI113.CompanyPrefixNumBitsTable(PartitionValue)
        End Function

        Public Shared Function GetCompanyPrefixLength(ByVal PartitionValue As Integer) As Integer
            GDTI113.VerifyPartitionValueIsInRange(PartitionValue)
            Return GDTI113.CompanyPrefixLengthTable(PartitionValue)
        End Function

        Public Shared Function GetMaxDocumentType(ByVal PartitionValue As Integer) As ULong
            ' Partition 0 gives 0 digits, so 10^0 - 1 = 0 and the document type must be 0.
            Return CType(10 ^ GetDocumentTypeLength(PartitionValue), ULong) - 1UL
        End Function

        Public Shared Function GetDocumentTypeNumBits(ByVal PartitionValue As Integer) As Integer
            GDTI113.VerifyPartitionValueIsInRange(PartitionValue)
            ' Whatever the prefix leaves of the 41 bits: partition 3 gives 41 - 30 = 11.
            Return GDTI113.TotalDataBits - GDTI113.CompanyPrefixNumBitsTable(PartitionValue)
        End Function

        Public Shared Function GetDocumentTypeLength(ByVal PartitionValue As Integer) As Integer
            GDTI113.VerifyPartitionValueIsInRange(PartitionValue)
            Return GDTI113.TotalDataDigits - GDTI113.CompanyPrefixLengthTable(PartitionValue)
        End Function

#End Region

#Region " IsValid/Encode/DecodeXXXXX() "

        Public Shared Function IsValidSerialNumber(ByVal SerialNumber As String) As Boolean

            ' Anchored, so the whole string must be 1 to 17 digits; an empty string fails.
            Return Regex.IsMatch(SerialNumber, "^" & RegexPattern_SerialNumber & "$")
        End Function

        Public Shared Function EncodeSerialNumber(ByVal SerialNumber As String) As ULong
            SerialNumber = SerialNumber.Trim()
            If IsValidSerialNumber(SerialNumber) = False Then
                Throw New EPCFieldInvalidException(EncodingScheme, "Serial Number", SerialNumber)
            End If
            ' The input is trimmed and validated first. Prefixing 1 keeps leading zeros, so 007
            ' becomes 1007. The largest input, 17 nines, becomes 199999999999999999, which fits in
            ' the 58 bits from 57 to 0.
            Return CType("1" & SerialNumber, ULong)
        End Function

        Public Shared Function DecodeSerialNumber(ByVal EncodedSerialNumber As ULong) As String
            Dim EncodedDigits = EncodedSerialNumber.ToString()
            ' ULong.ToString never yields an empty string, so in practice this rejects any value
            ' whose first digit is not 1, including 0.
            If String.IsNullOrEmpty(EncodedDigits) OrElse EncodedDigits.StartsWith("1") = False Then
                Throw New EPCFieldInvalidException(EncodingScheme, "Serial Number Indicator Digit", EncodedSerialNumber)
            End If
            ' Dropping the indicator recovers the stored text, so 1007 gives 007. A bare 1 leaves
            ' an empty string, which fails validation next.
            Dim SerialNumber = EncodedDigits.Substring(1)
            If IsValidSerialNumber(SerialNumber) = False Then
                Throw New EPCFieldInvalidException(EncodingScheme, "Serial Number", SerialNumber)
            End If
            Return SerialNumber
        End Function

#End Region

#End Region

#End Region

#Region " Protected "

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

        Protected Friend Sub New(ByVal Gen2PC As UShort, ByVal EPCData As UShort())
            MyBase.New()
            ' Builds from raw Gen2 PC and EPC memory words, handing InitEPCTag this scheme's
            ' length and header.
            MyBase.InitEPCTag(GDTI113.EncodingLength, Gen2PC, EPCData, GDTI113.HeaderValue)
        End Sub

#Region " Shared Methods "

        Protected Shared Function LookupPartitionValue(ByVal CompanyPrefixLength As Integer) As Byte
            ' Inverse of CompanyPrefixLengthTable; ParseEPCTagUri's pattern limits prefix lengths
            ' to 6 through 12, which gives partitions 6 down to 0.
            Return CByte(GDTI113.TotalDataDigits - CompanyPrefixLength)
        End Function

        Protected Shared Sub VerifyPartitionValueIsInRange(ByVal PartitionValue As Integer)
            ' Every table-based helper calls this before indexing; the range stops at 6 even
            ' though the three partition bits could hold 7.
            If PartitionValue < MinPartitionValue Or PartitionValue > MaxPartitionValue Then
                Throw New EPCFieldOutOfRangeException(EncodingScheme, "Partition Value", PartitionValue, MinPartitionValue, MaxPartitionValue)
            End If
        End Sub

#End Region

#End Region

    End Class
End Namespace
