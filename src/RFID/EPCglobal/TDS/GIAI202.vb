' Models the 202-bit GIAI tag encoding: a 3-bit filter, a 3-bit partition, a numeric company
' prefix and an alphanumeric individual asset reference, each read and written by bit position
' through the base class's GetEPCField and SetEPCField. The partition indexes two parallel tables
' that fix the prefix's bit width and digit count. The reference takes the remaining positions of
' the 188 below the partition, so every prefix and reference accessor recomputes its span from the
' current partition. Hence the partition must be set before those two fields, and changing it
' clears them. ParseEPCTagUri turns a matching tag URI into constructor arguments, while
' GetEncodingString and GetGS1IdString rebuild the text form.
Imports System.Text.RegularExpressions

Namespace RFID.EPCglobal.TDS
<CLSCompliant(False)>
Public Class GIAI202
    Inherits EPCTag
    Implements IComparable(Of GIAI202), IEquatable(Of GIAI202)

    Public Const HeaderValue As Byte = &H38S  ' 56
    Public Const EncodingLength As Integer = 202
    Public Const EncodingScheme As String = "GIAI-202"
    Public Const UriEPCTagType As String = "giai-202"
    Public Const UriPureIdType As String = "giai"

    Protected Const RegexPattern_FilterValue As String = "[0-7]"
    ''' <summary>
    ''' Each alternative pairs a prefix of 12 down to 6 digits with a reference of 1 to (30 minus
    ''' that many) characters, so 12 digits allow 18 and 6 digits allow 24; the class admits '!',
    ''' '"', '%' to '/', ':' to '?', digits, letters and '_'.
    ''' </summary>
    Protected Const RegexPattern_CompanyPrefix_AND_IndividualAssetReference As String = "([0-9]{12}\.[!""%-/0-9:-?A-Z_a-z]{1,18}|[0-9]{11}\.[!""%-/0-9:-?A-Z_a-z]{1,19}|[0-9]{10}\.[!""%-/0-9:-?A-Z_a-z]{1,20}|[0-9]{9}\.[!""%-/0-9:-?A-Z_a-z]{1,21}|[0-9]{8}\.[!""%-/0-9:-?A-Z_a-z]{1,22}|[0-9]{7}\.[!""%-/0-9:-?A-Z_a-z]{1,23}|[0-9]{6}\.[!""%-/0-9:-?A-Z_a-z]{1,24})"
    Public Const UriEPCTagBodyRegexPattern As String = "[0-7]\.([0-9]{12}\.[!""%-/0-9:-?A-Z_a-z]{1,18}|[0-9]{11}\.[!""%-/0-9:-?A-Z_a-z]{1,19}|[0-9]{10}\.[!""%-/0-9:-?A-Z_a-z]{1,20}|[0-9]{9}\.[!""%-/0-9:-?A-Z_a-z]{1,21}|[0-9]{8}\.[!""%-/0-9:-?A-Z_a-z]{1,22}|[0-9]{7}\.[!""%-/0-9:-?A-Z_a-z]{1,23}|[0-9]{6}\.[!""%-/0-9:-?A-Z_a-z]{1,24})"
    Public Const UriEPCTagEncodingRegexPattern As String = "^urn:epc:tag:giai-202:[0-7]\.([0-9]{12}\.[!""%-/0-9:-?A-Z_a-z]{1,18}|[0-9]{11}\.[!""%-/0-9:-?A-Z_a-z]{1,19}|[0-9]{10}\.[!""%-/0-9:-?A-Z_a-z]{1,20}|[0-9]{9}\.[!""%-/0-9:-?A-Z_a-z]{1,21}|[0-9]{8}\.[!""%-/0-9:-?A-Z_a-z]{1,22}|[0-9]{7}\.[!""%-/0-9:-?A-Z_a-z]{1,23}|[0-9]{6}\.[!""%-/0-9:-?A-Z_a-z]{1,24})$"
    Public Const MinFilterValue As Byte = &H0S
    Public Const MaxFilterValue As Byte = &H7S
    Public Const MinPartitionValue As Byte = &H0S
    Public Const MaxPartitionValue As Byte = &H6S
    Public Const MinCompanyPrefix As ULong = &H0L
    Public Const MinIndividualAssetReferenceLength As Integer = 1


    ''' <summary>
    ''' These positions below the partition are shared by the prefix, which starts at 187, and the
    ''' reference, which ends at 0. Likewise, prefix digits plus maximum reference characters always
    ''' total TotalDataDigits.
    ''' </summary>
    Protected Const TotalDataBits As Integer = 188
    Protected Const TotalDataDigits As Integer = 30
    ''' <summary>
    ''' Parallel tables indexed by partition: partition 3 gives a 30-bit, 9-digit prefix, leaving
    ''' 188 - 30 = 158 bits and 30 - 9 = 21 characters for the reference.
    ''' </summary>
    Protected Shared ReadOnly CompanyPrefixNumBitsTable() As Integer = {40, 37, 34, 30, 27, 24, 20}
    Protected Shared ReadOnly CompanyPrefixLengthTable() As Integer = {12, 11, 10, 9, 8, 7, 6}

#Region " Constructor "
    ''' <summary>
    ''' Partition is set before prefix and reference because their positions, their limits and the
    ''' reference's length check all derive from it.
    ''' </summary>
    Public Sub New(ByVal FilterValue As Byte, ByVal PartitionValue As Byte, ByVal CompanyPrefix As ULong, ByVal IndividualAssetReference As String)
        MyBase.New(EncodingLength, HeaderValue)
        Me.FilterValue = FilterValue
        Me.PartitionValue = PartitionValue
        Me.CompanyPrefix = CompanyPrefix
        Me.IndividualAssetReference = IndividualAssetReference
    End Sub
#End Region

#Region " Public Properties "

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

    Public Property FilterValue As Byte
        Get
            ' The filter spans positions 193 to 191, directly above the partition's 190 to 188.
            Return GetEPCField("FilterValue", 193, 191, MinFilterValue, MaxFilterValue)
        End Get
        Set(ByVal value As Byte)
            SetEPCField("FilterValue", 193, 191, MinFilterValue, MaxFilterValue, value)
        End Set
    End Property

    Public Property PartitionValue As Byte
        Get
            Return GetEPCField("PartitionValue", 190, TotalDataBits, MinPartitionValue, MaxPartitionValue)
        End Get
        Protected Set(ByVal value As Byte)
            ' A new partition moves the prefix/reference boundary, so both fields are zeroed while
            ' CompanyPrefixNumBits still reflects the old partition, and only then is the new
            ' value written; assigning the current value changes nothing.
            If value <> PartitionValue Then
                Me.CompanyPrefix = 0          ' Invalidate CompanyPrefix
                ' Cleared as a raw 0UL because the IndividualAssetReference setter would reject an
                ' empty string, whose length is below the minimum of 1.
                SetEPCField("IndividualAssetReference", 187 - CompanyPrefixNumBits, 0, 0UL)  ' Invalidate IndividualAssetReference
                SetEPCField("PartitionValue", 190, TotalDataBits, MinPartitionValue, MaxPartitionValue, value)
            End If
        End Set
    End Property

    Public Property CompanyPrefix As ULong
        Get
            ' For partition 0 the span is 187 to 148 (40 positions), with a maximum of
            ' 999999999999.
            Return GetEPCField("CompanyPrefix", 187, TotalDataBits - CompanyPrefixNumBits, MinCompanyPrefix, MaxCompanyPrefix)
        End Get
        Set(ByVal value As ULong)
            ' MinCompanyPrefix is always zero, so only have to check value range, regardless of PartitionValue.
            SetEPCField("CompanyPrefix", 187, TotalDataBits - CompanyPrefixNumBits, MinCompanyPrefix, MaxCompanyPrefix, value)
        End Set
    End Property

    Public Property IndividualAssetReference As String
        Get
            ' Runs from just below the prefix down to position 0, for example 147 to 0 for
            ' partition 0; text passes through the Encode and Decode methods below, which both
            ' validate.
            Return GetEPCField("IndividualAssetReference", 187 - CompanyPrefixNumBits, 0, 7, AddressOf DecodeIndividualAssetReference)
        End Get
        Set(ByVal value As String)
            SetEPCField("IndividualAssetReference", 187 - CompanyPrefixNumBits, 0, 7, AddressOf EncodeIndividualAssetReference, value)
        End Set
    End Property
#End Region

#Region " Public Read-Only Properties "

    Public ReadOnly Property MaxCompanyPrefix As ULong
        Get
            Return GetMaxCompanyPrefix(PartitionValue)
        End Get
    End Property

    Public ReadOnly Property CompanyPrefixNumBits As Integer
        Get
            Return GetCompanyPrefixNumBits(PartitionValue)
        End Get
    End Property

    Public ReadOnly Property CompanyPrefixLength As Integer
        Get
            Return GetCompanyPrefixLength(PartitionValue)
        End Get
    End Property

    Public ReadOnly Property IndividualAssetReferenceNumBits As Integer
        Get
            Return GetIndividualAssetReferenceNumBits(PartitionValue)
        End Get
    End Property

    Public ReadOnly Property MaxIndividualAssetReferenceLength As Integer
        Get
            Return GetIndividualAssetReferenceLength(PartitionValue)
        End Get
    End Property

#End Region

#Region " Public Methods "

    Public Overrides Function GetEncodingString() As String
        Return Me.FilterValue.ToString & ENCODING_SCHEME_SEPARATOR & Me.GetGS1IdString
    End Function

    Public Overrides Function GetGS1IdString() As String
        ' 'D' plus the digit count pads with leading zeros, so prefix 614141 with partition 5 (7
        ' digits) prints as 0614141; ParseEPCTagUri derives the partition from that length, so the
        ' padding is what lets the string parse back to the same partition.
        Dim prefixFormat As String = "D" + CompanyPrefixLength.ToString
        Return CompanyPrefix.ToString(prefixFormat) & PURE_IDENTITY_URI_FIELD_SEPARATOR & IndividualAssetReference.ToString
    End Function

#Region " CompareTo(), Compare(), Equals() "
    Public Function CompareTo(ByVal obj As Object) As Integer
        ' An argument that is not an EPCEncoding reaches Compare as Nothing.
        Return Compare(Me, TryCast(obj, EPCEncoding))
    End Function
    Public Function CompareTo(ByVal other As GIAI202) As Integer Implements IComparable(Of GIAI202).CompareTo
        Return Compare(Me, other)
    End Function

    ' Any two EPCEncodings representing the same value are the same.
    Public Overloads Function Equals(ByVal other As GIAI202) As Boolean Implements IEquatable(Of GIAI202).Equals
        Return (Compare(Me, other) = 0)
    End Function
    Public Shared Shadows Function Compare(ByVal v1 As EPCEncoding, ByVal v2 As EPCEncoding) As Integer
        Return EPCMemory.Compare(v1, v2)
    End Function
#End Region

    Public Shared Shadows Function ParseEPCTagUri(ByVal Uri As String) As EPCTag
        If Regex.Match(Uri, UriEPCTagEncodingRegexPattern).Success Then
            ' Index 4 of the colon split is the body after urn:epc:tag:giai-202. The dot split
            ' gives filter, prefix and reference. Both are capped because the reference may hold ':' and '.'.
            Dim params() As String = Uri.Split(New Char() {":"c}, 5)(4).Split(New Char() {"."c}, 3)
            ' Example: 'urn:epc:tag:giai-202:1.0614141.A:B.C' yields '1', '0614141' and 'A:B.C',
            ' and the 7 prefix digits give partition 5. The Byte and ULong assignments are
            ' implicit string conversions, kept in range by the regex.
            Dim Filter As Byte = params(0)
            Dim Partition As Byte = LookupPartitionValue(params(1).Length)
            Dim Company As ULong = params(1)
            Dim IAsset As String = params(2)
            Return New GIAI202(Filter, Partition, Company, IAsset)
        Else
            Throw New EPCUriInvalidException("GIAI-202", Uri)
        End If
    End Function

    Public Shared Function GetMaxCompanyPrefix(ByVal PartitionValue As Integer) As ULong
        ' Computes 10^n - 1 for an n-digit prefix; the Double from Math.Pow is exact up to 10^12,
        ' so partition 0 yields 999999999999.
        Return CType(Math.Pow(10, GetCompanyPrefixLength(PartitionValue)), ULong) - 1UL
    End Function

    Public Shared Function GetCompanyPrefixNumBits(ByVal PartitionValue As Integer) As Integer
        VerifyPartitionValueIsInRange(PartitionValue)
        Return CompanyPrefixNumBitsTable(PartitionValue)
    End Function

    Public Shared Function GetCompanyPrefixLength(ByVal PartitionValue As Integer) As Integer
        VerifyPartitionValueIsInRange(PartitionValue)
        Return CompanyPrefixLengthTable(PartitionValue)
    End Function

    Public Shared Function GetMaxIndividualAssetReference(ByVal PartitionValue As Integer) As ULong
        Return (1UL << GetIndividualAssetReferenceNumBits(PartitionValue)) - 1UL
    End Function

    Public Shared Function GetIndividualAssetReferenceNumBits(ByVal PartitionValue As Integer) As Integer
        VerifyPartitionValueIsInRange(PartitionValue)
        Return TotalDataBits - CompanyPrefixNumBitsTable(PartitionValue)
    End Function

    Public Shared Function GetIndividualAssetReferenceLength(ByVal PartitionValue As Integer) As Integer
        VerifyPartitionValueIsInRange(PartitionValue)
        ' Returns 30 minus the prefix digits: 18 for partition 0 and 24 for partition 6.
        Return TotalDataDigits - CompanyPrefixLengthTable(PartitionValue)
    End Function

    ''' <summary>
    ''' The length bound comes from the instance's current PartitionValue, so the same string can
    ''' pass under one partition and fail under another.
    ''' </summary>
    Public Function IsValidIndividualAssetReference(ByVal IndividualAssetReference As String) As Boolean
        ' This method only verifies that the string uses characters allowed by GS1 and that the length of the string
        ' is within the range specified by MinIndividualAssetReferenceLength and MaxIndividualAssetReferenceLength.
        Return EPCTag.IsValidGS1Alphanum(IndividualAssetReference) AndAlso (MinIndividualAssetReferenceLength <= IndividualAssetReference.Length And IndividualAssetReference.Length <= MaxIndividualAssetReferenceLength)
    End Function

    ' Left-justify in fields.
    ' Pad right side with null bytes (H00).
    Public Function EncodeIndividualAssetReference(ByVal IndividualAssetReference As String) As Byte()
        IndividualAssetReference = IndividualAssetReference.Trim      ' Ignore leading or trailing white-space.
        If Not Me.IsValidIndividualAssetReference(IndividualAssetReference) Then    ' See if IndividualAssetReference is within the valid range.
            ' Invalid characters or length was out of range.
            Throw New EPCFieldInvalidException(EncodingScheme, "IndividualAssetReference", IndividualAssetReference)
        Else
            Dim encoded() As Byte = EncodeGS1Alphanum(IndividualAssetReference)
            ' ReDim Preserve resizes the array to exactly MaxIndividualAssetReferenceLength
            ' elements and fills any added ones with zero, so partition 0 always yields 18 bytes.
            ReDim Preserve encoded(MaxIndividualAssetReferenceLength - 1)
            Return encoded
        End If
    End Function

    Public Function DecodeIndividualAssetReference(ByVal EncodedIndividualAssetReference() As Byte) As String
        Dim DecodedReference As String
        Try
            DecodedReference = DecodeGS1Alphanum(EncodedIndividualAssetReference)
        Catch ex As Exception
            ' Any decoding failure becomes an EPCFieldInvalidException carrying the raw bytes; the
            ' inner exception is not attached.
            Throw New EPCFieldInvalidException(EncodingScheme, "EncodedIndividualAssetReference", EncodedIndividualAssetReference)
        End Try

        ' The decoded text is rechecked with the same rule used on encode, so memory whose text
        ' breaks that rule throws on read instead of returning a value.
        If Not Me.IsValidIndividualAssetReference(DecodedReference) Then    ' See if IndividualAssetReference is within the valid range.
            ' Invalid characters or length was out of range.
            Throw New EPCFieldInvalidException(EncodingScheme, "IndividualAssetReference", DecodedReference)
        Else
            Return DecodedReference
        End If
    End Function
#End Region

#Region " Private/Protected Methods "

    Protected Friend Sub New(ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16)
        InitEPCTag(EncodingLength, Gen2PC, EPCData, HeaderValue)
    End Sub

    Protected Overrides ReadOnly Property _EncodingScheme As String
        Get
            Return EncodingScheme
        End Get
    End Property

    Protected Overrides ReadOnly Property _UriEPCTagType As String
        Get
            Return UriEPCTagType
        End Get
    End Property

    Protected Overrides ReadOnly Property _UriPureIdType As String
        Get
            Return UriPureIdType
        End Get
    End Property

    Protected Shared Function LookupPartitionValue(ByVal CompanyPrefixLength As Integer) As Byte
        ' Inverse of CompanyPrefixLengthTable: 12 digits give 0 and 6 digits give 6. There is no
        ' range check here, so a length above 12 overflows the Byte conversion, and a length below
        ' 6 gives a partition that VerifyPartitionValueIsInRange rejects later.
        Return CType(12 - CompanyPrefixLength, Byte)  ' Per Gen2 Spec.
    End Function

    ' Perform a length check of the partition value.
    Protected Shared Sub VerifyPartitionValueIsInRange(ByVal PartitionValue As Integer)
        ' Every static lookup calls this first, so partition 7 raises EPCFieldOutOfRangeException
        ' instead of an IndexOutOfRangeException from the tables.
        If PartitionValue < MinPartitionValue Or PartitionValue > MaxPartitionValue Then ' Make sure PartitionValue is in the valid range.
            Throw New EPCFieldOutOfRangeException(EncodingScheme, "PartitionValue", PartitionValue, MinPartitionValue, MaxPartitionValue)
        End If
    End Sub
#End Region

End Class
End Namespace
