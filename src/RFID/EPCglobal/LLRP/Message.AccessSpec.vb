Imports System.IO
Imports System.Xml

Namespace RFID.EPCglobal.LLRP
    ''' <summary>
    '''     Enable the specified access spec.
    '''     Upon receiving an ENABLE_ACCESSSPEC message, the reader needs to determine whether an access
    '''     operation should be activated.
    ''' </summary>
    Public Class ENABLE_ACCESSSPEC : Inherits Message
        #Region "Standard miscellaneous class members"

        Protected Friend Const _Name As String = "ENABLE_ACCESSSPEC"
        ''' <summary>
        ''' Request codes in this file run from 42 to 45, and each paired response is ten higher (52
        ''' to 55). Keep each pair in step when changing either value.
        ''' </summary>
        Protected Friend Const _Type As UShort = 42

        #End Region

        #Region "Standard parameters data members"

        ''' <summary> Identifies the access spec to be enabled by the reader. </summary>
        Public AccessSpecID As UInt32

        #End Region

        ''' <summary> Initialize a new instance of an empty ENABLE_ACCESSSPEC message. </summary>
        Public Sub New(MessageID As UInt32)
            MyBase.New(MessageID)
        End Sub

        ''' <summary> Initialize a new instance of an ENABLE_ACCESSSPEC message. </summary>
        Public Sub New(MessageID As UInt32, AccessSpecID As UInt32)
            MyBase.New(MessageID)

            Me.AccessSpecID = AccessSpecID
        End Sub

        #Region "Standard miscellaneous properties"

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
                ' Four bytes for the single UInt32 that EncodeDataInto writes. If a field is
                ' added, this count, the parse and the encode must all change together, or the
                ' declared length will not match the bytes written.
                Return 4
            End Get
        End Property

        #End Region

        #Region "Standard direct loading method"

        ''' <summary> Construct a parameter by reading from a binary stream. </summary>
        Protected Friend Sub New(br As BinaryReader)
            ParseFrom(br)
        End Sub

        #End Region

        #Region "Standard parsing and encoding methods"

        ''' <summary>
        ''' DataSize is not consulted. Exactly four bytes are always read, whatever length the
        ''' header declared.
        ''' </summary>
        Protected Overrides Sub ParseDataFrom(br As BinaryReader, DataSize As UInt32)
            ' Parse out the data specific to this parameter type
            AccessSpecID = br.ReadUInt32()
        End Sub

        Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
            bw.Write(AccessSpecID)
        End Sub

        Protected Overrides Sub WriteFieldsTo(xw As XmlWriter)
            WriteFieldTo(xw, "AccessSpecID", AccessSpecID)
        End Sub

        #End Region
    End Class
    ''' <summary>
    '''     Returns the status of the corresponding ENABLE_ACCESSSPEC message.
    ''' </summary>
    Public Class ENABLE_ACCESSSPEC_RESPONSE : Inherits Message
        #Region "Standard miscellaneous class members"

        Protected Friend Const _Name As String = "ENABLE_ACCESSSPEC_RESPONSE"
        Protected Friend Const _Type As UShort = 52

        #End Region

        #Region "Standard parameters data members"

        ''' <summary>
        ''' The MessageID constructor leaves this as Nothing. Nothing in this class sets it outside
        ''' parsing, so assign it before DataSize or EncodeDataInto is used.
        ''' </summary>
        Public LLRPStatus As LLRPStatus

        #End Region

        ''' <summary> Initialize a new instance of an empty ENABLE_ACCESSSPEC_RESPONSE message. </summary>
        Public Sub New(MessageID As UInt32)
            MyBase.New(MessageID)
        End Sub

        #Region "Standard miscellaneous properties"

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

        #End Region

        #Region "Standard direct loading method"

        ''' <summary> Construct a parameter by reading from a binary stream. </summary>
        Protected Friend Sub New(br As BinaryReader)
            ParseFrom(br)
        End Sub

        #End Region

        #Region "Standard parsing and encoding methods"

        Protected Overrides Sub ParseDataFrom(br As BinaryReader, DataSize As UInt32)
            ' The status parameter is read as a whole and DataSize is ignored, so any bytes beyond
            ' it are not consumed here.
            LLRPStatus = New LLRPStatus(br)
        End Sub

        Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
            bw.Write(LLRPStatus)
        End Sub

        Protected Overrides Sub WriteFieldsTo(xw As XmlWriter)
            WriteFieldTo(Of LLRPStatus)(xw, "LLRPStatus", LLRPStatus)
        End Sub

        #End Region
    End Class
    ''' <summary>
    '''     Disable the specified access spec.
    ''' </summary>
    Public Class DISABLE_ACCESSSPEC : Inherits Message
        #Region "Standard miscellaneous class members"

        Protected Friend Const _Name As String = "DISABLE_ACCESSSPEC"
        Protected Friend Const _Type As UShort = 43

        #End Region

        #Region "Standard parameters data members"

        ''' <summary> Identifies the access spec to be disabled. </summary>
        Public AccessSpecID As UInt32

        #End Region

        ''' <summary> Initialize a new instance of an empty DISABLE_ACCESSSPEC message. </summary>
        Public Sub New(MessageID As UInt32)
            MyBase.New(MessageID)
        End Sub

        ''' <summary> Initialize a new instance of an DISABLE_ACCESSSPEC message. </summary>
        Public Sub New(MessageID As UInt32, AccessSpecID As UInt32)
            MyBase.New(MessageID)

            Me.AccessSpecID = AccessSpecID
        End Sub

        #Region "Standard miscellaneous properties"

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
                ' Same four-byte layout as ENABLE_ACCESSSPEC: one UInt32 and nothing else.
                Return 4
            End Get
        End Property

        #End Region

        #Region "Standard direct loading method"

        ''' <summary> Construct a parameter by reading from a binary stream. </summary>
        Protected Friend Sub New(br As BinaryReader)
            ParseFrom(br)
        End Sub

        #End Region

        #Region "Standard parsing and encoding methods"

        ''' <summary>
        ''' Always reads four bytes. A longer declared DataSize is neither checked nor skipped here.
        ''' </summary>
        Protected Overrides Sub ParseDataFrom(br As BinaryReader, DataSize As UInt32)
            ' Parse out the data specific to this parameter type
            AccessSpecID = br.ReadUInt32()
        End Sub

        Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
            bw.Write(AccessSpecID)
        End Sub

        Protected Overrides Sub WriteFieldsTo(xw As XmlWriter)
            WriteFieldTo(xw, "AccessSpecID", AccessSpecID)
        End Sub

        #End Region
    End Class
    ''' <summary>
    '''     Returns the status of the corresponding DISABLE_ACCESSSPEC message.
    ''' </summary>
    Public Class DISABLE_ACCESSSPEC_RESPONSE : Inherits Message
        #Region "Standard miscellaneous class members"

        Protected Friend Const _Name As String = "DISABLE_ACCESSSPEC_RESPONSE"
        Protected Friend Const _Type As UShort = 53

        #End Region

        #Region "Standard parameters data members"

        ''' <summary>
        ''' Nothing until parsed or assigned. Set it before sizing or encoding a response built with
        ''' the MessageID constructor.
        ''' </summary>
        Public LLRPStatus As LLRPStatus

        #End Region

        ''' <summary> Initialize a new instance of an empty DISABLE_ACCESSSPEC_RESPONSE message. </summary>
        Public Sub New(MessageID As UInt32)
            MyBase.New(MessageID)
        End Sub

        #Region "Standard miscellaneous properties"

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

        #End Region

        #Region "Standard direct loading method"

        ''' <summary> Construct a parameter by reading from a binary stream. </summary>
        Protected Friend Sub New(br As BinaryReader)
            ParseFrom(br)
        End Sub

        #End Region

        #Region "Standard parsing and encoding methods"

        Protected Overrides Sub ParseDataFrom(br As BinaryReader, DataSize As UInt32)
            LLRPStatus = New LLRPStatus(br)
        End Sub

        Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
            bw.Write(LLRPStatus)
        End Sub

        Protected Overrides Sub WriteFieldsTo(xw As XmlWriter)
            WriteFieldTo(Of LLRPStatus)(xw, "LLRPStatus", LLRPStatus)
        End Sub

        #End Region
    End Class
    ''' <summary>
    '''     Request for the AccessSpecs defined on the reader.
    ''' </summary>
    Public Class GET_ACCESSSPECS : Inherits Message
        #Region "Standard miscellaneous class members"

        Protected Friend Const _Name As String = "GET_ACCESSSPECS"
        Protected Friend Const _Type As UShort = 44

        #End Region

        #Region "Standard parameters data members"
        #End Region

        ''' <summary> Initialize a new instance of an empty GET_ACCESSSPECS message. </summary>
        Public Sub New(MessageID As UInt32)
            MyBase.New(MessageID)
        End Sub

        #Region "Standard miscellaneous properties"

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

        ''' <summary>
        ''' This message has no body. Parse, encode and XML output are all empty, so the header
        ''' alone makes up the message.
        ''' </summary>
        Public Overrides ReadOnly Property DataSize As UInt32
            Get
                Return 0
            End Get
        End Property

        #End Region

        #Region "Standard direct loading method"

        ''' <summary> Construct a parameter by reading from a binary stream. </summary>
        Protected Friend Sub New(br As BinaryReader)
            ParseFrom(br)
        End Sub

        #End Region

        #Region "Standard parsing and encoding methods"

        ''' <summary>
        ''' A non-zero DataSize is neither checked nor skipped here.
        ''' </summary>
        Protected Overrides Sub ParseDataFrom(br As BinaryReader, DataSize As UInt32)
        End Sub

        Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
        End Sub

        Protected Overrides Sub WriteFieldsTo(xw As XmlWriter)
        End Sub

        #End Region
    End Class
    ''' <summary>
    '''     Retuns the AccessSpecs defined on the reader.
    ''' </summary>
    Public Class GET_ACCESSSPECS_RESPONSE : Inherits Message
        #Region "Standard miscellaneous class members"

        Protected Friend Const _Name As String = "GET_ACCESSSPECS_RESPONSE"
        Protected Friend Const _Type As UShort = 54

        #End Region

        #Region "Standard parameters data members"

        Public LLRPStatus As LLRPStatus
        ''' <summary>
        ''' Starts as an empty list, so a newly built response can be sized and encoded without
        ''' subparameters. ParseDataFrom replaces the list rather than appending to it.
        ''' </summary>
        Public SubParameters As New List(Of Parameter)

        #End Region

        ''' <summary> Initialize a new instance of an empty GET_ACCESSSPECS_RESPONSE message. </summary>
        Public Sub New(MessageID As UInt32)
            MyBase.New(MessageID)
        End Sub

        #Region "Standard miscellaneous properties"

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
                Return SizeOf(LLRPStatus) + SizeOf(SubParameters)
            End Get
        End Property

        #End Region

        #Region "Standard direct loading method"

        ''' <summary> Construct a parameter by reading from a binary stream. </summary>
        Protected Friend Sub New(br As BinaryReader)
            ParseFrom(br)
        End Sub

        #End Region

        #Region "Standard parsing and encoding methods"

        Protected Overrides Sub ParseDataFrom(br As BinaryReader, DataSize As UInt32)
            ' Recorded before LLRPStatus is read, so the bytes it consumed can be taken off
            ' DataSize. For example, DataSize 20 with a status that consumes 8 bytes leaves 12
            ' bytes for ParseAll. If the status consumes more than DataSize, the unsigned
            ' subtraction raises OverflowException under default overflow checks instead of
            ' wrapping.
            Dim DataStart As Long = br.Position

            ' Before parsing all of our Subparameters, instantiate the required ones
            LLRPStatus = New LLRPStatus(br)

            ' After parsing out our mandatory parameters, our CustomParameters is everything left in our data
            Dim Remaining As UInt32 = DataSize - CUInt(br.Position - DataStart)
            ' This is done after the stream position is recorded, and generates a list of all custom parameters in the stream.
            SubParameters = ParameterFactory.ParseAll(br, Remaining)
        End Sub

        ''' <summary>
        ''' LLRPStatus goes first because ParseDataFrom reads it first and treats everything after
        ''' it as subparameters. Swapping these writes would break a round trip.
        ''' </summary>
        Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
            ' Encode our required parameters, in the order they show up in the document
            bw.Write(LLRPStatus)
            ' Then, encode the optional parameters
            bw.Write(SubParameters)
        End Sub

        Protected Overrides Sub WriteFieldsTo(xw As XmlWriter)
            WriteFieldTo(Of LLRPStatus)(xw, "LLRPStatus", LLRPStatus)
            WriteFieldTo(Of Parameter)(xw, "SubParameters", SubParameters)
        End Sub

        #End Region
    End Class
    ''' <summary>
    '''     Used in the EPCGlobal C1G2 Tag Inventory Survey.
    '''     Upon receiving this message, when enabled, the reader should issue a RO_ACCESS_REPORT message,
    '''      indicating a tag was seen to the client.
    ''' </summary>
    Public Class CLIENT_REQUEST_OP : Inherits Message
        #Region "Standard miscellaneous class members"

        Protected Friend Const _Name As String = "CLIENT_REQUEST_OP"
        Protected Friend Const _Type As UShort = 45

        #End Region

        #Region "Standard parameters data members"

        ''' <summary> This is the data the client providing for the tag report. </summary>
        Public TagReportData As TagReportData

        #End Region

        ''' <summary> Initialize a new instance of an empty CLIENT_REQUEST_OP message. </summary>
        Public Sub New(MessageID As UInt32)
            MyBase.New(MessageID)
        End Sub

        ''' <summary> Initialize a new instance of an CLIENT_REQUEST_OP. </summary>
        Public Sub New(MessageID As UInt32, TagReportData As TagReportData)
            MyBase.New(MessageID)

            Me.TagReportData = TagReportData
        End Sub

        #Region "Standard miscellaneous properties"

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
                ' TagReportData is Nothing after the MessageID-only constructor, so set it before
                ' sizing or encoding.
                Return SizeOf(TagReportData)
            End Get
        End Property

        #End Region

        #Region "Standard direct loading method"

        ''' <summary> Construct a parameter by reading from a binary stream. </summary>
        Protected Friend Sub New(br As BinaryReader)
            ParseFrom(br)
        End Sub

        #End Region

        #Region "Standard parsing and encoding methods"

        Protected Overrides Sub ParseDataFrom(br As BinaryReader, DataSize As UInt32)
            ' Exactly one TagReportData is read. DataSize is ignored, so any further parameters
            ' inside the body are not consumed by this method.
            TagReportData = New TagReportData(br)
        End Sub

        Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
            bw.Write(TagReportData)
        End Sub

        Protected Overrides Sub WriteFieldsTo(xw As XmlWriter)
            WriteFieldTo(Of TagReportData)(xw, "TagReportData", TagReportData)
        End Sub

        #End Region
    End Class
    ''' <summary>
    '''     This message is sent by the reader indicating whether the CLIENT_REQUEST_OP succeeded or failed.
    '''     Note that this is different from the error response code returned by the reader in Client Request Op spec.
    '''     This status code is returned as soon as the request is received, whereas the error response code
    '''     is returned only when the tag is singulated and the access operation is performed.
    ''' </summary>
    Public Class CLIENT_REQUEST_OP_RESPONSE : Inherits Message
        #Region "Standard miscellaneous class members"

        Protected Friend Const _Name As String = "CLIENT_REQUEST_OP_RESPONSE"
        Protected Friend Const _Type As UShort = 55

        #End Region

        #Region "Standard parameters data members"

        Public ClientRequestResponse As ClientRequestResponse

        #End Region

        ''' <summary> Initialize a new instance of an empty CLIENT_REQUEST_OP_RESPONSE message. </summary>
        Public Sub New(MessageID As UInt32)
            MyBase.New(MessageID)
        End Sub

        #Region "Standard miscellaneous properties"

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
                ' ClientRequestResponse is Nothing after the MessageID constructor. Assign it
                ' before sizing or encoding a response built by hand.
                Return SizeOf(ClientRequestResponse)
            End Get
        End Property

        #End Region

        #Region "Standard direct loading method"

        ''' <summary> Construct a parameter by reading from a binary stream. </summary>
        Protected Friend Sub New(br As BinaryReader)
            ParseFrom(br)
        End Sub

        #End Region

        #Region "Standard parsing and encoding methods"

        Protected Overrides Sub ParseDataFrom(br As BinaryReader, DataSize As UInt32)
            ' A single ClientRequestResponse parameter makes up the whole body, and DataSize is
            ' not compared against what it consumed.
            ClientRequestResponse = New ClientRequestResponse(br)
        End Sub

        Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
            bw.Write(ClientRequestResponse)
        End Sub

        Protected Overrides Sub WriteFieldsTo(xw As XmlWriter)
            WriteFieldTo(Of ClientRequestResponse)(xw, "ClientRequestResponse", ClientRequestResponse)
        End Sub

        #End Region
    End Class
End Namespace
