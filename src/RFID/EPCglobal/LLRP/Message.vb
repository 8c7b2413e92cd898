' Converts LLRP messages between byte streams and typed objects, and renders them as XML.
' MessageFactory peeks the 10-bit type from the next header and hands the reader to the matching
' message class. That class's reader constructor calls ParseFrom, which reads and checks the
' header and then the class's own fields and sub-parameters. Encoding runs the other way:
' EncodeInto writes the header, whose length comes from the subclass's DataSize, and then the
' subclass's body. Each concrete message supplies a name, a type number, a body size and matching
' parse, encode and XML routines, and these must agree byte for byte. One custom-message parser
' can be registered and is shared by all parsing.
Option Strict Off
Option Explicit On

Imports System.Xml

Namespace RFID.EPCglobal.LLRP

''' <summary>
''' Holds no state apart from the one shared custom parser; adding a message class means adding a
''' case both to ParseMessage and to LookupTypeName.
''' </summary>
Public NotInheritable Class MessageFactory
    ''' <summary>
    ''' A registered parser receives the reader still positioned at the custom message's header and
    ''' returns the parsed message, or Nothing to decline.
    ''' </summary>
    Public Delegate Function ParseCustomMessageDelegate(ByVal br As BinaryReader) As CUSTOM_MESSAGE
    ''' <summary>
    ''' Shared by every Parse call; while Nothing, every custom message becomes
    ''' UNKNOWN_CUSTOM_MESSAGE.
    ''' </summary>
    Private Shared mParseCustomMessageDelegate As ParseCustomMessageDelegate = Nothing
    Public Shared Function Parse(ByVal Data() As Byte) As Message
        ' Parses a single message; the reader is not handed back, so any bytes beyond that message
        ' cannot be reached by the caller.
        Parse = Parse(New BinaryReader(Data))
    End Function

    ''' <summary>
    ''' Each call starts at the reader's current position, so this overload is the one to use when
    ''' several messages are read from one reader.
    ''' </summary>
    Public Shared Function Parse(ByVal br As BinaryReader) As Message
        Parse = ParseMessage(br)
    End Function

    Public Shared Sub RegisterCustomMessages(ByVal ParseCustomMessage As ParseCustomMessageDelegate)
        ' Replaces any earlier registration rather than chaining to it; passing Nothing restores
        ' the UNKNOWN_CUSTOM_MESSAGE fallback.
        mParseCustomMessageDelegate = ParseCustomMessage
    End Sub
    Public Shared Function LookupTypeName(ByVal Type As Byte) As String
        ' Widens the byte to UShort, so only type numbers 0 to 255 can be looked up through this
        ' overload, although the header field holds 10 bits.
        LookupTypeName = LookupTypeName(CUShort(Type))
    End Function
    ''' <summary>
    ''' Each case is the message class's own _Type. Unlisted types, CUSTOM_MESSAGE among them, return
    ''' Nothing.
    ''' </summary>
    Public Shared Function LookupTypeName(ByVal Type As UShort) As String
        Select Case Type

            'LLRP 1.0.1 Messages
            'System Information
            Case GET_READER_CAPABILITIES._Type : LookupTypeName = GET_READER_CAPABILITIES._Name
            Case GET_READER_CAPABILITIES_RESPONSE._Type : LookupTypeName = GET_READER_CAPABILITIES_RESPONSE._Name
            Case ADD_ROSPEC._Type : LookupTypeName = ADD_ROSPEC._Name
            Case ADD_ROSPEC_RESPONSE._Type : LookupTypeName = ADD_ROSPEC_RESPONSE._Name
            Case DELETE_ROSPEC._Type : LookupTypeName = DELETE_ROSPEC._Name
            Case DELETE_ROSPEC_RESPONSE._Type : LookupTypeName = DELETE_ROSPEC_RESPONSE._Name
            Case START_ROSPEC._Type : LookupTypeName = START_ROSPEC._Name
            Case START_ROSPEC_RESPONSE._Type : LookupTypeName = START_ROSPEC_RESPONSE._Name
            Case STOP_ROSPEC._Type : LookupTypeName = STOP_ROSPEC._Name
            Case STOP_ROSPEC_RESPONSE._Type : LookupTypeName = STOP_ROSPEC_RESPONSE._Name
            Case ENABLE_ROSPEC._Type : LookupTypeName = ENABLE_ROSPEC._Name
            Case ENABLE_ROSPEC_RESPONSE._Type : LookupTypeName = ENABLE_ROSPEC_RESPONSE._Name
            Case DISABLE_ROSPEC._Type : LookupTypeName = DISABLE_ROSPEC._Name
            Case DISABLE_ROSPEC_RESPONSE._Type : LookupTypeName = DISABLE_ROSPEC_RESPONSE._Name
            Case GET_ROSPECS._Type : LookupTypeName = GET_ROSPECS._Name
            Case GET_ROSPECS_RESPONSE._Type : LookupTypeName = GET_ROSPECS_RESPONSE._Name
            Case ADD_ACCESSSPEC._Type : LookupTypeName = ADD_ACCESSSPEC._Name
            Case ADD_ACCESSSPEC_RESPONSE._Type : LookupTypeName = ADD_ACCESSSPEC_RESPONSE._Name
            Case DELETE_ACCESSSPEC._Type : LookupTypeName = DELETE_ACCESSSPEC._Name
            Case DELETE_ACCESSSPEC_RESPONSE._Type : LookupTypeName = DELETE_ACCESSSPEC_RESPONSE._Name
            Case ENABLE_ACCESSSPEC._Type : LookupTypeName = ENABLE_ACCESSSPEC._Name
            Case ENABLE_ACCESSSPEC_RESPONSE._Type : LookupTypeName = ENABLE_ACCESSSPEC_RESPONSE._Name
            Case DISABLE_ACCESSSPEC._Type : LookupTypeName = DISABLE_ACCESSSPEC._Name
            Case DISABLE_ACCESSSPEC_RESPONSE._Type : LookupTypeName = DISABLE_ACCESSSPEC_RESPONSE._Name
            Case GET_ACCESSSPECS._Type : LookupTypeName = GET_ACCESSSPECS._Name
            Case GET_ACCESSSPECS_RESPONSE._Type : LookupTypeName = GET_ACCESSSPECS_RESPONSE._Name
            Case CLIENT_REQUEST_OP._Type : LookupTypeName = CLIENT_REQUEST_OP._Name
            Case CLIENT_REQUEST_OP_RESPONSE._Type : LookupTypeName = CLIENT_REQUEST_OP_RESPONSE._Name
            'Reader Config
            Case GET_READER_CONFIG._Type : LookupTypeName = GET_READER_CONFIG._Name
            Case GET_READER_CONFIG_RESPONSE._Type : LookupTypeName = GET_READER_CONFIG_RESPONSE._Name
            Case SET_READER_CONFIG._Type : LookupTypeName = SET_READER_CONFIG._Name
            Case SET_READER_CONFIG_RESPONSE._Type : LookupTypeName = SET_READER_CONFIG_RESPONSE._Name
            Case CLOSE_CONNECTION._Type : LookupTypeName = CLOSE_CONNECTION._Name
            Case CLOSE_CONNECTION_RESPONSE._Type : LookupTypeName = CLOSE_CONNECTION_RESPONSE._Name
            'Reporting
            Case GET_REPORT._Type : LookupTypeName = GET_REPORT._Name
            Case RO_ACCESS_REPORT._Type : LookupTypeName = RO_ACCESS_REPORT._Name
            Case READER_EVENT_NOTIFICATION._Type : LookupTypeName = READER_EVENT_NOTIFICATION._Name
            Case KEEPALIVE._Type : LookupTypeName = KEEPALIVE._Name
            Case KEEPALIVE_ACK._Type : LookupTypeName = KEEPALIVE_ACK._Name
            Case ENABLE_EVENTS_AND_REPORTS._Type : LookupTypeName = ENABLE_EVENTS_AND_REPORTS._Name
            Case ERROR_MESSAGE._Type : LookupTypeName = ERROR_MESSAGE._Name
            Case GET_SUPPORTED_VERSION._Type : LookupTypeName = GET_SUPPORTED_VERSION._Name
            Case GET_SUPPORTED_VERSION_RESPONSE._Type : LookupTypeName = GET_SUPPORTED_VERSION_RESPONSE._Name
            Case Else : LookupTypeName = Nothing
        End Select
    End Function
    Private Shared Function ParseMessage(ByVal b As BinaryReader) As Message
        Dim m As Message

        ' The peek must leave the reader at the header start, because each constructor's ParseFrom
        ' reads the header again and throws unless its type matches the class.
        Dim Type As UInt16 = Message.PeekMessageType(b)
        ' Example: a header word of &H0401 gives type 1, so a GET_READER_CAPABILITIES is built
        ' from the reader.
        Select Case Type
            'LLRP 1.0.1 Messages
            'System Information
            Case GET_READER_CAPABILITIES._Type : m = New GET_READER_CAPABILITIES(b)
            Case GET_READER_CAPABILITIES_RESPONSE._Type : m = New GET_READER_CAPABILITIES_RESPONSE(b)
            Case ADD_ROSPEC._Type : m = New ADD_ROSPEC(b)
            Case ADD_ROSPEC_RESPONSE._Type : m = New ADD_ROSPEC_RESPONSE(b)
            Case DELETE_ROSPEC._Type : m = New DELETE_ROSPEC(b)
            Case DELETE_ROSPEC_RESPONSE._Type : m = New DELETE_ROSPEC_RESPONSE(b)
            Case START_ROSPEC._Type : m = New START_ROSPEC(b)
            Case START_ROSPEC_RESPONSE._Type : m = New START_ROSPEC_RESPONSE(b)
            Case STOP_ROSPEC._Type : m = New STOP_ROSPEC(b)
            Case STOP_ROSPEC_RESPONSE._Type : m = New STOP_ROSPEC_RESPONSE(b)
            Case ENABLE_ROSPEC._Type : m = New ENABLE_ROSPEC(b)
            Case ENABLE_ROSPEC_RESPONSE._Type : m = New ENABLE_ROSPEC_RESPONSE(b)
            Case DISABLE_ROSPEC._Type : m = New DISABLE_ROSPEC(b)
            Case DISABLE_ROSPEC_RESPONSE._Type : m = New DISABLE_ROSPEC_RESPONSE(b)
            Case GET_ROSPECS._Type : m = New GET_ROSPECS(b)
            Case GET_ROSPECS_RESPONSE._Type : m = New GET_ROSPECS_RESPONSE(b)
            Case ADD_ACCESSSPEC._Type : m = New ADD_ACCESSSPEC(b)
            Case ADD_ACCESSSPEC_RESPONSE._Type : m = New ADD_ACCESSSPEC_RESPONSE(b)
            Case DELETE_ACCESSSPEC._Type : m = New DELETE_ACCESSSPEC(b)
            Case DELETE_ACCESSSPEC_RESPONSE._Type : m = New DELETE_ACCESSSPEC_RESPONSE(b)
            Case ENABLE_ACCESSSPEC._Type : m = New ENABLE_ACCESSSPEC(b)
            Case ENABLE_ACCESSSPEC_RESPONSE._Type : m = New ENABLE_ACCESSSPEC_RESPONSE(b)
            Case DISABLE_ACCESSSPEC._Type : m = New DISABLE_ACCESSSPEC(b)
            Case DISABLE_ACCESSSPEC_RESPONSE._Type : m = New DISABLE_ACCESSSPEC_RESPONSE(b)
            Case GET_ACCESSSPECS._Type : m = New GET_ACCESSSPECS(b)
            Case GET_ACCESSSPECS_RESPONSE._Type : m = New GET_ACCESSSPECS_RESPONSE(b)
            Case CLIENT_REQUEST_OP._Type : m = New CLIENT_REQUEST_OP(b)
            Case CLIENT_REQUEST_OP_RESPONSE._Type : m = New CLIENT_REQUEST_OP_RESPONSE(b)
            'Reader Config
            Case GET_READER_CONFIG._Type : m = New GET_READER_CONFIG(b)
            Case GET_READER_CONFIG_RESPONSE._Type : m = New GET_READER_CONFIG_RESPONSE(b)
            Case SET_READER_CONFIG._Type : m = New SET_READER_CONFIG(b)
            Case SET_READER_CONFIG_RESPONSE._Type : m = New SET_READER_CONFIG_RESPONSE(b)
            Case CLOSE_CONNECTION._Type : m = New CLOSE_CONNECTION(b)
            Case CLOSE_CONNECTION_RESPONSE._Type : m = New CLOSE_CONNECTION_RESPONSE(b)
            'Reporting
            Case GET_REPORT._Type : m = New GET_REPORT(b)
            Case RO_ACCESS_REPORT._Type : m = New RO_ACCESS_REPORT(b)
            Case READER_EVENT_NOTIFICATION._Type : m = New READER_EVENT_NOTIFICATION(b)
            Case KEEPALIVE._Type : m = New KEEPALIVE(b)
            Case KEEPALIVE_ACK._Type : m = New KEEPALIVE_ACK(b)
            Case ENABLE_EVENTS_AND_REPORTS._Type : m = New ENABLE_EVENTS_AND_REPORTS(b)
            ' The concrete class for this type depends on what was registered, so it goes through
            ' ParseCustomMessage rather than a fixed constructor.
            Case CUSTOM_MESSAGE._Type : m = ParseCustomMessage(b)
            Case ERROR_MESSAGE._Type : m = New ERROR_MESSAGE(b)
            Case GET_SUPPORTED_VERSION._Type : m = New GET_SUPPORTED_VERSION(b)
            Case GET_SUPPORTED_VERSION_RESPONSE._Type : m = New GET_SUPPORTED_VERSION_RESPONSE(b)
            ' Any other type is kept whole, with its type, as UNKNOWN_MESSAGE.
            Case Else : m = New UNKNOWN_MESSAGE(b)
        End Select

        Return m
    End Function

    Private Shared Function ParseCustomMessage(ByVal b As BinaryReader) As CUSTOM_MESSAGE
        ' Default to UNKNOWN_CUSTOM_MESSAGE if there's no
        ' custom parser registered.
        Dim CustomMessage As CUSTOM_MESSAGE = Nothing
        If mParseCustomMessageDelegate IsNot Nothing Then
            CustomMessage = mParseCustomMessageDelegate(b)
        End If
        ' Also reached when a registered parser declines; because the fallback then parses from
        ' the same reader, a parser that returns Nothing must not have consumed any bytes.
        If CustomMessage Is Nothing Then
            CustomMessage = New UNKNOWN_CUSTOM_MESSAGE(b)
        End If

        Return CustomMessage
    End Function
End Class

''' <summary>
''' Holds the header fields and implements header parsing and encoding, while each subclass provides
''' its type, name, body size and body codec. Reader-based subclass constructors call ParseFrom,
''' which compares against the overridable Type, so Type has to return a value that needs no
''' instance state.
''' </summary>
<System.CLSCompliant(False), System.Diagnostics.DebuggerDisplay("{ToString(),nq}")> Public MustInherit Class Message

    ''' <summary>
    ''' Applies to messages built in code; parsed messages take their version from the header. Only
    ''' values 0 to 7 fit the 3-bit field.
    ''' </summary>
    Public Const DefaultVersion As Byte = 1
    ''' <summary>
    ''' 2-byte header word, plus 4-byte length, plus 4-byte message ID.
    ''' </summary>
    Public Const HeaderSize As UInt32 = 10

    ''' <summary>
    ''' Parsing accepts only 0 here, so a parsed message re-encodes with 0.
    ''' </summary>
    Protected mReserved As Byte = 0
    Protected mVersion As Byte = DefaultVersion
    Protected mMessageID As UInt32 = 0
    Protected Shared mTraceEnabled As Boolean

    Public MustOverride ReadOnly Property Name() As String
    Public MustOverride ReadOnly Property Type() As UInt16
    ''' <summary>
    ''' Body size in bytes, excluding the 10-byte header; it must equal what EncodeDataInto writes,
    ''' because Length and the encoded header are derived from it.
    ''' </summary>
    Public MustOverride ReadOnly Property DataSize() As UInt32
    ''' <summary>
    ''' DataSize here is the body length taken from the header, that is, the header's Length minus
    ''' 10.
    ''' </summary>
    Protected MustOverride Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt32)
    Protected MustOverride Sub EncodeDataInto(ByVal bw As BinaryWriter)
    Protected MustOverride Sub WriteFieldsTo(ByVal xw As XmlWriter)

    ''' <summary>
    ''' For messages created in code: reserved 0 and version DefaultVersion come from the field
    ''' initializers, and only the ID is set here.
    ''' </summary>
    Public Sub New(ByVal MessageID As UInt32)
        Me.New()
        Me.mMessageID = MessageID
    End Sub

    Public ReadOnly Property Version() As Byte
        Get
            Return mVersion
        End Get
    End Property

    ''' <summary>
    ''' Recomputed on every call from the current body, so it follows changes to sub-parameter
    ''' lists. Example: GET_SUPPORTED_VERSION has DataSize 0, so its Length is 10.
    ''' </summary>
    Public ReadOnly Property Length() As UInt32
        Get
            Return HeaderSize + DataSize
        End Get
    End Property

    Public Property MessageID() As UInt32
        Get
            Return mMessageID
        End Get
        Set(ByVal Value As UInt32)
            mMessageID = Value
        End Set
    End Property

    ''' <summary>
    ''' Only these three types count; every other type, responses and ERROR_MESSAGE included, gives
    ''' False.
    ''' </summary>
    Public ReadOnly Property IsNotification() As Boolean
        Get
            IsNotification = Me.Type = READER_EVENT_NOTIFICATION._Type _
                OrElse Me.Type = RO_ACCESS_REPORT._Type _
                OrElse Me.Type = KEEPALIVE._Type
        End Get
    End Property

    ''' <summary>
    ''' Parses one whole message from the reader's current position: the header fixes the body
    ''' length, which is passed to the subclass so it knows how many sub-parameter bytes follow its
    ''' fixed fields.
    ''' </summary>
    Public Sub ParseFrom(ByVal br As BinaryReader)
        Dim MsgLength As UInt32
        ParseHeaderFrom(br, MsgLength)
        ' Length counts the header too, so a header Length of 19 leaves a 9-byte body.
        Dim DataSize As UInt32 = MsgLength - Message.HeaderSize
        ParseDataFrom(br, DataSize)
    End Sub

    ''' <summary>
    ''' Builds the whole message, header then body, in a new writer and returns its bytes.
    ''' </summary>
    Public Function Encode() As Byte()
        Dim bw As New BinaryWriter
        EncodeInto(bw)
        Return bw.GetData()
    End Function

    ''' <summary>
    ''' The header's length field is computed from DataSize before the body is written, so the size
    ''' a subclass reports has to match the bytes it then writes.
    ''' </summary>
    Public Sub EncodeInto(ByVal bw As BinaryWriter)
        EncodeHeaderInto(bw)
        EncodeDataInto(bw)
    End Sub

    ''' <summary>
    ''' Returns the message as indented XML text whose declaration names UTF-8, because of the
    ''' writer wrapper below.
    ''' </summary>
    Public Function GetXml() As String
        Dim sb As New System.Text.StringBuilder

        Dim xws As New System.Xml.XmlWriterSettings
        xws.Encoding = System.Text.Encoding.UTF8
        xws.Indent = True

        Dim xw As System.Xml.XmlWriter = System.Xml.XmlWriter.Create(New StringWriterWithEncoding(sb, System.Text.Encoding.UTF8), xws)
        WriteTo(xw)
        ' Closing flushes any buffered output into sb before it is read.
        xw.Close()

        Return sb.ToString
    End Function

    ''' <summary>
    ''' XmlWriter takes the encoding named in the declaration from the TextWriter it wraps. A plain
    ''' StringWriter reports UTF-16, so this override makes the declaration say UTF-8, while the
    ''' text still lands in the StringBuilder.
    ''' </summary>
    Private Class StringWriterWithEncoding
        Inherits System.IO.StringWriter
        Public Sub New(ByVal sb As System.Text.StringBuilder, ByVal e As System.Text.Encoding)
            MyBase.New(sb)
            mEncoding = e
        End Sub
        Private mEncoding As System.Text.Encoding
        Public Overrides ReadOnly Property Encoding() As System.Text.Encoding
            Get
                Return mEncoding
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Writes one element named after the message, with Version and MessageID as attributes and the
    ''' subclass's fields inside it; the element is closed here, not by the subclass.
    ''' </summary>
    Public Sub WriteTo(ByVal xw As XmlWriter)
        xw.WriteStartElement(Name)
        xw.WriteAttributeString("Version", Version.ToString)
        xw.WriteAttributeString("MessageID", MessageID.ToString)
        WriteFieldsTo(xw)
        xw.WriteEndElement()
    End Sub

    Public Overrides Function ToString() As String
        ' Example: a parsed GET_SUPPORTED_VERSION with version 2 and ID 7 prints
        ' "GET_SUPPORTED_VERSION (v2, t46): 10 bytes, msg #7".
        Return String.Format("{0} (v{1}, t{2}): {3} bytes, msg #{4}", Name, Version, Type, Length, MessageID)
    End Function

    ''' <summary>
    ''' Used by the reader-based subclass constructors, which then fill every header field from the
    ''' stream.
    ''' </summary>
    Protected Sub New()
    End Sub

    ''' <summary>
    ''' Reads the 10-byte header, checks it against this class and stores its fields, returning the
    ''' total length through MsgLength. All assignments come after the checks, so a throw leaves the
    ''' stored fields unchanged.
    ''' </summary>
    Protected Sub ParseHeaderFrom(ByVal br As BinaryReader, ByRef MsgLength As UInt32)
        ' Captured before the header is read, so the later check compares the header's total
        ' Length, which includes the header, against all bytes available from the message start.
        Dim BytesRemaining As Int64 = br.BytesRemaining
        If BytesRemaining < HeaderSize Then Throw New Exception("Parse Error: not enough bytes!")

        'read & parse header
        Dim HeaderWord As UInt16 = br.ReadUInt16() '2 bytes  
        ' Example: the header word &H082E gives reserved 0, version 2 from bits 10 to 12, and type
        ' 46 from bits 0 to 9.
        Dim Reserved As Byte = CType((HeaderWord >> 13) And &H7, Byte) '1 byte  0: 1 bit
        If Reserved <> 0 Then Throw New Exception(String.Format("Parse Error: Non-Default Reserved field ({0} instead of {1}) found!", Reserved, 0))
        ' Any version from 0 to 7 is accepted; it is not compared with DefaultVersion.
        Dim Version As Byte = CType((HeaderWord >> 10) And &H7, Byte)  '1 byte  1: 3 bits
        Dim Type As UInt16 = CUShort(HeaderWord >> 0 And &H3FF)        '2 byte  4: 10 bits
        ' Catches a reader handed to the wrong class; through ParseMessage this cannot happen,
        ' because the dispatch uses this same field.
        If Type <> Me.Type Then Throw New Exception(String.Format("Parse Error: Wrong Message Type ({0} instead of {1})!", Type, Me.Type))

        Dim Length As UInt32 = br.ReadUInt32()
        If BytesRemaining < Length Then Throw New Exception(String.Format("Parse Error: Not enough bytes ({0} instead of {1})!", BytesRemaining, Length))
        Dim MessageID As UInt32 = br.ReadUInt32()

        mReserved = Reserved
        mVersion = Version
        mMessageID = MessageID
        MsgLength = Length
    End Sub

    ''' <summary>
    ''' Packs the fields into the bit positions that ParseHeaderFrom reads back, masking each one to
    ''' its width. Example: reserved 0, version 1 and type 11 give &amp;H040B.
    ''' </summary>
    Protected Sub EncodeHeaderInto(ByVal bw As BinaryWriter)
        Dim HeaderWord As UInt16 = 0
        HeaderWord = HeaderWord Or ((mReserved And &H7US) << 13) 'Big Endian  '1 byte  0: 1 bit
        HeaderWord = HeaderWord Or ((mVersion And &H7US) << 10)  'Big Endian  '1 byte  1: 3 bits
        HeaderWord = HeaderWord Or ((Type And &H3FFUS) << 0)    'Big Endian  '1 byte  4: 10 bits
        bw.Write(HeaderWord)                              '2 bytes  
        ' Length evaluates DataSize now, from the fields as they stand, before the body is
        ' written.
        bw.Write(Length)                             '4 bytes
        bw.Write(mMessageID)                         '4 bytes
    End Sub

    ''' <summary>
    ''' Uses only the low 10 bits of the first header word; ParseMessage relies on this leaving the
    ''' reader's position where it was.
    ''' </summary>
    Protected Friend Shared Function PeekMessageType(ByVal br As BinaryReader) As UInt16
        Return CUShort((br.PeekUInt16 And &H3FF) >> 0)
    End Function
    ''' <summary>
    ''' Decodes all five header fields without validating any of them, then rewinds so the message
    ''' can still be parsed normally from its start.
    ''' </summary>
    Protected Friend Shared Sub PeekMessageInfo(ByVal br As BinaryReader, ByRef Reserved As Byte, ByRef Version As Byte, ByRef Type As UInt16, ByRef Length As UInt32, ByRef MessageID As UInt32)
        If br.BytesRemaining < HeaderSize Then Throw New Exception("Parse Error: not enough bytes!")
        Dim StartPosition As Int64 = br.Position

        'peek and parse header
        Dim HeaderWord As UInt16 = br.ReadUInt16() '2 bytes
        Reserved = CType((HeaderWord >> 13) And &H7, Byte) '1 byte  0: 1 bit
        Version = CType((HeaderWord >> 10) And &H7, Byte)  '1 byte  1: 3 bits
        Type = CType(HeaderWord >> 0 And &H3FF, UInt16)    '2 byte  4: 10 bit

        Length = br.ReadUInt32()
        MessageID = br.ReadUInt32()

        ' Restores the starting position, so the peek consumes nothing even though ten bytes were
        ' read.
        br.Position = StartPosition
    End Sub

    ''' <summary>
    ''' Count is a number of bytes to consume, not a number of parameters, as the ParseAll calls in
    ''' the subclasses show.
    ''' </summary>
    Protected Friend Shared Function ParseParameters(ByVal br As BinaryReader, ByVal Count As Int64) As List(Of Parameter)
        Return ParameterFactory.ParseAll(br, Count)
    End Function

End Class

''' <summary>
''' A request with an empty body, so its encoded form is just the 10-byte header.
''' </summary>
Public Class GET_SUPPORTED_VERSION : Inherits Message
    Protected Friend Const _Name As String = "GET_SUPPORTED_VERSION"
    Protected Friend Const _Type As UInt16 = 46
    Public Sub New(ByVal MessageID As UInt32)
        MyBase.New(MessageID)
        ' Built in code with version 2 in the header instead of DefaultVersion; a parsed instance
        ' keeps whatever version its header carried.
        mVersion = 2
    End Sub
    Public Overrides ReadOnly Property Name() As String
        Get
            Return _Name
        End Get
    End Property
    Public Overrides ReadOnly Property Type() As UInt16
        Get
            Return _Type
        End Get
    End Property
    Public Overrides ReadOnly Property DataSize() As UInt32
        Get
            DataSize = 0
        End Get
    End Property
    Protected Friend Sub New(ByVal br As BinaryReader)
        ParseFrom(br)
    End Sub
    ''' <summary>
    ''' There is no body; the DataSize argument is ignored and nothing is read.
    ''' </summary>
    Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt32)
    End Sub
    Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
    End Sub
#Region "XmlWriting stuff..."
    Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
    End Sub
#End Region
End Class

''' <summary>
''' A response carrying two version bytes and a status parameter, with no trailing sub-parameter
''' list.
''' </summary>
Public Class GET_SUPPORTED_VERSION_RESPONSE : Inherits Message
    Protected Friend Const _Name As String = "GET_SUPPORTED_VERSION_RESPONSE"
    Protected Friend Const _Type As UInt16 = 56
    Public CurrentVersion As Byte
    Public SupportedVersion As Byte
    Public LLRPStatus As LLRPStatus
    Public Sub New(ByVal MessageID As UInt32)
        MyBase.New(MessageID)
    End Sub
    Public Overrides ReadOnly Property Name() As String
        Get
            Return _Name
        End Get
    End Property
    Public Overrides ReadOnly Property Type() As UInt16
        Get
            Return _Type
        End Get
    End Property
    Public Overrides ReadOnly Property DataSize() As UInt32
        Get
            ' Two one-byte fields plus the encoded size of LLRPStatus.
            DataSize = CType(1 + 1 + Misc.SizeOf(LLRPStatus), UInt16)
        End Get
    End Property
    Protected Friend Sub New(ByVal br As BinaryReader)
        ParseFrom(br)
    End Sub
    ''' <summary>
    ''' Reads the fields in wire order and ignores DataSize, so any body bytes after LLRPStatus are
    ''' left unread.
    ''' </summary>
    Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt32)
        'parse fixed fields enumeration
        CurrentVersion = br.ReadByte
        SupportedVersion = br.ReadByte
        LLRPStatus = New LLRPStatus(br)
    End Sub
    Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
        'encode fixed fields enumeration
        bw.Write(CurrentVersion)
        bw.Write(SupportedVersion)
        ' The order must match ParseDataFrom: current version, then supported version, then
        ' status.
        bw.Write(LLRPStatus)
    End Sub
#Region "XmlWriting stuff..."
    Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
        'write fixed fields
        Misc.WriteFieldTo(xw, "CurrentVersion", CurrentVersion)
        Misc.WriteFieldTo(xw, "SupportedVersion", SupportedVersion)
        Misc.WriteFieldTo(xw, "LLRPStatus", LLRPStatus)
    End Sub
#End Region
End Class

''' <summary>
''' A request whose body is one RequestedData byte followed by any number of parameters.
''' </summary>
Public Class GET_READER_CAPABILITIES : Inherits Message
    Protected Friend Const _Name As String = "GET_READER_CAPABILITIES"
    Protected Friend Const _Type As UInt16 = 1
    Public RequestedData As GetReaderCapabilitiesRequestedData
    ''' <summary>
    ''' Starts empty, so a message built in code encodes with no sub-parameters; parsing replaces
    ''' the list.
    ''' </summary>
    Public SubParameters As New List(Of Parameter)
    Public Sub New(ByVal MessageID As UInt32)
        MyBase.New(MessageID)
    End Sub
    Public Sub New(ByVal MessageID As UInt32, ByVal RequestedData As GetReaderCapabilitiesRequestedData)
        MyBase.New(MessageID)
        Me.RequestedData = RequestedData
    End Sub
    Public Overrides ReadOnly Property Name() As String
        Get
            Return _Name
        End Get
    End Property
    Public Overrides ReadOnly Property Type() As UInt16
        Get
            Return _Type
        End Get
    End Property
    Public Overrides ReadOnly Property DataSize() As UInt32
        Get
            Dim SubParametersSize As Int32 = Misc.SizeOf(Of Parameter)(SubParameters)

            ' One byte for RequestedData plus the summed size of the sub-parameters; an empty list
            ' gives 1.
            DataSize = CType(1 + SubParametersSize, UInt16)
        End Get
    End Property
    Protected Friend Sub New(ByVal br As BinaryReader)
        ParseFrom(br)
    End Sub
    ''' <summary>
    ''' SubParametersSize is the number of bytes left for sub-parameters after the fixed field. For example, a
    ''' DataSize of 9 leaves 8 bytes for ParseAll.
    ''' </summary>
    Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt32)
        'parse fixed fields enumeration
        Dim StartPosition As Int64 = br.Position
        ' The byte is cast to the enum without a range check, so a value with no named member is
        ' kept as its number.
        RequestedData = CType(br.ReadByte, GetReaderCapabilitiesRequestedData)
        '"numRemainingBytes"? (required in parse functions....more of a c-pointer way of doing things...old style)
        Dim SubParametersSize As UInt32 = CType(DataSize - (br.Position - StartPosition), UInt32)
        'parse sub-parameters.....until all of the bytes are read
        SubParameters = ParameterFactory.ParseAll(br, SubParametersSize)

    End Sub
    ''' <summary>
    ''' Writes the same layout that ParseDataFrom reads, and its byte count must equal DataSize.
    ''' </summary>
    Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
        'encode fixed fields enumeration
        bw.Write(CType(RequestedData, Byte))

        'write out sub-parameters
        bw.Write(Of Parameter)(SubParameters)
    End Sub
#Region "XmlWriting stuff..."
    Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
        'write fixed fields
        Misc.WriteFieldTo(xw, "RequestedData", RequestedData)
        'write sub Parameters 
        Misc.WriteFieldTo(xw, "SubParameters", SubParameters)
    End Sub
#End Region
End Class

''' <summary>
''' A response whose body is an LLRPStatus followed by the reported capability parameters.
''' </summary>
Public Class GET_READER_CAPABILITIES_RESPONSE : Inherits Message
    Protected Friend Const _Name As String = "GET_READER_CAPABILITIES_RESPONSE"
    Protected Friend Const _Type As UInt16 = 11
    Public LLRPStatus As LLRPStatus
    Public SubParameters As New List(Of Parameter)
    Public Sub New(ByVal MessageID As UInt32)
        MyBase.New(MessageID)
    End Sub
    Public Overrides ReadOnly Property Name() As String
        Get
            Return _Name
        End Get
    End Property
    Public Overrides ReadOnly Property Type() As UInt16
        Get
            Return _Type
        End Get
    End Property
    Public Overrides ReadOnly Property DataSize() As UInt32
        Get
            Dim SubParametersSize As Int32 = Misc.SizeOf(Of Parameter)(SubParameters)

            ' The status size plus the sub-parameter sizes; with no sub-parameters it is the
            ' status size alone.
            DataSize = CType(Misc.SizeOf(LLRPStatus) + SubParametersSize, UInt16)
        End Get
    End Property
    Protected Friend Sub New(ByVal br As BinaryReader)
        ParseFrom(br)
    End Sub
    ''' <summary>
    ''' Measures how far reading LLRPStatus moved the reader, so the rest of the body goes to
    ''' ParseAll whatever the status's encoded size.
    ''' </summary>
    Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt32)
        'parse sub-parameters.....until all of the bytes are read
        Dim StartPosition As Int64 = br.Position
        LLRPStatus = New LLRPStatus(br)
        '"numRemainingBytes"? (required in parse functions....more of a c-pointer way of doing things...old style)
        Dim SubParametersSize As UInt32 = CType(DataSize - (br.Position - StartPosition), UInt32)
        SubParameters = ParameterFactory.ParseAll(br, SubParametersSize)
    End Sub
    Protected Overrides Sub EncodeDataInto(ByVal bw As BinaryWriter)
        'write out sub-parameters
        bw.Write(LLRPStatus)
        bw.Write(Of Parameter)(SubParameters)
    End Sub
#Region "XmlWriting stuff..."
    Protected Overrides Sub WriteFieldsTo(ByVal xw As XmlWriter)
        'write sub Parameters 
        Misc.WriteFieldTo(xw, "LLRPStatus", LLRPStatus)
        Misc.WriteFieldTo(xw, "SubParameters", SubParameters)
    End Sub
#End Region
End Class

End Namespace
