' Defines the LLRP messages whose bodies are empty, a single parameter, raw bytes or a vendor
' payload, plus a module of shared helpers for byte sizes, bit tests, timestamps, XML output and
' grouping decoded parameters. Each message class reports Name, Type and DataSize and overrides
' three hooks: ParseDataFrom reads the body from a BinaryReader, EncodeDataInto writes it to a
' BinaryWriter, and WriteFieldsTo emits it as XML. Outgoing messages start from the public
' constructor that takes a MessageID. Incoming ones use the Friend constructor that passes the
' reader to the inherited ParseFrom. DataSize is built from the SizeOf helpers and is kept equal
' to the bytes EncodeDataInto writes. Custom messages put a vendor identifier and subtype ahead of
' a body that derived classes supply.
Option Explicit On
Option Strict On

Imports System.IO
Imports System.Xml
Imports RenleTro.Utility


Namespace RFID.EPCglobal.LLRP


''' <summary>
''' Message type 63, whose whole body is one ReaderEventNotificationData parameter; its size,
''' encoding and XML all come from that single field.
''' </summary>
Public Class READER_EVENT_NOTIFICATION : Inherits Message
    Protected Friend Const _Name As String = "READER_EVENT_NOTIFICATION"
    Protected Friend Const _Type As UInt16 = 63

    Public ReaderEventNotificationData As ReaderEventNotificationData

    '/////////////////////////////////////////////////////////////////////////
    Public Sub New(ByVal MessageID As UInt32)
        MyBase.New(MessageID)
    End Sub
    Public Overrides ReadOnly Property Name As String
        Get
            Return _Name
        End Get
    End Property
    Public Overrides ReadOnly Property Type As UInt16
        Get
            Return _Type
        End Get
    End Property
    Public Overrides ReadOnly Property DataSize As UInt32
        Get
            ' SizeOf of a parameter returns its Length, or 0 when the field is Nothing, so an
            ' unset body gives a DataSize of 0.
            Return SizeOf(ReaderEventNotificationData)
        End Get
    End Property

    '/////////////////////////////////////////////////////////////////////////
    Protected Friend Sub New(ByVal br As BinaryReader)
        MyBase.New()
        ' Uses the parameterless base constructor because the message is filled from the reader
        ' given to ParseFrom, not from a caller-supplied MessageID.
        ParseFrom(br)
    End Sub
    Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader,
                                          ByVal DataSize As UInt32)
        ' DataSize is not consulted here; the ReaderEventNotificationData constructor decides how
        ' many bytes it takes from the reader.
        ReaderEventNotificationData = New ReaderEventNotificationData(br)
    End Sub
    Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
        bw.Write(ReaderEventNotificationData)
    End Sub
    Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
        ' When the field is Nothing, the Parameter overload of WriteFieldTo writes nothing, so no
        ' element appears.
        WriteFieldTo(xw, "ReaderEventNotificationData", ReaderEventNotificationData)
    End Sub

End Class
'#############################################################################
Public Class KEEPALIVE : Inherits Message
    ''' <summary>
    ''' KEEPALIVE (type 62) has no body: DataSize is 0 and the parse, encode and XML hooks do
    ''' nothing, so only the header goes on the wire.
    ''' </summary>
    Protected Friend Const _Name As String = "KEEPALIVE"
    Protected Friend Const _Type As UInt16 = 62

    '/////////////////////////////////////////////////////////////////////////
    Public Sub New(ByVal MessageID As UInt32)
        MyBase.New(MessageID)
    End Sub
    Public Overrides ReadOnly Property Name As String
        Get
            Return _Name
        End Get
    End Property
    Public Overrides ReadOnly Property Type As UInt16
        Get
            Return _Type
        End Get
    End Property
    Public Overrides ReadOnly Property DataSize As UInt32
        Get
            Return 0
        End Get
    End Property

    '/////////////////////////////////////////////////////////////////////////
    Protected Friend Sub New(ByVal br As BinaryReader)
        MyBase.New()
        ParseFrom(br)
    End Sub
    Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader,
                                          ByVal DataSize As UInt32)
        ' Nothing to do.
    End Sub
    Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
        ' Nothing to do.
    End Sub
    Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
        ' Nothing to do.
    End Sub

End Class
''' <summary>
''' Type 72, header only like KEEPALIVE; DataSize stays 0 to match the empty EncodeDataInto.
''' </summary>
Public Class KEEPALIVE_ACK : Inherits Message
    Protected Friend Const _Name As String = "KEEPALIVE_ACK"
    Protected Friend Const _Type As UInt16 = 72

    '/////////////////////////////////////////////////////////////////////////
    Public Sub New(ByVal MessageID As UInt32)
        MyBase.New(MessageID)
    End Sub
    Public Overrides ReadOnly Property Name As String
        Get
            Return _Name
        End Get
    End Property
    Public Overrides ReadOnly Property Type As UInt16
        Get
            Return _Type
        End Get
    End Property
    Public Overrides ReadOnly Property DataSize As UInt32
        Get
            Return 0
        End Get
    End Property

    '/////////////////////////////////////////////////////////////////////////
    Protected Friend Sub New(ByVal br As BinaryReader)
        MyBase.New()
        ParseFrom(br)
    End Sub
    Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader,
                                          ByVal DataSize As UInt32)
        ' Nothing to do.
    End Sub
    Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
        ' Nothing to do.
    End Sub
    Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
        ' Nothing to do.
    End Sub

End Class
'#############################################################################
Public Class ENABLE_EVENTS_AND_REPORTS : Inherits Message
    ''' <summary>
    ''' Type 64 with an empty body, handled exactly like KEEPALIVE.
    ''' </summary>
    Protected Friend Const _Name As String = "ENABLE_EVENTS_AND_REPORTS"
    Protected Friend Const _Type As UInt16 = 64

    '/////////////////////////////////////////////////////////////////////////
    Public Sub New(ByVal MessageID As UInt32)
        MyBase.New(MessageID)
    End Sub
    Public Overrides ReadOnly Property Name As String
        Get
            Return _Name
        End Get
    End Property
    Public Overrides ReadOnly Property Type As UInt16
        Get
            Return _Type
        End Get
    End Property
    Public Overrides ReadOnly Property DataSize As UInt32
        Get
            Return 0
        End Get
    End Property

    '/////////////////////////////////////////////////////////////////////////
    Protected Friend Sub New(ByVal br As BinaryReader)
        MyBase.New()
        ParseFrom(br)
    End Sub
    Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader,
                                          ByVal DataSize As UInt32)
        ' Nothing to do.
    End Sub
    Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
        ' Nothing to do.
    End Sub
    Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
        ' Nothing to do.
    End Sub

End Class
'#############################################################################
Public MustInherit Class CUSTOM_MESSAGE : Inherits Message

    ''' <summary>
    ''' Every custom message shares type 1023; the vendor identifier and subtype are what tell one
    ''' kind from another.
    ''' </summary>
    Protected Friend Const _Type As UInt16 = 1023
    ''' <summary>
    ''' The five bytes ahead of the custom data: the 4-byte VendorIdentifier and the 1-byte
    ''' MessageSubtype that EncodeDataInto writes.
    ''' </summary>
    Protected Friend Const _FixedDataSize As UInt16 = 5


    '/////////////////////////////////////////////////////////////////////////
    ' Methods, properties, and functions to be overridden by derived class.
    '/////////////////////////////////////////////////////////////////////////

    Public MustOverride ReadOnly Property VendorIdentifier As UInt32
    Public MustOverride ReadOnly Property MessageSubtype As Byte

    ''' <summary>
    ''' Counts only the vendor body; DataSize adds the five fixed bytes to it.
    ''' </summary>
    Public MustOverride ReadOnly Property CustomDataSize As UInt16
    ''' <summary>
    ''' Derived classes read their body here; CustomDataSize gives how many bytes belong to it.
    ''' </summary>
    Protected MustOverride Sub ParseCustomDataFrom(ByVal br As BinaryReader,
                                                   ByVal CustomDataSize As UInt32)
    Protected MustOverride Sub EncodeCustomDataInto(ByVal bw As BinaryWriter)
    Protected MustOverride Sub WriteCustomFieldsTo(ByVal xw As XmlWriter)

    Public MustOverride ReadOnly Property VendorName As String
    Public MustOverride ReadOnly Property [Namespace] As String


    '/////////////////////////////////////////////////////////////////////////
    ' Common functionality shared by all custom messages.
    '/////////////////////////////////////////////////////////////////////////

    Public Sub New(ByVal MessageID As UInt32)
        MyBase.New(MessageID)
    End Sub
    Public Overrides ReadOnly Property Type As UInt16
        Get
            Return _Type
        End Get
    End Property
    Public Overrides ReadOnly Property DataSize As UInt32
        Get
            ' Example: a 7-byte custom body gives a DataSize of 5 + 7 = 12.
            Return CUSTOM_MESSAGE._FixedDataSize + CustomDataSize
        End Get
    End Property

    ''' <summary>
    ''' Reads the vendor identifier and subtype of the custom message at the reader's position
    ''' without consuming anything, so a caller can pick the derived class before parsing. The
    ''' reader must sit on the first header byte.
    ''' </summary>
    Public Shared Sub PeekCustomMessageInfo(ByVal br As BinaryReader,
                        ByRef VendorIdentifier As UInt32, ByRef MessageSubtype As Byte)

        Dim StartPos As Long = br.Position

        ' Skips the ten header bytes (2 + 4 + 4) that come before the vendor identifier.
        br.ReadUInt16()  ' Version/Type
        br.ReadUInt32()  ' Length
        br.ReadUInt32()  ' ID
        VendorIdentifier = br.ReadUInt32()
        MessageSubtype = br.ReadByte()

        ' Rewinds so the parser that is chosen next sees the whole message again, header included.
        br.Position = StartPos
    End Sub

    Public Overrides Function ToString() As String
        ' Adds the vendor identifier and subtype to the base description, since the shared type
        ' 1023 alone does not tell custom messages apart.
        Return MyBase.ToString() +
               String.Format(" VendorID='{0}', Subtype='{1}'",
                             VendorIdentifier, MessageSubtype)
    End Function

    ''' <summary>
    ''' Used by the reader-based constructors of derived classes, which fill the message from the
    ''' stream.
    ''' </summary>
    Protected Friend Sub New()
    End Sub

    ''' <summary>
    ''' Lets derived custom messages read an LLRPStatus parameter from their body.
    ''' </summary>
    Protected Shared Function ParseLLRPStatus(br As BinaryReader) As LLRPStatus
        Return New LLRPStatus(br)
    End Function

    '/////////////////////////////////////////////////////////////////////////
    Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
        ' The order must match the five-byte prefix counted by _FixedDataSize and read back by
        ' parsers: identifier, then subtype, then the vendor body.
        bw.Write(VendorIdentifier)
        bw.Write(MessageSubtype)

        EncodeCustomDataInto(bw)
    End Sub

    Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
        ' Both fixed fields are written as decimal text before the vendor's own fields.
        xw.WriteElementString("VendorIdentifier", VendorIdentifier.ToString())
        xw.WriteElementString("MessageSubtype", MessageSubtype.ToString())

        WriteCustomFieldsTo(xw)
    End Sub

End Class
'#############################################################################
Public Class ERROR_MESSAGE : Inherits Message
    ''' <summary>
    ''' Type 100, whose body is a single LLRPStatus parameter; it follows the same pattern as
    ''' READER_EVENT_NOTIFICATION.
    ''' </summary>
    Protected Friend Const _Name As String = "ERROR_MESSAGE"
    Protected Friend Const _Type As UInt16 = 100

    Public LLRPStatus As LLRPStatus

    '/////////////////////////////////////////////////////////////////////////
    Public Sub New(ByVal MessageID As UInt32)
        MyBase.New(MessageID)
    End Sub
    Public Overrides ReadOnly Property Name As String
        Get
            Return _Name
        End Get
    End Property
    Public Overrides ReadOnly Property Type As UInt16
        Get
            Return _Type
        End Get
    End Property
    Public Overrides ReadOnly Property DataSize As UInt32
        Get
            Return SizeOf(LLRPStatus)
        End Get
    End Property

    '/////////////////////////////////////////////////////////////////////////
    Protected Friend Sub New(ByVal br As BinaryReader)
        MyBase.New()
        ParseFrom(br)
    End Sub
    Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader,
                                          ByVal DataSize As UInt32)
        LLRPStatus = New LLRPStatus(br)
    End Sub
    Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
        bw.Write(LLRPStatus)
    End Sub
    Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
        WriteFieldTo(xw, "LLRPStatus", LLRPStatus)
    End Sub

End Class
'#############################################################################
Public Class UNKNOWN_MESSAGE : Inherits Message

    ''' <summary>
    ''' Catch-all for message types that have no class of their own. The body is kept as raw bytes
    ''' and written back unchanged, and Type reports the number found on the wire.
    ''' </summary>
    Protected Friend Const _Name As String = "UNKNOWN"
    ''' <summary>
    ''' Set only in the reader constructor, from the header peeked before parsing.
    ''' </summary>
    Protected ReadOnly EncodedType As UInt16

    Public Data() As Byte

    '/////////////////////////////////////////////////////////////////////////
    Public Overrides ReadOnly Property Name As String
        Get
            Return _Name
        End Get
    End Property
    Public Overrides ReadOnly Property Type As UInt16
        Get
            Return EncodedType
        End Get
    End Property
    Public Overrides ReadOnly Property DataSize As UInt32
        Get
            ' A byte array has no count prefix in SizeOf, so DataSize equals the length of Data.
            Return SizeOf(Data)
        End Get
    End Property

    '/////////////////////////////////////////////////////////////////////////
    Protected Friend Sub New(ByVal br As BinaryReader)
        MyBase.New()
        ' Keeps Data from being Nothing, because BinaryWriter.Write throws on a null array.
        ReDim Data(-1)
        ' Peeks before ParseFrom while the reader still sits at the start of the message, so the
        ' type comes from the header.
        EncodedType = Message.PeekMessageType(br)
        ParseFrom(br)
    End Sub
    Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader,
                                          ByVal DataSize As UInt32)
        ' Takes exactly DataSize bytes, whatever they hold.
        Data = br.ReadByteArray(DataSize)
    End Sub
    Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
        bw.Write(Data)
    End Sub
    Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
        ' Written as hex, two digits per byte.
        WriteFieldTo(xw, "Data", Data)
    End Sub

End Class
'#############################################################################
Public Class UNKNOWN_CUSTOM_MESSAGE : Inherits CUSTOM_MESSAGE

    Protected Const _Name As String = "UNKNOWN"
    ''' <summary>
    ''' The body has no fixed fields, so all of it is Payload.
    ''' </summary>
    Protected Const _FixedCustomDataSize As UInt16 = 0  ' NOT COUNTING PAYLOAD.

    Protected Const _VendorName As String = "Unknown"
    Protected Const _Namespace As String = "Unknown"

    ''' <summary>
    ''' Hold the identifier and subtype read from the stream or set by a caller; the overridden
    ''' properties return them, so encoding writes them back unchanged.
    ''' </summary>
    Public EncodedVendorIdentifier As UInt32
    Public EncodedMessageSubtype As Byte
    Public Payload() As Byte


    '/////////////////////////////////////////////////////////////////////////
    Public Sub New(ByVal MessageID As UInt32)
        MyBase.New(MessageID)
        ' Starts Payload empty, so PayloadSize is 0 and encoding writes no body until a caller
        ' sets one.
        ReDim Payload(-1)
    End Sub
    Public Overrides ReadOnly Property Name As String
        Get
            Return _Name
        End Get
    End Property
    Public Overrides ReadOnly Property VendorIdentifier As UInt32
        Get
            Return EncodedVendorIdentifier
        End Get
    End Property
    Public Overrides ReadOnly Property MessageSubtype As Byte
        Get
            Return EncodedMessageSubtype
        End Get
    End Property
    Public Overrides ReadOnly Property CustomDataSize As UInt16
        Get
            ' Example: a 7-byte Payload gives 0 + 7 = 7, and DataSize then comes to 12.
            Return _FixedCustomDataSize + PayloadSize
        End Get
    End Property
    Public Overrides ReadOnly Property VendorName As String
        Get
            Return _VendorName
        End Get
    End Property
    Public Overrides ReadOnly Property [Namespace] As String
        Get
            Return _Namespace
        End Get
    End Property
    Public ReadOnly Property PayloadSize As UInt16
        Get
            ' Raw bytes with no count prefix, so this is the array length.
            Return SizeOf(Payload)
        End Get
    End Property


    '/////////////////////////////////////////////////////////////////////////
    Protected Friend Sub New(ByVal br As BinaryReader)
        MyBase.New()
        ReDim Payload(-1)
        ParseFrom(br)
    End Sub

    Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader,
                                          ByVal DataSize As UInt32)
        ' Marks where the body starts so the bytes already read can be subtracted from DataSize.
        Dim StartPos As Long = br.Position

        EncodedVendorIdentifier = br.ReadUInt32()
        EncodedMessageSubtype = br.ReadByte()

        ' What's left is the custom data.
        Dim CustomDataSize As UInt32 =
                         CType((DataSize - CUShort(br.Position - StartPos)), UInt32)

        ' Whatever DataSize leaves after the five prefix bytes is payload: for DataSize 12, 12 − 5
        ' = 7 bytes.
        ParseCustomDataFrom(br, CustomDataSize)
    End Sub
    Protected Overrides Sub ParseCustomDataFrom(ByVal br As BinaryReader,
                                                ByVal CustomDataSize As UInt32)
        ' Reads exactly the remaining count, so the reader ends at the end of the message body.
        Payload = br.ReadByteArray(CustomDataSize)
    End Sub

    Protected Overrides Sub EncodeCustomDataInto(ByVal bw As BinaryWriter)
        bw.Write(Payload)
    End Sub
    Protected Overrides Sub WriteCustomFieldsTo(ByVal xw As XmlWriter)
        WriteFieldTo(xw, "Payload", Payload)
    End Sub

End Class
'#############################################################################
<HideModuleName()>
Public Module Misc

    '/////////////////////////////////////////////////////////////////////////
    '/////////////////////////////////////////////////////////////////////////
    '/////////////////////////////////////////////////////////////////////////
    ' Utility functions.
    '/////////////////////////////////////////////////////////////////////////
    '/////////////////////////////////////////////////////////////////////////
    '/////////////////////////////////////////////////////////////////////////
    Public Const UNBOUNDED As Integer = &H7FFFFFFF
    ''' <summary>Byte lengths of the fixed-size fields, for the SizeOf functions.</summary>
    Public Const LenUInt8 As UInt16 = 1
    ''' <summary>
    ''' Also the size of the count or length prefix in front of lists, strings and bit vectors.
    ''' </summary>
    Public Const LenUInt16 As UInt16 = 2
    Public Const LenUInt32 As UInt16 = 4

    '/////////////////////////////////////////////////////////////////////////
    Public Function MicrosecondsToTimestamp(
                               ByVal Microseconds As UInt64) As DateTime

        ' DateTimeKind.Utc marks the result as UTC, which matches the Z suffix that
        ' TimestampToString prints.
        Dim UnixEpoch As DateTime =
            New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)

        ' Example: 1,500,000 microseconds becomes 1500.0 ms, giving 1970-01-01 00:00:01.500 UTC.
        Dim MillisecondsSinceEpoch As Double = Microseconds / 1000.0

        ' Anything higher than milliseconds is too much precision for a Double.
        Return UnixEpoch.AddMilliseconds(MillisecondsSinceEpoch)
    End Function


    '/////////////////////////////////////////////////////////////////////////
    Public Const UTCTimestampStringFormat As String = "yyyy-MM-ddTHH:mm:ss.fffZ"
    ''' <summary>
    ''' Formats the value as it is; the T and Z are literal text, so the value must already be UTC.
    ''' The example above prints as 1970-01-01T00:00:01.500Z.
    ''' </summary>
    Public Function TimestampToString(ByVal UTCTimestamp As DateTime) As String
        Return UTCTimestamp.ToString(UTCTimestampStringFormat)
    End Function

    '/////////////////////////////////////////////////////////////////////////
    Public Function TestBit(ByVal Data As Byte, ByVal BitNum As Integer) As Boolean
        ' BitNum counts from the least significant bit: TestBit(&H05, 2) is True and TestBit(&H05,
        ' 1) is False.
        Return ((Data And (1 << BitNum)) <> 0)
    End Function
    ''' <summary>
    ''' Example: from &amp;H05, SetBit(Data, 1, True) gives &amp;H07, and SetBit(Data, 0, False)
    ''' then gives &amp;H06.
    ''' </summary>
    Public Sub SetBit(ByRef Data As Byte, ByVal BitNum As Integer, ByVal State As Boolean)
        If State Then
            Data = Data Or CByte(1 << BitNum)
        Else
            Data = Data And Not CByte(1 << BitNum)
        End If
    End Sub

    '/////////////////////////////////////////////////////////////////////////
    Public Function TestBit(ByVal Data As UInt16, ByVal BitNum As Integer) As Boolean
        ' BitNum is cut to its low four bits first, so 16 tests bit 0 and 17 tests bit 1.
        Return ((Data And CUShort(1 << (BitNum And &HF))) <> 0US)
    End Function
    Public Sub SetBit(ByRef Data As UInt16, ByVal BitNum As Integer, ByVal State As Boolean)
        If State Then
            Data = Data Or CUShort(1 << BitNum)
        Else
            Data = Data And Not CUShort(1 << BitNum)
        End If
    End Sub

    '/////////////////////////////////////////////////////////////////////////
    Public Function TestBit(ByVal Data As UInt32, ByVal BitNum As Integer) As Boolean
        ' VB masks the shift count of a UInteger to five bits, so a BitNum of 32 tests bit 0.
        Return ((Data And (1UI << BitNum)) <> 0UI)
    End Function
    Public Sub SetBit(ByRef Data As UInt32, ByVal BitNum As Integer, ByVal State As Boolean)
        If State Then
            Data = Data Or (1UI << BitNum)
        Else
            Data = Data And Not (1UI << BitNum)
        End If
    End Sub


    '/////////////////////////////////////////////////////////////////////////
    ' All these SizeOf() functions should return the actual size of the
    ' parameter including any of its VLV header, list count, etc. So the
    ' actual number of bytes that need to be written to the binary stream.
    '/////////////////////////////////////////////////////////////////////////

    '/////////////////////////////////////////////////////////////////////////
    Public Function SizeOf(ByVal Array() As Byte) As UInt16
        ' Raw bytes with no count prefix: three bytes give 3, and Nothing gives 0.
        Return GetCountOf(Array) * LenUInt8
    End Function
    Public Function SizeOf(ByVal List As List(Of Byte)) As UInt16
        ' Count-prefixed: three bytes give 2 + 3 = 5, and Nothing gives 2 because GetCountOf
        ' returns 0.
        Return LenUInt16 + (GetCountOf(List) * LenUInt8)
    End Function
    Public Function SizeOf(ByVal List As List(Of UInt16)) As UInt16
        ' Three values give 2 + 3 × 2 = 8.
        Return LenUInt16 + (GetCountOf(List) * LenUInt16)
    End Function
    Public Function SizeOf(ByVal List As List(Of UInt32)) As UInt16
        Return LenUInt16 + (GetCountOf(List) * LenUInt32)
    End Function
    Public Function SizeOf(ByVal Str As String) As UInt16
        ' The UTF-8 bytes are counted, as utf8v sends them. For example, "abc" gives LenUInt16 + 3,
        ' "café" LenUInt16 + 5, and Nothing or "" gives LenUInt16 alone.
        Dim Len As UInt16 = LenUInt16    ' At least a length byte.
        If Not (String.IsNullOrEmpty(Str)) Then
            Len += CType(System.Text.Encoding.UTF8.GetByteCount(Str), UInt16)
        End If
        Return Len
    End Function
    Public Function SizeOf(ByVal bv As BitVector) As UInt16
        Dim Len As UInt16 = LenUInt16    ' At least a length byte.
        If (bv IsNot Nothing) Then
            ' ByteCount is the packed data length; the 2-byte prefix is added on top of it, so
            ' Nothing gives 2.
            Len += bv.ByteCount
        End If
        Return Len
    End Function
    '/////////////////////////////////////////////////////////////////////////
    Public Function SizeOf(ByVal Param As Parameter) As UInt16
        ' An absent parameter costs nothing, so optional parameters can simply be left as Nothing.
        If (Param Is Nothing) Then
            Return 0
        Else
            Return Param.Length
        End If
    End Function
    Public Function SizeOf(Of T As Parameter)(
                                ByVal List As List(Of T)) As UInt16
        If (List Is Nothing) Then
            Return 0
        Else
            Dim Len As UInt16 = 0
            ' No count prefix: a parameter list is its parameters back to back, so two of lengths
            ' 8 and 12 give 20.
            For Each Param As Parameter In List
                Len += Param.Length
            Next

            Return Len
        End If
    End Function

    '/////////////////////////////////////////////////////////////////////////
    Public Function GetCountOf(ByVal Array As System.Array) As UInt16
        ' Nothing counts as 0; the length is narrowed to UInt16 to match the 2-byte counts used on
        ' the wire.
        If (Array Is Nothing) Then
            Return 0
        Else
            Return CType(Array.Length, UInt16)
        End If
    End Function
    ''' <summary>
    ''' Same rule for lists: Nothing counts as 0, and the count is narrowed to UInt16.
    ''' </summary>
    Public Function GetCountOf(ByVal List As IList) As UInt16
        If (List Is Nothing) Then
            Return 0
        Else
            Return CType(List.Count, UInt16)
        End If
    End Function

    '/////////////////////////////////////////////////////////////////////////
    Public Sub WriteFieldTo(Of T As Parameter)(
        ByVal xw As XmlWriter, ByVal FieldName As String, ByVal Param As T)
        ' Param.WriteTo writes the element itself, so an absent parameter leaves no element at
        ' all.
        If (Param IsNot Nothing) Then   ' Not enough to test for type parameter.
            Param.WriteTo(xw)
        End If
    End Sub
    Public Sub WriteFieldTo(Of T As Parameter)(
        ByVal xw As XmlWriter, ByVal FieldName As String, ByVal ParamList As List(Of T))
        If (ParamList IsNot Nothing) Then
            ' Each parameter writes its own element, in list order.
            For Each Param As T In ParamList
                Param.WriteTo(xw)
            Next
        End If
    End Sub

    '/////////////////////////////////////////////////////////////////////////
    Public Sub WriteFieldTo(ByVal xw As XmlWriter, ByVal FieldName As String, ByVal Value As String)
        ' Nothing is written as an empty element rather than left out, unlike parameters.
        Dim Str As String = If((Value Is Nothing), "", Value)
        xw.WriteElementString(FieldName, Str)
    End Sub
    Public Sub WriteFieldTo(ByVal xw As XmlWriter, ByVal FieldName As String, ByVal Value As Boolean)
        ' Booleans are written as 1 or 0, not as True or False.
        Dim Str As String = If(Value, "1", "0")
        xw.WriteElementString(FieldName, Str)
    End Sub
    Public Sub WriteFieldTo(ByVal xw As XmlWriter, ByVal FieldName As String, ByVal Value As System.Enum)
        ' An enum is written by its member name through ToString.
        Dim Str As String = If((Value Is Nothing), "", Value.ToString())
        xw.WriteElementString(FieldName, Str)
    End Sub
    Public Sub WriteFieldTo(ByVal xw As XmlWriter, ByVal FieldName As String, ByVal Timestamp As DateTime)
        xw.WriteElementString(FieldName, TimestampToString(Timestamp))
    End Sub

    '/////////////////////////////////////////////////////////////////////////
    Public Sub WriteFieldTo(ByVal xw As XmlWriter, ByVal FieldName As String, ByVal bv As BitVector)
        ' An absent bit vector is written as an empty one, so the element and its Count attribute
        ' always appear.
        If (bv Is Nothing) Then bv = New BitVector()

        xw.WriteStartElement(FieldName)
        ' Count carries the number of bits, which the hex bytes alone cannot show when it is not a
        ' multiple of eight.
        xw.WriteAttributeString("Count", bv.BitCount.ToString())
        xw.WriteValue(Utility.ArrayEx.AsString(bv.Data, "x2", ""))
        xw.WriteEndElement()
    End Sub

    '/////////////////////////////////////////////////////////////////////////
    Public Sub WriteFieldTo(ByVal xw As XmlWriter, ByVal FieldName As String, ByVal Value() As Byte)
        ' The format x2 gives two lowercase hex digits per byte; x4, x8 and x16 below do the same
        ' for wider elements.
        Dim Str As String = If((Value Is Nothing), "", Utility.ArrayEx.AsString(Value, "x2", ""))
        xw.WriteElementString(FieldName, Str)
    End Sub
    Public Sub WriteFieldTo(ByVal xw As XmlWriter, ByVal FieldName As String, ByVal Value() As UInt16)
        Dim Str As String = If((Value Is Nothing), "", Utility.ArrayEx.AsString(Value, "x4", ""))
        xw.WriteElementString(FieldName, Str)
    End Sub
    Public Sub WriteFieldTo(ByVal xw As XmlWriter, ByVal FieldName As String, ByVal Value() As UInt32)
        Dim Str As String = If((Value Is Nothing), "", Utility.ArrayEx.AsString(Value, "x8", ""))
        xw.WriteElementString(FieldName, Str)
    End Sub
    Public Sub WriteFieldTo(ByVal xw As XmlWriter, ByVal FieldName As String, ByVal Value() As UInt64)
        Dim Str As String = If((Value Is Nothing), "", Utility.ArrayEx.AsString(Value, "x16", ""))
        xw.WriteElementString(FieldName, Str)
    End Sub
    Public Sub WriteFieldTo(ByVal xw As XmlWriter, ByVal FieldName As String, ByVal Value As List(Of Byte),
                            Optional Format As String = Nothing)
        ' Format defaults to Nothing and is passed to ArrayEx.AsString as it is.
        Dim Str As String = If((Value Is Nothing), "", Utility.ArrayEx.AsString(Value.ToArray(), Format))
        xw.WriteElementString(FieldName, Str)
    End Sub
    Public Sub WriteFieldTo(ByVal xw As XmlWriter, ByVal FieldName As String, ByVal Value As List(Of UInt16),
                            Optional Format As String = Nothing)
        Dim Str As String = If((Value Is Nothing), "", Utility.ArrayEx.AsString(Value.ToArray(), Format))
        xw.WriteElementString(FieldName, Str)
    End Sub
    Public Sub WriteFieldTo(ByVal xw As XmlWriter, ByVal FieldName As String, ByVal Value As List(Of UInt32),
                            Optional Format As String = Nothing)
        Dim Str As String = If((Value Is Nothing), "", Utility.ArrayEx.AsString(Value.ToArray(), Format))
        xw.WriteElementString(FieldName, Str)
    End Sub
    Public Sub WriteFieldTo(ByVal xw As XmlWriter, ByVal FieldName As String, ByVal Value As List(Of UInt64),
                            Optional Format As String = Nothing)
        Dim Str As String = If((Value Is Nothing), "", Utility.ArrayEx.AsString(Value.ToArray(), Format))
        xw.WriteElementString(FieldName, Str)
    End Sub

    '/////////////////////////////////////////////////////////////////////////
    Public Sub WriteFieldTo(ByVal xw As XmlWriter, ByVal FieldName As String, ByVal Obj As Object)
        ' Fallback for any other type: the value's ToString text, or an empty element for Nothing.
        Dim Str = If((Obj Is Nothing), "", Obj.ToString()).ToString()
        xw.WriteElementString(FieldName, Str)
    End Sub


    ' This will reduce redundent code to test for & add parameters to a list.
    '/////////////////////////////////////////////////////////////////////////
    Public Function AddParameters(Of T As Parameter)(ByVal SrcList As List(Of Parameter),
                                              ByVal StartIndex As Integer,
                                              ByVal Min As Integer, ByVal Max As Integer) As List(Of T)

        ' Collects a run of consecutive T parameters from SrcList starting at StartIndex. It stops
        ' at the first element that is not a T or once Max have been taken, then checks the count
        ' against Min and Max. Pass UNBOUNDED as Max for no upper limit; a StartIndex past the end
        ' gives an empty list.
        Dim DestList As List(Of T) = New List(Of T)()

        If (Max < Min) Then
            Throw New ArgumentOutOfRangeException("Max",
                                                  Max, "Max < Min")
        End If

        Dim CurrentIndex As Integer = StartIndex
        Do While (CurrentIndex < SrcList.Count)
            ' TryCast returns Nothing for any other parameter type, and that ends the run.
            Dim Param As T = TryCast(SrcList(CurrentIndex), T)
            If (Param Is Nothing) Then
                ' We encountered the next parameter after this one.
                Exit Do
            Else
                DestList.Add(Param)
            End If

            ' On reaching Max the index stays on the last item taken, which is why the check below
            ' looks at CurrentIndex + 1.
            If (DestList.Count >= Max) Then
                Exit Do
            Else
                CurrentIndex += 1
            End If
        Loop


        ' Example: for A, A, A, B with StartIndex 0, Min 1 and Max 2, indexes 0 and 1 are taken
        ' and the loop stops with CurrentIndex 1. The A at index 2 then throws "Maximum exceeded";
        ' with Max 3 the B at index 3 passes the check.
        If (DestList.Count < Min) Then
            Throw New Exception(
                String.Format("Minimum {0} parameters not found.",
                              GetType(T).ToString()))
        ElseIf ((DestList.Count >= Max) AndAlso
            (CurrentIndex + 1 < SrcList.Count)) Then
            Dim Param As T = TryCast(SrcList(CurrentIndex + 1), T)
            If (Param IsNot Nothing) Then
                Throw New Exception(
                    String.Format("Maximum {0} parameters exceeded.",
                                  GetType(T).ToString()))
            End If
        End If

        Return DestList
    End Function

    ''' <summary>
    ''' Works like the generic version, but an element qualifies if it is an instance of any type in
    ''' Types, so one run may mix several types; the result is typed as Parameter.
    ''' </summary>
    Friend Function AddParameters(
            ByVal SrcList As List(Of Parameter),
            ByVal StartIndex As Integer,
            ByVal Min As Integer, ByVal Max As Integer,
            ByVal ParamArray Types As Type()) _
            As List(Of Parameter)

        Dim DestList As List(Of Parameter) = New List(Of Parameter)()

        If (Max < Min) Then
            Throw New ArgumentOutOfRangeException("Max",
                                                  Max, "Max < Min")
        End If

        Dim CurrentIndex As Integer = StartIndex
        Do While (CurrentIndex < SrcList.Count)
            Dim Param As Parameter = Nothing

            ' The same object is taken whichever type matches first, so the order of Types does
            ' not change the result.
            For Each Type As Type In Types
                If (Type.IsInstanceOfType(SrcList(CurrentIndex))) Then
                    Param = SrcList(CurrentIndex)
                    Exit For
                End If
            Next
            If (Param Is Nothing) Then
                ' We encountered the next parameter after this one.
                Exit Do
            Else
                DestList.Add(Param)
            End If

            If (DestList.Count >= Max) Then
                Exit Do
            Else
                CurrentIndex += 1
            End If
        Loop


        If (DestList.Count < Min) Then
            Throw New Exception(
                String.Format("Minimum {0} parameters not found.", String.Join(Of Type)(", ", Types)))
        ElseIf ((DestList.Count >= Max) AndAlso
            (CurrentIndex + 1 < SrcList.Count)) Then

            ' Repeats the type test on the element just past the run to detect one too many.
            Dim Param As Parameter = Nothing

            For Each Type As Type In Types
                If (Type.IsInstanceOfType(SrcList(CurrentIndex + 1))) Then
                    Param = SrcList(CurrentIndex + 1)
                    Exit For
                End If
            Next

            If (Param IsNot Nothing) Then
                Throw New Exception(
                    String.Format("Maximum {0} parameters exceeded.", String.Join(Of Type)(", ", Types)))
            End If
        End If

        Return DestList
    End Function

End Module
'#############################################################################


End Namespace
