' Models the 96-bit GIAI tag encoding with a 3-bit filter, a 3-bit partition and two numeric
' fields, the company prefix and the individual asset reference, all read and written by bit
' position through the base class's GetEPCField and SetEPCField. The partition indexes two
' parallel tables giving the prefix's bit width and digit count. The reference fills the rest of
' the 82 positions below the partition, so the prefix and reference spans are recomputed from the
' current partition on each access. The partition must therefore be set first, and changing it
' zeroes both fields. ParseEPCTagUri maps a matching tag URI onto the public constructor, and
' GetGS1IdString produces the text form.
Imports System.Text.RegularExpressions

Namespace RFID.EPCglobal.TDS
<CLSCompliant(False)>
Public Class GIAI96
    Inherits EPCTag
    Implements IComparable(Of GIAI96), IEquatable(Of GIAI96)

    Public Const HeaderValue As Byte = &H34S  ' 52
    Public Const EncodingLength As Integer = 96
    Public Const EncodingScheme As String = "GIAI-96"
    Public Const UriEPCTagType As String = "giai-96"
    Public Const UriPureIdType As String = "giai"

    Protected Const RegexPattern_FilterValue As String = "[0-7]"
    ''' <summary>
    ''' The reference is a decimal number without leading zeros, at most 25 minus the prefix digits
    ''' long, for example up to 13 digits after a 12-digit prefix. The regex bounds only the digit
    ''' count; the bit-width maximum is passed to SetEPCField separately.
    ''' </summary>
    Protected Const RegexPattern_CompanyPrefix_AND_IndividualAssetReference As String = "([0-9]{12}\.(0|[1-9][0-9]{0,12})|[0-9]{11}\.(0|[1-9][0-9]{0,13})|[0-9]{10}\.(0|[1-9][0-9]{0,14})|[0-9]{9}\.(0|[1-9][0-9]{0,15})|[0-9]{8}\.(0|[1-9][0-9]{0,16})|[0-9]{7}\.(0|[1-9][0-9]{0,17})|[0-9]{6}\.(0|[1-9][0-9]{0,18}))"  ' Uses numeral representation (Even though it's ambiguous).
    Public Const UriEPCTagBodyRegexPattern As String = "[0-7]\.([0-9]{12}\.(0|[1-9][0-9]{0,12})|[0-9]{11}\.(0|[1-9][0-9]{0,13})|[0-9]{10}\.(0|[1-9][0-9]{0,14})|[0-9]{9}\.(0|[1-9][0-9]{0,15})|[0-9]{8}\.(0|[1-9][0-9]{0,16})|[0-9]{7}\.(0|[1-9][0-9]{0,17})|[0-9]{6}\.(0|[1-9][0-9]{0,18}))"
    Public Const UriEPCTagEncodingRegexPattern As String = "^urn:epc:tag:giai-96:[0-7]\.([0-9]{12}\.(0|[1-9][0-9]{0,12})|[0-9]{11}\.(0|[1-9][0-9]{0,13})|[0-9]{10}\.(0|[1-9][0-9]{0,14})|[0-9]{9}\.(0|[1-9][0-9]{0,15})|[0-9]{8}\.(0|[1-9][0-9]{0,16})|[0-9]{7}\.(0|[1-9][0-9]{0,17})|[0-9]{6}\.(0|[1-9][0-9]{0,18}))$"
    Public Const MinFilterValue As Byte = &H0S
    Public Const MaxFilterValue As Byte = &H7S
    Public Const MinPartitionValue As Byte = &H0S
    Public Const MaxPartitionValue As Byte = &H6S
    Public Const MinCompanyPrefix As ULong = &H0L
    Public Const MinIndividualAssetReference As ULong = &H0L


    ''' <summary>
    ''' These positions below the partition are shared by the prefix, from 81 down, and the
    ''' reference, down to 0; TotalDataDigits is the matching total of prefix and reference digits.
    ''' </summary>
    Protected Const TotalDataBits As Integer = 82
    Protected Const TotalDataDigits As Integer = 25
    ''' <summary>
    ''' Indexed by partition: partition 5 gives a 24-bit, 7-digit prefix, leaving 82 - 24 = 58 bits
    ''' and 25 - 7 = 18 digits for the reference.
    ''' </summary>
    Protected Shared ReadOnly CompanyPrefixNumBitsTable() As Integer = {40, 37, 34, 30, 27, 24, 20}
    Protected Shared ReadOnly CompanyPrefixLengthTable() As Integer = {12, 11, 10, 9, 8, 7, 6}

#Region " Constructor "
    ''' <summary>
    ''' Partition goes before prefix and reference because both take their position and maximum from
    ''' it.
    ''' </summary>
    Public Sub New(ByVal FilterValue As Byte, ByVal PartitionValue As Byte, ByVal CompanyPrefix As ULong, ByVal IndividualAssetReference As ULong)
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
            ' The filter spans 87 to 85, directly above the partition's 84 to 82.
            Return GetEPCField("FilterValue", 87, 85, MinFilterValue, MaxFilterValue)
        End Get
        Set(ByVal value As Byte)
            SetEPCField("FilterValue", 87, 85, MinFilterValue, MaxFilterValue, value)
        End Set
    End Property

    Public Property PartitionValue As Byte
        Get
            Return GetEPCField("PartitionValue", 84, TotalDataBits, MinPartitionValue, MaxPartitionValue)
        End Get
        Protected Set(ByVal value As Byte)
            ' Both dependent fields are zeroed under the old layout before the new partition is
            ' written. Zero is within range for every partition, so the ordinary property setters
            ' can do this. An unchanged value skips all of it.
            If value <> PartitionValue Then
                Me.CompanyPrefix = 0          ' Invalidate CompanyPrefix
                Me.IndividualAssetReference = 0  ' Invalidate IndividualAssetReference
                SetEPCField("PartitionValue", 84, TotalDataBits, MinPartitionValue, MaxPartitionValue, value)
            End If
        End Set
    End Property

    Public Property CompanyPrefix As ULong
        Get
            Return GetEPCField("CompanyPrefix", 81, TotalDataBits - CompanyPrefixNumBits, MinCompanyPrefix, MaxCompanyPrefix)
        End Get
        Set(ByVal value As ULong)
            ' MinCompanyPrefix is always zero, so only have to check value range, regardless of PartitionValue.
            SetEPCField("CompanyPrefix", 81, TotalDataBits - CompanyPrefixNumBits, MinCompanyPrefix, MaxCompanyPrefix, value)
        End Set
    End Property

    Public Property IndividualAssetReference As ULong
        Get
            ' Spans from just below the prefix down to 0: with partition 5 that is 57 to 0,
            ' bounded by MaxIndividualAssetReference, 2^58 - 1.
            Return GetEPCField("IndividualAssetReference", 81 - CompanyPrefixNumBits, 0, MinIndividualAssetReference, MaxIndividualAssetReference)
        End Get
        Set(ByVal value As ULong)
            ' MinIndividualAssetReference is always zero, so only have to check value range, regardless of PartitionValue.
            SetEPCField("IndividualAssetReference", 81 - CompanyPrefixNumBits, 0, MinIndividualAssetReference, MaxIndividualAssetReference, value)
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

    Public ReadOnly Property MaxIndividualAssetReference As ULong
        Get
            Return GetMaxIndividualAssetReference(PartitionValue)
        End Get
    End Property

    Public ReadOnly Property IndividualAssetReferenceNumBits As Integer
        Get
            Return GetIndividualAssetReferenceNumBits(PartitionValue)
        End Get
    End Property

    Public ReadOnly Property IndividualAssetReferenceLength As Integer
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
        Dim prefixFormat As String = "D" + CompanyPrefixLength.ToString
        ' The 'D' format zero-pads the prefix to its digit count, so 614141 with 7 digits becomes
        ' 0614141, which keeps the partition recoverable on parsing; the reference prints without
        ' padding.
        Return CompanyPrefix.ToString(prefixFormat) & PURE_IDENTITY_URI_FIELD_SEPARATOR & IndividualAssetReference.ToString
    End Function

#Region " CompareTo(), Compare(), Equals() "
    Public Function CompareTo(ByVal obj As Object) As Integer
        Return Compare(Me, TryCast(obj, EPCEncoding))
    End Function
    Public Function CompareTo(ByVal other As GIAI96) As Integer Implements IComparable(Of GIAI96).CompareTo
        Return Compare(Me, other)
    End Function

    ' Any two EPCEncodings representing the same value are the same.
    Public Overloads Function Equals(ByVal other As GIAI96) As Boolean Implements IEquatable(Of GIAI96).Equals
        Return (Compare(Me, other) = 0)
    End Function
    Public Shared Shadows Function Compare(ByVal v1 As EPCEncoding, ByVal v2 As EPCEncoding) As Integer
        Return EPCMemory.Compare(v1, v2)
    End Function
#End Region

    Public Shared Shadows Function ParseEPCTagUri(ByVal Uri As String) As EPCTag
        If Regex.Match(Uri, UriEPCTagEncodingRegexPattern).Success Then
            ' An uncapped split is enough because the regex allows only digits and dots after the
            ' type. For example, 'urn:epc:tag:giai-96:1.0614141.12345' gives '1', '0614141' and
            ' '12345', and the 7 prefix digits give partition 5.
            Dim params() As String = Uri.Split(":"c)(4).Split("."c)
            Dim Filter As Byte = params(0)
            Dim Partition As Byte = LookupPartitionValue(params(1).Length)
            Dim Company As ULong = params(1)
            Dim IAsset As ULong = params(2)
            Return New GIAI96(Filter, Partition, Company, IAsset)
        Else
            Throw New EPCUriInvalidException("GIAI-96", Uri)
        End If
    End Function

    Public Shared Function GetMaxCompanyPrefix(ByVal PartitionValue As Integer) As ULong
        ' Computes 10^n - 1 for an n-digit prefix, for example 9999999 for 7 digits.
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
        ' Sets all ones across the reference's bit width; here the widths run from 42 (partition
        ' 0) to 62 (partition 6), so the shift stays within a ULong.
        Return (1UL << GetIndividualAssetReferenceNumBits(PartitionValue)) - 1UL
    End Function

    Public Shared Function GetIndividualAssetReferenceNumBits(ByVal PartitionValue As Integer) As Integer
        VerifyPartitionValueIsInRange(PartitionValue)
        Return TotalDataBits - CompanyPrefixNumBitsTable(PartitionValue)
    End Function

    Public Shared Function GetIndividualAssetReferenceLength(ByVal PartitionValue As Integer) As Integer
        VerifyPartitionValueIsInRange(PartitionValue)
        ' Returns 25 minus the prefix digits: 13 for partition 0 and 19 for partition 6.
        Return TotalDataDigits - CompanyPrefixLengthTable(PartitionValue)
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
        ' Maps 12 digits to 0 and 6 digits to 6; there is no range check, so this relies on the
        ' regex to supply 6 to 12 digits.
        Return CType(12 - CompanyPrefixLength, Byte)  ' Per Gen2 Spec.
    End Function

    ' Perform a length check of the partition value.
    Protected Shared Sub VerifyPartitionValueIsInRange(ByVal PartitionValue As Integer)
        ' This guards every table lookup, so partition 7 raises EPCFieldOutOfRangeException rather
        ' than an index error.
        If PartitionValue < MinPartitionValue Or PartitionValue > MaxPartitionValue Then ' Make sure PartitionValue is in the valid range.
            Throw New EPCFieldOutOfRangeException(EncodingScheme, "PartitionValue", PartitionValue, MinPartitionValue, MaxPartitionValue)
        End If
    End Sub
#End Region

End Class
End Namespace
