' Implements two EPC tag encodings, SGLN-96 and SGTIN-198, on top of EPCTag. Each class maps named
' fields onto fixed bit ranges of the tag image through the base GetEPCField and SetEPCField
' calls. The split between the company prefix and the field after it is chosen by the partition
' value through per-class lookup tables. A tag URI is checked against an anchored pattern and
' split into tokens, and the partition is derived from the prefix digit count. The constructor
' then writes filter, partition, prefix, reference and the tail field in that order, and
' GetGS1IdString turns them back into zero-padded digit strings. Ordering and equality both go
' through EPCMemory.Compare.
Imports System.Text
Imports System.Text.RegularExpressions

Imports RenleTro.RFID.EPCglobal.TDS.EPCTag


Namespace RFID.EPCglobal.TDS

#Region " SGLN-96 "

''' <summary>
''' SGLN-96 lays out its fields from bit 87 down: filter in 87..85, partition in 84..82, a 41-bit
''' span 81..41 shared by company prefix and location reference, and the extension component in
''' 40..0. Bits above 87 are not addressed here; the header value is handed to the base constructor.
''' </summary>
<CLSCompliant(false)> _
Public Class SGLN96 : Inherits EPCTag : Implements IComparable(Of SGLN96), IEquatable(Of SGLN96)

    Public Const HeaderValue As Byte = &H32 '00110010 = SGLN-96

    Public Const EncodingLength As Integer = 96
    Public Const EncodingScheme As String = "SGLN-96"
    Public Const UriEPCTagType As String = "sgln-96"
    Public Const UriPureIdType As String = "sgln"

    Protected Const RegexPattern_FilterValue As String = "[0-7]"
    ''' <summary>
    ''' The seven alternatives pair prefix lengths 12 down to 6 with location references of 0 to 6
    ''' digits, always 12 digits in total, so the digit count before the inner dot fixes the
    ''' partition. The 12-digit alternative ends at the dot and leaves the location reference empty.
    ''' </summary>
    Protected Const RegexPattern_CompanyPrefix_AND_LocationReference As String = "([0-9]{12}\.|[0-9]{11}\.[0-9]{1}|[0-9]{10}\.[0-9]{2}|[0-9]{9}\.[0-9]{3}|[0-9]{8}\.[0-9]{4}|[0-9]{7}\.[0-9]{5}|[0-9]{6}\.[0-9]{6})"
    ''' <summary>
    ''' Admits zero or an unpadded value of up to 13 digits; the numeric bound MaxExtensionComponent
    ''' is passed separately when the field is written, since a 13-digit value can exceed it.
    ''' </summary>
    Protected Const RegexPattern_ExtensionComponent As String = "(0|[1-9][0-9]{0,12})"

    Public Const UriEPCTagBodyRegexPattern As String = RegexPattern_FilterValue & "\." & _
                                                       RegexPattern_CompanyPrefix_AND_LocationReference & "\." & _
                                                       RegexPattern_ExtensionComponent
    Public Const UriEPCTagEncodingRegexPattern As String = "^urn:epc:tag:" & UriEPCTagType & ":" & UriEPCTagBodyRegexPattern & "$"

    Public Const MinFilterValue As Byte = 0
    Public Const MaxFilterValue As Byte = 7

    Public Const MinPartitionValue As Byte = 0
    Public Const MaxPartitionValue As Byte = 6

    Public Const MinCompanyPrefix As ULong = 0
    Public Const MinLocationReference As ULong = 0
    Public Const MinExtensionComponent As ULong = 0
    ''' <summary>
    ''' 2^41 - 1 = 2199023255551, the largest value the 41-bit field in bits 40..0 can hold.
    ''' </summary>
    Public Const MaxExtensionComponent As ULong = 2199023255551UL

#Region " Enumerations "

    ''' <summary>
    ''' Only 0 and 1 carry names; the properties take a plain Byte bounded by MinFilterValue and
    ''' MaxFilterValue, not by this enum.
    ''' </summary>
    Public Enum FilterValues As Byte
        AllOthers = 0
        PhysicalLocation = 1
        _Reserved_2 = 2
        _Reserved_3 = 3
        _Reserved_4 = 4
        _Reserved_5 = 5
        _Reserved_6 = 6
        _Reserved_7 = 7
    End Enum

#End Region ' Enumerations



#Region " Instance Constructors "

    ''' <summary>
    ''' Leaves the extension component at zero. The partition must be written before the prefix and
    ''' reference, because their bit positions and maxima depend on it.
    ''' </summary>
    Public Sub New(ByVal FilterValue As Byte, ByVal PartitionValue As Byte, _
                   ByVal CompanyPrefix As ULong, ByVal LocationReference As ULong)

        MyBase.New(EncodingLength, HeaderValue)

        ' Initialize EPC Tag from the provided arguments
        Me.FilterValue = FilterValue
        ' Must precede CompanyPrefix and LocationReference: the partition setter zeroes both when
        ' the partition changes, so writing them first would lose them.
        Me.PartitionValue = PartitionValue
        Me.CompanyPrefix = CompanyPrefix
        Me.LocationReference = LocationReference
        Me.ExtensionComponent = 0

    End Sub

    ''' <summary>
    ''' Same order as the four-argument constructor; the extension component can go last because its
    ''' bits 40..0 do not depend on the partition.
    ''' </summary>
    Public Sub New(ByVal FilterValue As Byte, ByVal PartitionValue As Byte, _
                   ByVal CompanyPrefix As ULong, ByVal LocationReference As ULong, ByVal ExtensionComponent As ULong)

        MyBase.New(EncodingLength, HeaderValue)

        ' Initialize EPC Tag from the provided arguments
        Me.FilterValue = FilterValue
        Me.PartitionValue = PartitionValue
        Me.CompanyPrefix = CompanyPrefix
        Me.LocationReference = LocationReference
        Me.ExtensionComponent = ExtensionComponent

    End Sub

#End Region 'Constructors

#Region " Instance Properties "

    Public Property FilterValue() As Byte
        Get
            Return CByte(GetEPCField(FieldLabels.FilterValue, _
                                     87, _
                                     85, _
                                     MinFilterValue, _
                                     MaxFilterValue))
        End Get
        Set(ByVal Value As Byte)
            SetEPCField(FieldLabels.FilterValue, _
                        87, _
                        85, _
                        MinFilterValue, _
                        MaxFilterValue, _
                        Value)
        End Set
    End Property


    ''' <summary>
    ''' Three bits 84..82, limited to 0..6 because the lookup tables hold seven rows. The setter is
    ''' protected, so outside code picks a partition only through a constructor or ParseEPCTagUri.
    ''' </summary>
    Public Property PartitionValue() As Byte
        Get
            Return CByte(GetEPCField(FieldLabels.PartitionValue, _
                                     84, _
                                     82, _
                                     MinPartitionValue, _
                                     MaxPartitionValue))
        End Get
        Protected Set(ByVal Value As Byte)

            ' An unchanged value writes nothing, so rewriting the same partition keeps the current
            ' prefix and reference.
            If Value <> Me.PartitionValue Then

                ' When the Partition Value Changes, the prior Company Prefix and Location Reference
                ' values are invalidated.  Clear them.  (Setting a new valid value for the Partition
                ' Value will make the prior Company Prefix and Location Reference values completely 
                ' meaningless until both values are set appropriately.)  
                Me.CompanyPrefix = 0
                ' Both are cleared while the old partition still decides their bit ranges. Those
                ' ranges together always cover the full span 81..41, so the new layout starts from
                ' all zeros.
                Me.LocationReference = 0

                SetEPCField(FieldLabels.PartitionValue, _
                            84, _
                            82, _
                            MinPartitionValue, _
                            MaxPartitionValue, _
                            Value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Starts at bit 81 and takes CompanyPrefixNumBits bits. For example, partition 5 gives 24
    ''' bits, so the low bound is 82 - 24 = 58, the field spans 81..58, and the maximum is 10^7 - 1
    ''' = 9999999.
    ''' </summary>
    Public Property CompanyPrefix() As ULong
        Get
            Return GetEPCField(FieldLabels.CompanyPrefix, _
                               81, _
                               82 - Me.CompanyPrefixNumBits, _
                               MinCompanyPrefix, _
                               MaxCompanyPrefix)
        End Get
        Set(ByVal Value As ULong)
            SetEPCField(FieldLabels.CompanyPrefix, _
                        81, _
                        82 - Me.CompanyPrefixNumBits, _
                        MinCompanyPrefix, _
                        MaxCompanyPrefix, _
                        Value)
        End Set
    End Property

    ''' <summary>
    ''' Takes what the prefix leaves of the 41-bit span. For partition 5 it runs from 81 - 24 = 57
    ''' down to 41, which is 17 bits with a maximum of 99999. For partition 0 it is the single bit
    ''' 41 with a maximum of 0.
    ''' </summary>
    Public Property LocationReference() As ULong
        Get
            Return GetEPCField(FieldLabels.LocationReference, _
                               81 - CompanyPrefixNumBits, _
                               41, _
                               MinLocationReference, _
                               MaxLocationReference)
        End Get
        Set(ByVal Value As ULong)
            SetEPCField(FieldLabels.LocationReference, _
                        81 - CompanyPrefixNumBits, _
                        41, _
                        MinLocationReference, _
                        MaxLocationReference, _
                        Value)
        End Set
    End Property


    ''' <summary>
    ''' A fixed 41-bit field 40..0, the same for every partition.
    ''' </summary>
    Public Property ExtensionComponent() As ULong
        Get
            Return GetEPCField(FieldLabels.ExtensionComponent, _
                               40, _
                               0, _
                               MinExtensionComponent, _
                               MaxExtensionComponent)
        End Get
        Set(ByVal Value As ULong)
            SetEPCField(FieldLabels.ExtensionComponent, _
                        40, _
                        0, _
                        MinExtensionComponent, _
                        MaxExtensionComponent, _
                        Value)
        End Set
    End Property

#Region " Related Read-only Properties "

    ''' <summary>
    ''' These derived properties re-read the current partition on every call, so they follow any
    ''' partition change. A value outside 0..6 reaching the lookups throws
    ''' EPCFieldOutOfRangeException.
    ''' </summary>
    Public ReadOnly Property MaxCompanyPrefix() As ULong
        Get
            Return GetMaxCompanyPrefix(Me.PartitionValue)
        End Get
    End Property

    Public ReadOnly Property CompanyPrefixNumBits() As Integer
        Get
            Return GetCompanyPrefixNumBits(Me.PartitionValue)
        End Get
    End Property

    Public ReadOnly Property CompanyPrefixLength() As Integer
        Get
            Return GetCompanyPrefixLength(Me.PartitionValue)
        End Get
    End Property

    Public ReadOnly Property MaxLocationReference() As ULong
        Get
            Return GetMaxLocationReference(Me.PartitionValue)
        End Get
    End Property

    Public ReadOnly Property LocationReferenceNumBits() As Integer
        Get
            Return GetLocationReferenceNumBits(Me.PartitionValue)
        End Get
    End Property

    Public ReadOnly Property LocationReferenceLength() As Integer
        Get
            Return GetLocationReferenceLength(Me.PartitionValue)
        End Get
    End Property

#End Region ' Related Read-only Properties

#End Region ' Properties

#Region " Instance Methods "

    Public Overrides Function GetEncodingString() As String
        Return FilterValue.ToString & FilterSeparator & _
               GetGS1IdString()
    End Function

    Public Overrides Function GetGS1IdString() As String
        ' For SGLN, the only part that varies by partition value is the combined length for
        ' CompanyPrefix and LocationReference.  Every other part of the encoding string has
        ' a hard-coded length in all partition value configurations.
        Dim companyPrefixStrLen As Integer, locationReferenceStrLen As Integer
        ' For partition 5, the prefix is padded with "D7" and the reference gets 12 - 7 = 5
        ' digits, so prefix 614141 becomes "0614141" and reference 12345 stays "12345".
        companyPrefixStrLen = Me.CompanyPrefixLength
        locationReferenceStrLen = TotalDataDigits - Me.CompanyPrefixLength
        Dim returnString As String = Me.CompanyPrefix.ToString("D" & companyPrefixStrLen.ToString) & FieldSeparator
        ' At partition 0 the reference has zero digits, but "D0" still prints "0" for a zero
        ' value. The reference is therefore skipped, leaving two separators side by side, which
        ' ParseEPCTagUri reads back as an empty token.
        If (locationReferenceStrLen > 0) Then
            returnString = returnString & Me.LocationReference.ToString("D" & locationReferenceStrLen.ToString)
        End If
        ' The extension is printed without padding, matching the URI pattern that rejects leading
        ' zeros.
        returnString = returnString & FieldSeparator & Me.ExtensionComponent.ToString
        Return returnString
    End Function

    ''' <summary>
    ''' Anything that is not an EPCEncoding reaches Compare as Nothing.
    ''' </summary>
    Public Overloads Function CompareTo(ByVal obj As Object) As Integer
        Return Compare(Me, TryCast(obj, EPCEncoding))
    End Function

    Public Overloads Function CompareTo(ByVal other As SGLN96) As Integer Implements IComparable(Of SGLN96).CompareTo
        Return Compare(Me, other)
    End Function

    ''' <summary>
    ''' Equality uses the same ordering as CompareTo, so two tags are equal exactly when
    ''' EPCMemory.Compare returns 0.
    ''' </summary>
    Public Overloads Function Equals(ByVal other As SGLN96) As Boolean Implements IEquatable(Of SGLN96).Equals
        Return Compare(Me, other) = 0
    End Function

#End Region ' Methods

#Region " Shared Methods "

    ''' <summary>
    ''' Shadows the inherited Compare so calls through SGLN96 go to EPCMemory.Compare. Both
    ''' parameters are typed EPCEncoding, so encodings of other schemes can be passed as well.
    ''' </summary>
    Public Shared Shadows Function Compare(ByVal v1 As EPCEncoding, ByVal v2 As EPCEncoding) As Integer
        Return EPCMemory.Compare(v1, v2)
    End Function

    ''' <summary>
    ''' The whole URI is matched before any token is converted, so CByte and CULng only see digit
    ''' strings of the expected lengths. For example, "urn:epc:tag:sgln-96:1.0614141.12345.400"
    ''' splits on ':' into five parts. The fifth part splits on '.' into "1", "0614141", "12345" and
    ''' "400", and the 7-digit prefix gives partition 12 - 7 = 5.
    ''' </summary>
    Public Shared Function ParseEPCTagUri(ByVal Uri As String) As EPCTag

        If (Not Regex.Match(Uri, UriEPCTagEncodingRegexPattern).Success) Then
            Throw New EPCUriInvalidException(EncodingScheme, Uri)
        End If

        Dim tokens() As String = Uri.Split(":"c)(4).Split("."c), _
            parsedFilterValue As Byte = CByte(tokens(0)), _
            parsedPartitionValue As Byte = LookupPartitionValue(tokens(1).Length), _
            parsedCompanyPrefix As ULong = CULng(tokens(1)), _
            parsedLocationReference As ULong

        ' Only the 12-digit prefix alternative leaves this token empty; that prefix maps to
        ' partition 0, whose reference maximum is 0.
        If (tokens(2) = "") Then
            parsedLocationReference = 0
        Else
            parsedLocationReference = CULng(tokens(2))
        End If

        ' Can still be larger than MaxExtensionComponent, since the pattern admits any 13-digit
        ' value; the bound is passed when the constructor writes the field.
        Dim parsedExtensionComponent As ULong = CULng(tokens(3))

        ' Goes through the public constructor, so fields are written in the required order, each
        ' with its range bounds.
        Return New SGLN96(parsedFilterValue, _
                          parsedPartitionValue, _
                          parsedCompanyPrefix, _
                          parsedLocationReference, _
                          parsedExtensionComponent)
    End Function

#End Region ' Shared Methods


#Region " Partition Lookup Tables and Related Methods "

    ''' <summary>
    ''' Each row of the bit table leaves 41 minus its entry for the reference (40 + 1, 37 + 4, ...
    ''' 20 + 21), so prefix and reference always fill exactly 81..41.
    ''' </summary>
    Protected Const TotalDataBits As Integer = 41
    ''' <summary>
    ''' Prefix and reference always total 12 digits, matching the URI pattern's alternatives.
    ''' </summary>
    Protected Const TotalDataDigits As Integer = 12

    Protected Shared ReadOnly CompanyPrefixNumBitsTable() As Integer
    Protected Shared ReadOnly CompanyPrefixLengthTable() As Integer

    ''' <summary>
    ''' Row i of each table belongs to partition i: bit widths fall from 40 to 20 while digit
    ''' lengths fall from 12 to 6. For example, 20 bits hold a 6-digit prefix because 2^20 = 1048576
    ''' exceeds 999999.
    ''' </summary>
    Shared Sub New()
        CompanyPrefixNumBitsTable = {40, 37, 34, 30, 27, 24, 20}
        CompanyPrefixLengthTable = {12, 11, 10, 9, 8, 7, 6}
    End Sub


    '''
    ''' Return the Maximum Company Prefix Value for the specified Partition Value
    '''    
    Public Shared Function GetMaxCompanyPrefix(ByVal PartitionValue As Integer) As ULong
        ' Math.Pow returns a Double that is exact for these powers of ten. Partition 0 gives 10^12
        ' - 1 = 999999999999, which fits its 40 bits since 2^40 = 1099511627776.
        Return CULng(Math.Pow(10, GetCompanyPrefixLength(PartitionValue))) - 1UL
    End Function

    '''
    ''' Return the CompanyPrefix length in bits as a function of the Partition Value
    '''    
    Public Shared Function GetCompanyPrefixNumBits(ByVal PartitionValue As Integer) As Integer
        ' The check guards the array index, so a bad partition raises EPCFieldOutOfRangeException
        ' instead of an index error.
        VerifyPartitionValueIsInRange(PartitionValue)
        Return CompanyPrefixNumBitsTable(PartitionValue)
    End Function

    '''
    ''' Return the CompanyPrefix length in digits as a function of the Partition Value
    '''
    Public Shared Function GetCompanyPrefixLength(ByVal PartitionValue As Integer) As Integer
        VerifyPartitionValueIsInRange(PartitionValue)
        Return CompanyPrefixLengthTable(PartitionValue)
    End Function

    '''
    ''' Return the Maximum Location Reference Value for the specified Partition Value
    '''    
    Public Shared Function GetMaxLocationReference(ByVal PartitionValue As Integer) As ULong
        ' Partition 0 gives 10^0 - 1 = 0, so the one-bit reference can only be zero; partition 6
        ' gives 999999 in 21 bits.
        Return CULng(Math.Pow(10, GetLocationReferenceLength(PartitionValue))) - 1UL
    End Function

    '''
    ''' Return the Location Reference length in bits as a function of the Partition Value
    '''    
    Public Shared Function GetLocationReferenceNumBits(ByVal PartitionValue As Integer) As Integer
        VerifyPartitionValueIsInRange(PartitionValue)
        ' The reference gets the bits the prefix leaves; for example, partition 3 gives 41 - 30 =
        ' 11 bits for a 3-digit value of at most 999.
        Return TotalDataBits - CompanyPrefixNumBitsTable(PartitionValue)
    End Function

    '''
    ''' Return the Location Reference length in digits as a function of the Partition Value
    '''
    Public Shared Function GetLocationReferenceLength(ByVal PartitionValue As Integer) As Integer
        VerifyPartitionValueIsInRange(PartitionValue)
        Return TotalDataDigits - CompanyPrefixLengthTable(PartitionValue)
    End Function

#End Region ' Partition Lookup Tables and Related Methods


#Region " Protected Friend Constructors "

    ''' <summary>
    ''' Wraps existing tag memory by passing the Gen2 PC word and EPC words to InitEPCTag with the
    ''' 96-bit length and SGLN-96 header. Fields are then read through the properties rather than
    ''' set here.
    ''' </summary>
    Protected Friend Sub New(ByVal Gen2PC As UShort, ByVal EPCData() As UShort)

        MyBase.New()

        InitEPCTag(EncodingLength, Gen2PC, EPCData, HeaderValue)
    End Sub

#End Region ' Protected Friend Constructors


#Region " Overridden Base-Class Elements "

#Region " Internals "

    ''' <summary>
    ''' These overrides give base-class code the scheme name and URI type strings without it knowing
    ''' the concrete class.
    ''' </summary>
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

#End Region ' Internals


    ''' <summary>
    ''' Inverts CompanyPrefixLengthTable, mapping lengths 12..6 to partitions 0..6 (7 gives 5). A
    ''' length above 12 makes CByte overflow on a negative value; ParseEPCTagUri avoids this by
    ''' matching the pattern first.
    ''' </summary>
    Protected Shared Function LookupPartitionValue(ByVal CompanyPrefixLength As Integer) As Byte
        Return CByte(TotalDataDigits - CompanyPrefixLength)
    End Function

    ''' <summary>
    ''' The exception carries the SGLN-96 scheme name and the 0..6 bounds, so the caller sees which
    ''' field and range failed.
    ''' </summary>
    Protected Shared Sub VerifyPartitionValueIsInRange(ByVal PartitionValue As Integer)
        If (PartitionValue < MinPartitionValue Or MaxPartitionValue < PartitionValue) Then
            Throw New EPCFieldOutOfRangeException(EncodingScheme, FieldLabels.PartitionValue, PartitionValue, MinPartitionValue, MaxPartitionValue)
        End If
    End Sub

#End Region ' Overriding

End Class

#End Region ' SGLN-96



#Region " SGTIN-198 "

''' <summary>
''' SGTIN-198 places the filter in bits 189..187 and the partition in 186..184. Company prefix and
''' item reference share the 44-bit span 183..140, and the serial number fills the 140 bits 139..0.
''' </summary>
<CLSCompliant(false)> _
Public Class SGTIN198 : Inherits EPCTag : Implements IComparable(Of SGTIN198), IEquatable(Of SGTIN198)

    Public Const HeaderValue As Byte = &H36 '00110110 = SGTIN-198
    Public Const EncodingLength As Integer = 198

    Public Const EncodingScheme As String = "SGTIN-198"
    Public Const UriEPCTagType As String = "sgtin-198"
    Public Const UriPureIdType As String = "sgtin"

    Protected Const RegexPattern_FilterValue As String = "[0-7]"
    ''' <summary>
    ''' The seven alternatives pair prefix lengths 12..6 with item references of 1..7 digits, always
    ''' 13 digits in total; unlike SGLN, the reference token is never empty.
    ''' </summary>
    Protected Const RegexPattern_CompanyPrefix_AND_ItemReference As String = "([0-9]{12}\.[0-9]{1}|[0-9]{11}\.[0-9]{2}|[0-9]{10}\.[0-9]{3}|[0-9]{9}\.[0-9]{4}|[0-9]{8}\.[0-9]{5}|[0-9]{7}\.[0-9]{6}|[0-9]{6}\.[0-9]{7})"
    ''' <summary>
    ''' The serial is matched here in its URI form, and the stored value is checked again by
    ''' IsValidSerialNumber when it is encoded or decoded.
    ''' </summary>
    Protected Const RegexPattern_SerialNumber As String = "([!""%-/0-9:-?A-Z_a-z]{1,20})"

    Public Const UriEPCTagBodyRegexPattern As String = RegexPattern_FilterValue & "\." & _
                                                       RegexPattern_CompanyPrefix_AND_ItemReference & "\." & _
                                                       RegexPattern_SerialNumber
    Public Const UriEPCTagEncodingRegexPattern As String = "^urn:epc:tag:" & UriEPCTagType & ":" & UriEPCTagBodyRegexPattern & "$"

    Public Const MinFilterValue As Byte = 0
    Public Const MaxFilterValue As Byte = 7

    Public Const MinPartitionValue As Byte = 0
    Public Const MaxPartitionValue As Byte = 6

    Public Const MinCompanyPrefix As ULong = 0
    Public Const MinItemReference As ULong = 0
    Public Const MinSerialNumberLength As Integer = 1
    ''' <summary>
    ''' The serial span 139..0 is 140 bits, which is exactly 20 times 7.
    ''' </summary>
    Public Const MaxSerialNumberLength As Integer = 20


#Region " Enumerations "

    ''' <summary>
    ''' Values 0 to 4 carry names; the filter properties still accept anything in 0..7.
    ''' </summary>
    Public Enum FilterValues As Byte
        AllOthers = 0
        RetailConsumerTradeItem = 1
        StandardTradeItemGrouping = 2
        SingleShippingConsumerTradeItem = 3
        InnerTradeItemGrouping = 4
        _Reserved_5 = 5
        _Reserved_6 = 6
        _Reserved_7 = 7
    End Enum

#End Region ' Enumerations



#Region " Instance Constructors "

    ''' <summary>
    ''' As in SGLN96, the partition is written before the prefix and item reference; the serial goes
    ''' last into its fixed bits 139..0.
    ''' </summary>
    Public Sub New(ByVal FilterValue As Byte, ByVal PartitionValue As Byte, _
                   ByVal CompanyPrefix As ULong, ByVal ItemReference As ULong, _
                   ByVal SerialNumber As String)

        MyBase.New(EncodingLength, HeaderValue)

        ' Initialize EPC Tag from the provided arguments
        Me.FilterValue = FilterValue
        ' Must come before the prefix and item reference, since changing the partition zeroes them
        ' and moves the boundary between them.
        Me.PartitionValue = PartitionValue
        Me.CompanyPrefix = CompanyPrefix
        Me.ItemReference = ItemReference
        Me.SerialNumber = SerialNumber
    End Sub

#End Region 'Constructors

#Region " Instance Properties "

    Public Property FilterValue() As Byte
        Get
            Return CByte(GetEPCField(FieldLabels.FilterValue, _
                                     189, _
                                     187, _
                                     MinFilterValue, _
                                     MaxFilterValue))
        End Get
        Set(ByVal Value As Byte)
            SetEPCField(FieldLabels.FilterValue, _
                        189, _
                        187, _
                        MinFilterValue, _
                        MaxFilterValue, _
                        Value)
        End Set
    End Property


    ''' <summary>
    ''' Three bits 186..184, limited to 0..6 by the table size; the setter is protected, as in
    ''' SGLN96.
    ''' </summary>
    Public Property PartitionValue() As Byte
        Get
            Return CByte(GetEPCField(FieldLabels.PartitionValue, _
                                     186, _
                                     184, _
                                     MinPartitionValue, _
                                     MaxPartitionValue))
        End Get
        Protected Set(ByVal Value As Byte)

            If Value <> Me.PartitionValue Then

                ' When the Partition Value Changes, the prior Company Prefix and Item Reference
                ' values are invalidated.  Clear them.  (Setting a new valid value for the Partition
                ' Value will make the prior Company Prefix and Item Reference values completely 
                ' meaningless until both values are set appropriately.)  
                Me.CompanyPrefix = 0
                ' Cleared under the old layout, whose two fields together cover 183..140, so
                ' nothing of the old split survives the change.
                Me.ItemReference = 0

                SetEPCField(FieldLabels.PartitionValue, _
                            186, _
                            184, _
                            MinPartitionValue, _
                            MaxPartitionValue, _
                            Value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' For partition 5 the prefix is 24 bits, so the low bound is 184 - 24 = 160, the field spans
    ''' 183..160, and the maximum is 9999999.
    ''' </summary>
    Public Property CompanyPrefix() As ULong
        Get
            Return GetEPCField(FieldLabels.CompanyPrefix, _
                               183, _
                               184 - Me.CompanyPrefixNumBits, _
                               MinCompanyPrefix, _
                               MaxCompanyPrefix)
        End Get
        Set(ByVal Value As ULong)
            SetEPCField(FieldLabels.CompanyPrefix, _
                        183, _
                        184 - Me.CompanyPrefixNumBits, _
                        MinCompanyPrefix, _
                        MaxCompanyPrefix, _
                        Value)
        End Set
    End Property

    ''' <summary>
    ''' For partition 5 it runs from 183 - 24 = 159 down to 140, which is 20 bits holding at most
    ''' 999999 (2^20 = 1048576).
    ''' </summary>
    Public Property ItemReference() As ULong
        Get
            Return GetEPCField(FieldLabels.ItemReference, _
                               183 - CompanyPrefixNumBits, _
                               140, _
                               MinItemReference, _
                               MaxItemReference)
        End Get
        Set(ByVal Value As ULong)
            SetEPCField(FieldLabels.ItemReference, _
                        183 - CompanyPrefixNumBits, _
                        140, _
                        MinItemReference, _
                        MaxItemReference, _
                        Value)
        End Set
    End Property

    ''' <summary>
    ''' Instead of numeric bounds, the serial passes a decoder or encoder delegate, so validation
    ''' happens inside DecodeSerialNumber and EncodeSerialNumber.
    ''' </summary>
    Public Property SerialNumber() As String
        Get
            Return GetEPCField(FieldLabels.SerialNumber, _
                               139, _
                               0, _
                               7, _
                               AddressOf DecodeSerialNumber)
        End Get
        Set(ByVal Value As String)
            SetEPCField(FieldLabels.SerialNumber, _
                        139, _
                        0, _
                        7, _
                        AddressOf EncodeSerialNumber, _
                        Value)
        End Set
    End Property


#Region " Related Read-only Properties "

    Public ReadOnly Property MaxCompanyPrefix() As ULong
        Get
            Return GetMaxCompanyPrefix(Me.PartitionValue)
        End Get
    End Property

    Public ReadOnly Property CompanyPrefixNumBits() As Integer
        Get
            Return GetCompanyPrefixNumBits(Me.PartitionValue)
        End Get
    End Property

    Public ReadOnly Property CompanyPrefixLength() As Integer
        Get
            Return GetCompanyPrefixLength(Me.PartitionValue)
        End Get
    End Property

    Public ReadOnly Property MaxItemReference() As ULong
        Get
            Return GetMaxItemReference(Me.PartitionValue)
        End Get
    End Property

    Public ReadOnly Property ItemReferenceNumBits() As Integer
        Get
            Return GetItemReferenceNumBits(Me.PartitionValue)
        End Get
    End Property

    Public ReadOnly Property ItemReferenceLength() As Integer
        Get
            Return GetItemReferenceLength(Me.PartitionValue)
        End Get
    End Property

#End Region ' Related Read-only Properties

#End Region ' Properties

#Region " Instance Methods "

    Public Overrides Function GetEncodingString() As String
        Return FilterValue.ToString & FilterSeparator & _
               GetGS1IdString()
    End Function

    Public Overrides Function GetGS1IdString() As String
        ' For SGTIN, the only part that varies by partition value is the combined length for
        ' CompanyPrefix and ItemReference.  Every other part of the encoding string has
        ' a hard-coded length in all partition value configurations.
        Dim companyPrefixStrLen As Integer, itemReferenceStrLen As Integer
        companyPrefixStrLen = Me.CompanyPrefixLength
        ' Item reference width is 13 minus the prefix length, so it is never below one digit and
        ' needs no empty case. For partition 5 this gives "0614141", then "812345" padded with
        ' "D6", then the serial unchanged.
        itemReferenceStrLen = TotalDataDigits - Me.CompanyPrefixLength
        Return Me.CompanyPrefix.ToString("D" & companyPrefixStrLen.ToString) & FieldSeparator & _
               Me.ItemReference.ToString("D" & itemReferenceStrLen.ToString) & FieldSeparator & _
               Me.SerialNumber
    End Function

    ''' <summary>
    ''' Anything that is not an EPCEncoding reaches Compare as Nothing.
    ''' </summary>
    Public Overloads Function CompareTo(ByVal obj As Object) As Integer
        Return Compare(Me, TryCast(obj, EPCEncoding))
    End Function

    Public Overloads Function CompareTo(ByVal other As SGTIN198) As Integer Implements IComparable(Of SGTIN198).CompareTo
        Return Compare(Me, other)
    End Function

    ''' <summary>
    ''' Equal exactly when EPCMemory.Compare returns 0, so equality and ordering always agree.
    ''' </summary>
    Public Overloads Function Equals(ByVal other As SGTIN198) As Boolean Implements IEquatable(Of SGTIN198).Equals
        Return Compare(Me, other) = 0
    End Function

#End Region ' Methods

#Region " Shared Methods "

    Public Shared Shadows Function Compare(ByVal v1 As EPCEncoding, ByVal v2 As EPCEncoding) As Integer
        Return EPCMemory.Compare(v1, v2)
    End Function

    ''' <summary>
    ''' Example: "urn:epc:tag:sgtin-198:3.0614141.812345.A:B.C" yields the tokens "3", "0614141",
    ''' "812345" and "A:B.C". The 7-digit prefix gives partition 12 - 7 = 5, whose item reference is
    ''' 13 - 7 = 6 digits.
    ''' </summary>
    Public Shared Function ParseEPCTagUri(ByVal Uri As String) As EPCTag

        If (Not Regex.Match(Uri, UriEPCTagEncodingRegexPattern).Success) Then
            Throw New EPCUriInvalidException(EncodingScheme, Uri)
        End If

        ' Both splits are capped because the serial may hold ':' and '.'.
        Dim tokens() As String = Uri.Split(New Char() {":"c}, 5)(4).Split(New Char() {"."c}, 4), _
            parsedFilterValue As Byte = CByte(tokens(0)), _
            parsedPartitionValue As Byte = LookupPartitionValue(tokens(1).Length), _
            parsedCompanyPrefix As ULong = CULng(tokens(1)), _
            parsedItemReference As ULong = CULng(tokens(2)), _
            parsedSerialNumber As String = tokens(3)
        Return New SGTIN198(parsedFilterValue, _
                            parsedPartitionValue, _
                            parsedCompanyPrefix, _
                            parsedItemReference, _
                            parsedSerialNumber)

    End Function

#End Region ' Shared Methods

#Region " Partition Lookup Tables and Related Methods "

    ''' <summary>
    ''' Each prefix width plus GetItemReferenceNumBits fills 183..140: 40 + 4, 37 + 7, and so on
    ''' down to 20 + 24.
    ''' </summary>
    Protected Const TotalDataBits As Integer = 44
    ''' <summary>
    ''' Prefix and item reference always total 13 digits, so the item reference ranges from 1 to 7
    ''' digits.
    ''' </summary>
    Protected Const TotalDataDigits As Integer = 13

    Protected Shared ReadOnly CompanyPrefixNumBitsTable() As Integer
    Protected Shared ReadOnly CompanyPrefixLengthTable() As Integer

    ''' <summary>
    ''' Same values as the SGLN96 tables; only the totals differ, so each row's reference here is 3
    ''' bits and 1 digit wider.
    ''' </summary>
    Shared Sub New()
        CompanyPrefixNumBitsTable = { _
            40, 37, 34, 30, 27, 24, 20}
        CompanyPrefixLengthTable = { _
            12, 11, 10, 9, 8, 7, 6}
    End Sub


    '''
    ''' Return the Maximum Company Prefix Value for the specified Partition Value
    '''    
    Public Shared Function GetMaxCompanyPrefix(ByVal PartitionValue As Integer) As ULong
        Return CULng(Math.Pow(10, GetCompanyPrefixLength(PartitionValue))) - 1UL
    End Function

    '''
    ''' Return the CompanyPrefix length in bits as a function of the Partition Value
    '''    
    Public Shared Function GetCompanyPrefixNumBits(ByVal PartitionValue As Integer) As Integer
        VerifyPartitionValueIsInRange(PartitionValue)
        Return CompanyPrefixNumBitsTable(PartitionValue)
    End Function

    '''
    ''' Return the CompanyPrefix length in digits as a function of the Partition Value
    '''
    Public Shared Function GetCompanyPrefixLength(ByVal PartitionValue As Integer) As Integer
        VerifyPartitionValueIsInRange(PartitionValue)
        Return CompanyPrefixLengthTable(PartitionValue)
    End Function

    '''
    ''' Return the Maximum Item Reference Value for the specified Partition Value
    '''    
    Public Shared Function GetMaxItemReference(ByVal PartitionValue As Integer) As ULong
        ' Partition 0 gives 10^1 - 1 = 9 in 4 bits; partition 6 gives 9999999 in 24 bits.
        Return CULng(Math.Pow(10, GetItemReferenceLength(PartitionValue))) - 1UL
    End Function

    '''
    ''' Return the Item Reference length in bits as a function of the Partition Value
    '''    
    Public Shared Function GetItemReferenceNumBits(ByVal PartitionValue As Integer) As Integer
        VerifyPartitionValueIsInRange(PartitionValue)
        ' Partition 0 leaves 44 - 40 = 4 bits; partition 6 leaves 44 - 20 = 24 bits.
        Return TotalDataBits - CompanyPrefixNumBitsTable(PartitionValue)
    End Function

    '''
    ''' Return the Item Reference length in digits as a function of the Partition Value
    '''
    Public Shared Function GetItemReferenceLength(ByVal PartitionValue As Integer) As Integer
        VerifyPartitionValueIsInRange(PartitionValue)
        Return TotalDataDigits - CompanyPrefixLengthTable(PartitionValue)
    End Function

    ''' <summary>
    ''' Requires the GS1 alphanumeric check and the 1..20 length bound; the length bound is only
    ''' evaluated when the character check passes.
    ''' </summary>
    Public Shared Function IsValidSerialNumber(ByVal SerialNumber As String) As Boolean
        Return IsValidGS1Alphanum(SerialNumber) AndAlso _
               (SGTIN198.MinSerialNumberLength <= SerialNumber.Length And _
                SerialNumber.Length <= SGTIN198.MaxSerialNumberLength)
    End Function

    Public Shared Function EncodeSerialNumber(ByVal SerialNumber As String) As Byte()
        ' Trimmed before validation, so surrounding spaces are dropped and an all-blank serial
        ' fails the minimum length of 1.
        SerialNumber = SerialNumber.Trim()
        If (Not IsValidSerialNumber(SerialNumber)) Then
            Throw New EPCFieldInvalidException(EncodingScheme, FieldLabels.SerialNumber, SerialNumber)
        End If
        Dim encodedSerialNumber() As Byte = EncodeGS1Alphanum(SerialNumber)
        ' Sizes the array to exactly 20 elements, keeping the encoded bytes and zero-filling any
        ' new elements, so the result always spans the whole serial field.
        ReDim Preserve encodedSerialNumber(MaxSerialNumberLength - 1)
        Return encodedSerialNumber
    End Function

    ''' <summary>
    ''' Failures inside DecodeGS1Alphanum are reported as an invalid serial encoding carrying the
    ''' raw bytes. A decode that succeeds but yields an invalid string, such as an empty one, is
    ''' reported against the serial number itself.
    ''' </summary>
    Public Shared Function DecodeSerialNumber(ByVal EncodedSerialNumber() As Byte) As String
        Dim decodedValue As String = ""
        Try
            decodedValue = DecodeGS1Alphanum(EncodedSerialNumber)
        Catch ex As Exception
            Throw New EPCFieldInvalidException(EncodingScheme, FieldLabels.SerialNumberEncoding, EncodedSerialNumber)
        End Try
        If (Not IsValidSerialNumber(decodedValue)) Then
            Throw New EPCFieldInvalidException(EncodingScheme, FieldLabels.SerialNumber, decodedValue)
        End If
        Return decodedValue
    End Function

#End Region ' Partition Lookup Tables and Related Methods

#Region " Protected Friend Constructors "

    ''' <summary>
    ''' Wraps existing tag memory with the 198-bit length and SGTIN-198 header; fields are read back
    ''' through the properties.
    ''' </summary>
    Protected Friend Sub New(ByVal Gen2PC As UShort, ByVal EPCData() As UShort)

        MyBase.New()

        InitEPCTag(EncodingLength, Gen2PC, EPCData, HeaderValue)
    End Sub

#End Region ' Protected Friend Constructors

#Region " Overridden Base-Class Elements "

#Region " Internals "

    ''' <summary>
    ''' These overrides give base-class code the SGTIN-198 scheme name and URI type strings.
    ''' </summary>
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

#End Region ' Internals


    ''' <summary>
    ''' Uses 12 rather than TotalDataDigits, since the total here is 13 while prefix lengths still
    ''' run 12..6 for partitions 0..6; for example, a 7-digit prefix gives 5.
    ''' </summary>
    Protected Shared Function LookupPartitionValue(ByVal CompanyPrefixLength As Integer) As Byte
        Return CByte(12 - CompanyPrefixLength)
    End Function

    ''' <summary>
    ''' Same range rule as SGLN96, but the exception reports the SGTIN-198 scheme name.
    ''' </summary>
    Protected Shared Sub VerifyPartitionValueIsInRange(ByVal PartitionValue As Integer)
        If (PartitionValue < MinPartitionValue Or MaxPartitionValue < PartitionValue) Then
            Throw New EPCFieldOutOfRangeException(EncodingScheme, FieldLabels.PartitionValue, PartitionValue, MinPartitionValue, MaxPartitionValue)
        End If
    End Sub

#End Region ' Overriding

End Class

#End Region ' SGTIN-198

End Namespace
