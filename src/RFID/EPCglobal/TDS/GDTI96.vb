' Models a 96-bit GDTI tag whose fields are bit ranges in the EPC memory of the EPCTag base, read
' and written through GetEPCField and SetEPCField. The partition value splits the 41 data bits
' from 81 to 41, and 12 data digits, between company prefix and document type. For that reason
' those properties and the Max/NumBits/Length helpers read the current partition first. The serial
' number is a plain integer in bits 40 to 0. ParseEPCTagUri builds an instance from a tag URI, and
' GetEncodingString returns the matching dotted body.
Imports System.Text.RegularExpressions

Namespace RFID.EPCglobal.TDS
    <System.CLSCompliant(False)>
    Public Class GDTI96 : Inherits EPCTag : Implements IComparable(Of GDTI96), IEquatable(Of GDTI96)

#Region " Const Declarations "

        ''' <summary>
        ''' Passed with EncodingLength to the base constructor and to InitEPCTag for every instance.
        ''' </summary>
        Public Const HeaderValue As Byte = &H2C
        ''' <summary>
        ''' The fields occupy bits 87 down to 0.
        ''' </summary>
        Public Const EncodingLength As Integer = 96
        Public Const EncodingScheme As String = "GDTI-96"
        Public Const UriEPCTagType As String = "gdti-96"
        Public Const UriPureIdType As String = "gdti"

        Protected Const RegexPattern_FilterValue As String = "[0-7]"
        ''' <summary>
        ''' Prefix and document type always total 12 digits with a dot between them, and the prefix
        ''' takes 6 to 12. A 12-digit prefix leaves the document type empty.
        ''' </summary>
        Protected Const RegexPattern_CompanyPrefix_AND_DocumentType As String = "([0-9]{12}\.|[0-9]{11}\.[0-9]{1}|[0-9]{10}\.[0-9]{2}|[0-9]{9}\.[0-9]{3}|[0-9]{8}\.[0-9]{4}|[0-9]{7}\.[0-9]{5}|[0-9]{6}\.[0-9]{6})"
        ''' <summary>
        ''' Digits without leading zeros, since the serial is stored as a number that could not keep
        ''' them; 0 on its own is allowed.
        ''' </summary>
        Protected Const RegexPattern_SerialNumber As String = "(0|[1-9][0-9]{0,12})"
        Public Const UriEPCTagBodyRegexPattern As String = RegexPattern_FilterValue & "\." &
                                                           RegexPattern_CompanyPrefix_AND_DocumentType & "\." &
                                                           RegexPattern_SerialNumber
        Public Const UriEPCTagEncodingRegexPattern As String = "^urn:epc:tag:" & UriEPCTagType & ":" & UriEPCTagBodyRegexPattern & "$"

        Public Const MinFilterValue As Byte = 0
        Public Const MaxFilterValue As Byte = 7

        Public Const MinPartitionValue As Byte = 0
        Public Const MaxPartitionValue As Byte = 6

        Public Const MinCompanyPrefix As ULong = 0
        Public Const MinDocumentType As ULong = 0
        Public Const MinSerialNumber As ULong = 0
        ''' <summary>
        ''' 2^41 - 1, the largest value the 41 serial bits from 40 to 0 can hold, and the bound the
        ''' SerialNumber setter passes to SetEPCField.
        ''' </summary>
        Public Const MaxSerialNumber As ULong = 2199023255551

        ''' <summary>
        ''' Shared by prefix and document type under every partition; the document type gets what
        ''' the prefix leaves.
        ''' </summary>
        Protected Const TotalDataBits As Integer = 41
        Protected Const TotalDataDigits As Integer = 12

        ''' <summary>
        ''' Indexed by partition 0 to 6; partition 1 gives the prefix 37 bits, leaving the document
        ''' type 41 - 37 = 4.
        ''' </summary>
        Protected Shared ReadOnly CompanyPrefixNumBitsTable() As Integer =
            {40, 37, 34, 30, 27, 24, 20}
        ''' <summary>
        ''' Always 12 minus the partition value; partition 1 gives 11 prefix digits and one document
        ''' type digit, which fits easily in its 4 bits.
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
        ''' PartitionValue must be set before CompanyPrefix and DocumentType, because a partition
        ''' change clears both and their bit positions depend on it.
        ''' </summary>
        Public Sub New(ByVal FilterValue As Byte,
                       ByVal PartitionValue As Byte,
                       ByVal CompanyPrefix As ULong,
                       ByVal DocumentType As ULong,
                       ByVal SerialNumber As ULong)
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
                ' Bits 87 to 85.
                Return CByte(GetEPCField("Filter Value", 87, 85, MinFilterValue, MaxFilterValue))
            End Get
            Set(ByVal value As Byte)
                SetEPCField("Filter Value", 87, 85, MinFilterValue, MaxFilterValue, value)
            End Set
        End Property

        Public Property PartitionValue As Byte
            Get
                ' Bits 84 to 82; only 0 to 6 are accepted, matching the tables.
                Return CByte(GetEPCField("Partition Value", 84, 82, MinPartitionValue, MaxPartitionValue))
            End Get
            Protected Set(ByVal value As Byte)
                ' Setting the same value does nothing. Both fields are zeroed under the old layout
                ' first. They always span bits 81 to 41 together, so both read 0 under the new
                ' partition as well.
                If value <> Me.PartitionValue Then
                    '
                    ' We have changed the partition value, so we need to reset the CompanyPrefix and DocumentType
                    ' fields to prevent overflow errors. The Standard does not specify that the CompanyPrefix or 
                    ' DocumentType fields should be cleared, but it is good practice to keep the object valid at
                    ' all times.
                    '
                    Me.CompanyPrefix = 0
                    Me.DocumentType = 0
                    SetEPCField("Partition Value", 84, 82, MinPartitionValue, MaxPartitionValue, value)
                End If
            End Set
        End Property

        Public Property CompanyPrefix As ULong
            Get
                ' Starts at bit 81 and spans CompanyPrefixNumBits bits; partition 0 uses 40 bits
                ' ending at bit 42, for values up to 999999999999.
                Return GetEPCField("Company Prefix", 81, 82 - Me.CompanyPrefixNumBits, MinCompanyPrefix, Me.MaxCompanyPrefix)
            End Get
            Set(ByVal value As ULong)
                SetEPCField("Company Prefix", 81, 82 - Me.CompanyPrefixNumBits, MinCompanyPrefix, Me.MaxCompanyPrefix, value)
            End Set
        End Property

        Public Property DocumentType As ULong
            Get
                ' Fills the rest of bits 81 to 41. Partition 6 leaves bits 61 to 41, 21 bits for
                ' up to 999999. Partition 0 leaves only bit 41, with a maximum of 0.
                Return GetEPCField("Document Type", 81 - Me.CompanyPrefixNumBits, 41, MinDocumentType, Me.MaxDocumentType)
            End Get
            Set(ByVal value As ULong)
                SetEPCField("Document Type", 81 - Me.CompanyPrefixNumBits, 41, MinDocumentType, Me.MaxDocumentType, value)
            End Set
        End Property

        Public Property SerialNumber As ULong
            Get
                ' Bits 40 to 0, bounded by MaxSerialNumber.
                Return GetEPCField("Serial Number", 40, 0, MinSerialNumber, MaxSerialNumber)
            End Get
            Set(ByVal value As ULong)
                SetEPCField("Serial Number", 40, 0, MinSerialNumber, MaxSerialNumber, value)
            End Set
        End Property

#End Region

#Region " Virtual Fields "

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
            ' Example: filter 0, partition 6, prefix 614141, document type 2 and serial 1234 give
            ' 0.614141.000002.1234.
            Return Me.FilterValue.ToString & "." & Me.GetGS1IdString
        End Function

        Public Overrides Function GetGS1IdString() As String

            ' Company Prefix
            Dim CompanyPrefixLen = Me.CompanyPrefixLength
            Dim DocumentTypeLen = TotalDataDigits - Me.CompanyPrefixLength
            ' Zero-padding restores leading zeros the numeric field cannot hold; prefix 614141
            ' with 7 digits becomes 0614141.
            Dim GS1Id As String = Me.CompanyPrefix.ToString("D" & CompanyPrefixLen.ToString) & "."

            ' Document Type
            If DocumentTypeLen > 0 Then
                ' Skipped for partition 0, which leaves two dots in a row before the serial.
                GS1Id &= Me.DocumentType.ToString("D" & DocumentTypeLen.ToString)
            End If

            ' Serial Number
            GS1Id = GS1Id & "." & Me.SerialNumber.ToString

            Return GS1Id
        End Function

        Public Overloads Function CompareTo(ByVal obj As Object) As Integer
            ' Any argument that is not an EPCEncoding reaches Compare as Nothing.
            Return GDTI96.Compare(Me, TryCast(obj, EPCEncoding))
        End Function

        Public Overloads Function CompareTo(ByVal other As GDTI96) As Integer Implements IComparable(Of GDTI96).CompareTo
            Return GDTI96.Compare(Me, other)
        End Function

        Public Overloads Function Equals(ByVal other As GDTI96) As Boolean Implements IEquatable(Of GDTI96).Equals
            ' Equality means Compare returns 0, which keeps it consistent with CompareTo.
            Return GDTI96.Compare(Me, other) = 0
        End Function

#Region " Shared Methods "

        ''' <summary>
        ''' Shadows hides any inherited Compare with this name; ordering comes from
        ''' EPCMemory.Compare.
        ''' </summary>
        Public Shared Shadows Function Compare(ByVal v1 As EPCEncoding, ByVal v2 As EPCEncoding) As Integer
            Return EPCMemory.Compare(v1, v2)
        End Function

#Region " ParseEPCTagUri() "

        Public Shared Function ParseEPCTagUri(ByVal Uri As String) As EPCTag

            Dim EPCBody() As String

            ' Validation comes first, so the split and conversions below only see a well-formed
            ' body.
            If Regex.Match(Uri, UriEPCTagEncodingRegexPattern).Success = False Then
                Throw New EPCUriInvalidException(EncodingScheme, Uri)
            End If
            ' Colon piece 4 is the body, which splits into filter, prefix, document type and
            ' serial.
            EPCBody = Uri.Split(":"c)(4).Split("."c)

            Dim FilterValue = CType(EPCBody(0), Byte)
            ' The prefix's digit count picks the partition: 6 digits give 12 - 6 = 6.
            Dim PartitionValue = LookupPartitionValue(EPCBody(1).Length)
            Dim CompanyPrefix = CType(EPCBody(1), ULong)
            ' A 12-digit prefix leaves this piece empty, so the document type becomes 0, the only
            ' value partition 0 allows.
            Dim DocumentType As ULong = If(EPCBody(2) = "", 0UL, CType(EPCBody(2), ULong))
            ' The pattern has already excluded leading zeros, so this numeric conversion loses
            ' nothing that GetGS1IdString would print differently.
            Dim SerialNumber = CType(EPCBody(3), ULong)

            Return New GDTI96(FilterValue, PartitionValue, CompanyPrefix, DocumentType, SerialNumber)
        End Function

#End Region

#Region " Get/SetPartitionQualities() "

        Public Shared Function GetMaxCompanyPrefix(ByVal PartitionValue As Integer) As ULong
            ' 10 raised to the prefix length, minus 1: partition 4 gives 8 digits and 99999999.
            Return CType(10 ^ GetCompanyPrefixLength(PartitionValue), ULong) - 1UL
        End Function

        Public Shared Function GetCompanyPrefixNumBits(ByVal PartitionValue As Integer) As Integer
            GDTI96.VerifyPartitionValueIsInRange(PartitionValue)
            ' The check runs before indexing, so a bad partition raises
            ' EPCFieldOutOfRangeException instead of an array index error.
            Return GDTI96.CompanyPrefixNumBitsTable(PartitionValue)
        End Function

        Public Shared Function GetCompanyPrefixLength(ByVal PartitionValue As Integer) As Integer
            GDTI96.VerifyPartitionValueIsInRange(PartitionValue)
            Return GDTI96.CompanyPrefixLengthTable(PartitionValue)
        End Function

        Public Shared Function GetMaxDocumentType(ByVal PartitionValue As Integer) As ULong
            ' Partition 0 gives 0 digits, so 10^0 - 1 = 0.
            Return CType(10 ^ GetDocumentTypeLength(PartitionValue), ULong) - 1UL
        End Function

        Public Shared Function GetDocumentTypeNumBits(ByVal PartitionValue As Integer) As Integer
            GDTI96.VerifyPartitionValueIsInRange(PartitionValue)
            ' Partition 4 gives 41 - 27 = 14 bits, enough for the 4-digit maximum 9999.
            Return GDTI96.TotalDataBits - GDTI96.CompanyPrefixNumBitsTable(PartitionValue)
        End Function

        Public Shared Function GetDocumentTypeLength(ByVal PartitionValue As Integer) As Integer
            GDTI96.VerifyPartitionValueIsInRange(PartitionValue)
            Return GDTI96.TotalDataDigits - GDTI96.CompanyPrefixLengthTable(PartitionValue)
        End Function

#End Region

#End Region

#End Region

#Region " Protected "

        Protected Friend Sub New(ByVal Gen2PC As UShort, ByVal EPCData As UShort())
            MyBase.New()
            ' Builds from raw Gen2 PC and EPC memory words, handing InitEPCTag this scheme's
            ' length and header.
            MyBase.InitEPCTag(GDTI96.EncodingLength, Gen2PC, EPCData, GDTI96.HeaderValue)
        End Sub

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

#Region " Shared Methods "

        Protected Shared Function LookupPartitionValue(ByVal CompanyPrefixLength As Integer) As Byte
            ' Inverse of CompanyPrefixLengthTable; the URI pattern limits prefix lengths to 6
            ' through 12, which gives partitions 6 down to 0.
            Return CByte(GDTI96.TotalDataDigits - CompanyPrefixLength)
        End Function

        Protected Shared Sub VerifyPartitionValueIsInRange(ByVal PartitionValue As Integer)
            ' Reached from every table-based helper; the range stops at 6 although three partition
            ' bits could hold 7.
            If PartitionValue < MinPartitionValue Or PartitionValue > MaxPartitionValue Then
                Throw New EPCFieldOutOfRangeException(EncodingScheme, "Partition Value", PartitionValue, MinPartitionValue, MaxPartitionValue)
            End If
        End Sub

#End Region

#End Region

    End Class
End Namespace
