Option Strict On : Option Explicit On : Option Infer Off
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.RegularExpressions
Imports RenleTro.Utility

Namespace RFID.EPCglobal.TDS
''' <summary>
''' Layout of the 96 bits: header above bit 87, then a 4-bit filter at bits 87-84, a 48-bit
''' identifier at 83-36 and a 36-bit serial at 35-0 (8 + 4 + 48 + 36 = 96).
''' </summary>
<CLSCompliant(False)> _
Public Class DoD96
    Inherits EPCTag
    Implements IComparable(Of DoD96)
    Implements IEquatable(Of DoD96)

    Public Const HeaderValue As Byte = &H2F

    Public Const EncodingLength As Integer = 96
    Public Const EncodingScheme As String = "DoD-96"

    Public Const UriEPCTagType As String = "usdod-96"
    Public Const UriPureIdType As String = "usdod"

    Protected Const RegexPattern_FilterValue As String =
        "([0-9]|1[0-5])"
    Protected Const RegexPattern_GovtManagedIdentifier As String =
        "[0-9][A-HJ-NP-Z0-9]{3}[0-9]"
    ''' <summary>
    ''' The serial has no leading zeros and at most 11 digits.
    ''' </summary>
    Protected Const RegexPattern_SerialNumber As String =
        "(0|[1-9][0-9]{0,10})"
    Public Const UriEPCTagBodyRegexPattern As String =
        RegexPattern_FilterValue & "\." &
        RegexPattern_GovtManagedIdentifier & "\." &
        RegexPattern_SerialNumber
    ''' <summary>
    ''' The pattern is anchored, so the whole URI must match, not just part of it.
    ''' </summary>
    Public Const UriEPCTagEncodingRegexPattern As String =
        "^urn:epc:tag:" & UriEPCTagType & ":" &
        UriEPCTagBodyRegexPattern & "$"

    Public Enum FilterValues As Byte
        Pallet = &H0
        [Case] = &H1
        UnitPack = &H2

        _Reserved_3 = &H3
        _Reserved_4 = &H4
        _Reserved_5 = &H5
        _Reserved_6 = &H6
        _Reserved_7 = &H7
        _Reserved_8 = &H8
        _Reserved_9 = &H9
        _Reserved_10 = &HA
        _Reserved_11 = &HB
        _Reserved_12 = &HC
        _Reserved_13 = &HD
        _Reserved_14 = &HE
        _Reserved_15 = &HF
    End Enum

    Public Const MinFilterValue As Byte = &H0
    Public Const MaxFilterValue As Byte = &HF
    ''' <remarks>
    ''' A 5-character code referred to as a CAGE code or NCAGE code,
    ''' which identifies the company or other legal entity that
    ''' exercises ultimate control over the functional and
    ''' configuration characteristics of an item or idem at the part
    ''' number, type designator, drawing, specification or National
    ''' Stock Number (NSN) level. This value is assigned by the
    ''' Department of Defense's Defense Logistics Agency.
    ''' </remarks>
    Public Const CAGECodeLength As Integer = 5

    ''' <remarks>
    ''' A serialized identifier limited to nine numeric characters or
    ''' six alphanumeric characters (excluding I and O) serving as
    ''' unique identifier for a specific manufacturer or entity under
    ''' which the key identifier accessed by the AIDC device executes
    ''' its control authority. This value is assigned by the
    ''' Department of Defense's Defense Logistics Agency.
    ''' </remarks>
    Public Const GovtManagedIdentifierBits As Integer = 8 * 6

    ''' <summary>
    ''' This is the six ASCII bytes of the encoded field: one pad character plus the five-character
    ''' code.
    ''' </summary>
    Public Const MaxGovtManagedIdentifierLength As Integer = 6

    ''' <remarks>
    ''' An alphanumeric or numeric serial number element of up to 36
    ''' bits.
    ''' </remarks>
    Public Const SerialNumberBits As Integer = &H24

    Public Const MinSerialNumber As ULong = &H0
    ''' <summary>
    ''' This is 2^36 - 1 = 68,719,476,735.
    ''' </summary>
    Public Const MaxSerialNumber As ULong = &HFFFFFFFFFUL

    Public Sub New( _
        ByVal FilterValue As Byte, _
        ByVal GovtManagedIdentifier As String, _
        ByVal SerialNumber As ULong)
        MyBase.New( _
            EncodingLength, _
            DoD96.HeaderValue)

        ' The base constructor has already set the length and header. Each setter writes only its
        ' own bit range.
        Me.FilterValue = FilterValue
        ' Trim throws on Nothing, so a missing identifier fails here.
        Me.GovtManagedIdentifier = GovtManagedIdentifier.Trim()
        Me.SerialNumber = SerialNumber
    End Sub

    Public Property FilterValue As Byte
        Get
            Return CByte(
                Me.GetEPCField("Filter", 87, 84, MinFilterValue, MaxFilterValue))
        End Get
        Set(ByVal value As Byte)
            Me.SetEPCField("Filter", 87, 84, MinFilterValue, MaxFilterValue, CULng(value))
        End Set
    End Property

    Public Property GovtManagedIdentifier As String
        Get
            ' The field spans bits 83 down to 36, which is 48 bits. The second argument happens to
            ' equal SerialNumberBits.
            Return Me.GetEPCField("Govt_Managed_Identifier",
                83, SerialNumberBits, &H8, AddressOf DecodeGovtManagedIdentifier)
        End Get
        Set(ByVal CAGECode As String)
            Me.SetEPCField("Govt_Managed_Identifier",
                83, SerialNumberBits, &H8, AddressOf EncodeGovtManagedIdentifier, CAGECode)
        End Set
    End Property

    ''' <remarks>
    ''' The maximum serial number is 68,719,476,735 (36 bits).
    ''' </remarks>
    Public Property SerialNumber As ULong
        Get
            ' The serial is the lowest 36 bits.
            Return Me.GetEPCField("Serial_Number", 35, 0, MinSerialNumber, MaxSerialNumber)
        End Get
        Set(ByVal value As ULong)
            Me.SetEPCField("Serial_Number", 35, 0, MinSerialNumber, MaxSerialNumber, value)
        End Set
    End Property

    Public Overrides Function GetEncodingString() As String
        ' The dotted form is filter.code.serial, for example 0.1A2B3.5678. This is the same body
        ' the URI pattern accepts.
        Return Me.FilterValue.ToString() + "." + Me.GetGS1IdString()
    End Function

    Public Overrides Function GetGS1IdString() As String
        Return (Me.GovtManagedIdentifier + "." +
            Me.SerialNumber.ToString())
    End Function

    Public Overloads Function CompareTo(ByVal obj As Object) As Integer
        ' An argument that is not an EPCEncoding is passed on as Nothing.
        Return DoD96.Compare(Me, TryCast(obj, EPCEncoding))
    End Function
    Public Overloads Function CompareTo(ByVal other As DoD96) As Integer Implements IComparable(Of DoD96).CompareTo
        Return DoD96.Compare(Me, other)
    End Function
    Public Overloads Function Equals(ByVal other As DoD96) As Boolean Implements IEquatable(Of DoD96).Equals
        ' Equality means Compare returns zero, so it always agrees with the ordering.
        Return (DoD96.Compare(Me, other) = 0)
    End Function

    Public Shared Function Compare(ByVal v1 As EPCEncoding, ByVal v2 As EPCEncoding) As Integer
        Return EPCMemory.Compare(v1, v2)
    End Function

    ''' <summary>
    ''' With the possibility of multiple formats to express the EPC
    ''' Tag URI string, this function returns an EPC Tag if the fields
    ''' of the string can be parsed.
    ''' 
    ''' An example of an EPC Tag URI string is the following
    ''' "urn:epc:tag:usdod-96:0.1A2B3.5678
    ''' </summary>
    Public Shared Function ParseEPCTagUri(ByVal Uri As String) As EPCTag
        If Regex.Match(Uri, UriEPCTagEncodingRegexPattern).Success Then
            ' Splitting on ':' gives urn, epc, tag, usdod-96 and the body. For example, body
            ' 0.1A2B3.5678 splits on '.' into 0, 1A2B3 and 5678.
            Dim CompFields As String() = Uri.Split(CChar(":"))(4).Split(CChar("."))

            ' These conversions cannot overflow, because the pattern caps the filter at 15 and the
            ' serial at 11 digits.
            Dim Filter As Byte = CByte(CompFields(0))
            Dim CAGECode As String = CompFields(1)
            Dim SerialNumber As ULong = CULng(CompFields(2))

            Return New DoD96(Filter, CAGECode, SerialNumber)
        End If

        Throw New EPCUriInvalidException(
            "usdod-96", Uri)
    End Function

    Public Shared Function IsValidCAGECode(ByVal CAGECode As String) As Boolean
        Dim pattern As String = "^[0-9][A-HJ-NP-Z0-9]{3}[0-9]$"

        Return Regex.IsMatch(CAGECode, pattern)
    End Function

    Public Shared Function IsValidGovtManagedIdentifier(ByVal GovtManagedIdentifier As String) As Boolean
        ' Length is checked before trimming, so a five-character code with one padding space still
        ' passes.
        If GovtManagedIdentifier.Length < CAGECodeLength Then Return False
        If GovtManagedIdentifier.Length > MaxGovtManagedIdentifierLength Then Return False

        Return IsValidCAGECode(GovtManagedIdentifier.Trim())
    End Function

    Public Shared Function EncodeGovtManagedIdentifier(ByVal CAGECode As String) As Byte()
        CAGECode = CAGECode.Trim()
        If Not IsValidCAGECode(CAGECode) Then
            Throw New EPCFieldInvalidException(
                "usdod-96", "Govt_Managed_Identifier", CAGECode)
        End If

        ' Adding one pad character gives six ASCII bytes, for example 1A2B3 becomes " 1A2B3".
        Return Encoding.ASCII.GetBytes(" " + CAGECode)
    End Function

    Public Shared Function DecodeGovtManagedIdentifier(ByVal CAGECodeEncoding As Byte()) As String
        If CAGECodeEncoding Is Nothing Then
            Throw New EPCFieldInvalidException(
                "usdod-96", "Govt_Managed_Identifier",
                Nothing, "Missing decoding.")
        End If
        ' Exactly six bytes are accepted: one pad character plus the five-character code.
        If CAGECodeEncoding.Length < MaxGovtManagedIdentifierLength Then
            Throw New EPCFieldInvalidException(
                "usdod-96", "Govt_Managed_Identifier",
                CAGECodeEncoding, "Incomplete decoding.")
        End If
        If CAGECodeEncoding.Length > MaxGovtManagedIdentifierLength Then
            Throw New EPCFieldInvalidException(
                "usdod-96", "Govt_Managed_Identifier",
                CAGECodeEncoding, "Extended decoding.")
        End If

        Dim CAGECodePad As String
        Try
            CAGECodePad = System.Text.Encoding.ASCII.GetString(CAGECodeEncoding, 0, CAGECodeEncoding.Length)
        Catch ex As Exception
            Throw New EPCFieldInvalidException(
                "usdod-96", "Govt_Managed_Identifier",
                CAGECodeEncoding, "Invalid ASCII encoding.")
        End Try

        If CAGECodePad(0) <> " "c Then
            Throw New EPCFieldInvalidException(
                "usdod-96", "Govt_Managed_Identifier",
                CAGECodeEncoding, "Invalid leading zero.")
        End If

        ' This skips the pad character and keeps the five-character code.
        Dim CAGECode As String = CAGECodePad.Substring(1, CAGECodeLength)
        If Not IsValidCAGECode(CAGECode) Then
            Throw New EPCFieldInvalidException(
                "usdod-96", "Govt_Managed_Identifier",
                CAGECodeEncoding)
        End If

        Return CAGECode
    End Function




    ''' <summary>
    ''' Builds the tag from the Gen2 PC word and the EPC words read off a tag, rather than from
    ''' field values.
    ''' </summary>
    Protected Friend Sub New(
        ByVal Gen2PC As UShort,
        ByVal EPCData As UShort())
        MyBase.New()

        Me.InitEPCTag(DoD96.EncodingLength, Gen2PC, EPCData, DoD96.HeaderValue)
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
End Class
End Namespace
