Imports System.IO
Imports System.Xml

Namespace RFID.EPCglobal.LLRP
    ''' <summary>
    '''     Retrieves the radio parameters and set of antenna configurations for the selected antenna.
    '''     Prior to continuing with inventory/access operations, the ROSpec must be valid and enabled and readers should
    '''     be commanded to singulate the tags.
    '''     In addition, the client/ reader should ensure that the RF characteristics (frequency/channels, Tari, encoding
    '''     scheme and link frequency) are within the capabilities of the tags and the reader.
    '''     Finally, readers must validate that all of the necessary data is valid and available; otherwise, the reader
    '''     should return the error response and refuse to start inventory/ access operations.
    '''     The GET_READER_CONFIG message is used by the client to request a subset of the reader configuration
    '''     parameters or defaults.
    '''     If necessary, the client may use the configuration data to configure a new ROSpec.
    ''' </summary>
    Public Class GET_READER_CONFIG : Inherits Message
        #Region "Standard miscellaneous class members"

        Protected Friend Const _Name As String = "GET_READER_CONFIG"
        ''' <summary>
        ''' Codes 2 and 3 pair with the responses 12 and 13 below.
        ''' </summary>
        Protected Friend Const _Type As UShort = 2

        #End Region

        #Region "Standard parameters data members"

        ''' <summary> 
        '''     The Antenna ID, identifies the antenna of interest. If "0", the reader should ignore this field, 
        '''     model parameters are defined on all Antenna ID.
        ''' </summary>
        Public AntennaID As UInt16

        ''' <summary> Request property type </summary>
        Public RequestedData As GetReaderConfigRequestedData

        ''' <summary> Must be a global identifier, if specified, else must be "0". </summary>
        Public GPIPortNum As UInt16

        ''' <summary> Must be a global identifier, if specified, else must be "0". </summary>
        Public GPOPortNum As UInt16

        ''' <summary>
        ''' Starts empty, and the full constructor does not touch it, so any subparameters must be
        ''' added to this list after construction.
        ''' </summary>
        Public SubParameters As New List(Of Parameter)

        #End Region

        ''' <summary> Initialize a new instance of an empty GET_READER_CONFIG message. </summary>
        Public Sub New(MessageID As UInt32)
            MyBase.New(MessageID)
        End Sub

        ''' <summary> Initialize a new instance of an GET_READER_CONFIG message. </summary>
        Public Sub New(MessageID As UInt32, AntennaID As UInt16, RequestedData As GetReaderConfigRequestedData, GPIPortNum As UInt16, GPOPortNum As UInt16)
            ' Only the four fixed fields are set here. SubParameters keeps its empty initial list.
            MyBase.New(MessageID)

            Me.AntennaID = AntennaID
            Me.RequestedData = RequestedData
            Me.GPIPortNum = GPIPortNum
            Me.GPOPortNum = GPOPortNum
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
                ' Seven fixed bytes: AntennaID (2) + RequestedData (1) + GPIPortNum (2) +
                ' GPOPortNum (2). The 7US literal widens to UInt32 when added to the subparameter
                ' size.
                Return 7US + SizeOf(SubParameters)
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
            ' Marks where the fixed fields begin, so Remaining excludes them. With seven fixed
            ' bytes, a DataSize of 19 leaves 12 bytes for ParseAll. If DataSize is below 7, the
            ' unsigned subtraction raises OverflowException under default overflow checks.
            Dim DataStart As Long = br.Position

            ' Before parsing all of our Subparameters, instantiate the required ones
            AntennaID = br.ReadUInt16()
            ' One octet on the wire. CType does not check that the byte names a defined
            ' GetReaderConfigRequestedData member, so unknown values are kept as raw numbers.
            Me.RequestedData = CType(br.ReadByte(), GetReaderConfigRequestedData)
            GPIPortNum = br.ReadUInt16()
            GPOPortNum = br.ReadUInt16()

            ' After parsing out our mandatory parameters, our CustomParameters is everything left in our data
            Dim Remaining As UInt32 = DataSize - CUInt(br.Position - DataStart)
            ' This is done after the stream position is recorded, and generates a list of all custom parameters in the stream.
            SubParameters = ParameterFactory.ParseAll(br, Remaining)
        End Sub

        ''' <summary>
        ''' The write order must match the read order in ParseDataFrom: AntennaID, RequestedData,
        ''' GPIPortNum, GPOPortNum, then subparameters. Any change to one side needs the same change
        ''' on the other.
        ''' </summary>
        Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
            ' Encode our required parameters, in the order they show up in the document
            bw.Write(AntennaID)
            ' Written as one octet to match the ReadByte in ParseDataFrom. If the enum's
            ' underlying value exceeds 255, CByte throws OverflowException instead of truncating.
            bw.Write(CByte(RequestedData))
            bw.Write(GPIPortNum)
            bw.Write(GPOPortNum)
            ' Then, encode the optional parameters
            bw.Write(SubParameters)
        End Sub

        Protected Overrides Sub WriteFieldsTo(xw As XmlWriter)
            WriteFieldTo(xw, "AntennaID", AntennaID)
            ' Cast to System.Enum so the call binds to the WriteFieldTo overload that takes an
            ' enum value.
            WriteFieldTo(xw, "RequestedData", DirectCast(RequestedData, System.Enum))
            WriteFieldTo(xw, "GPIPortNum", GPIPortNum)
            WriteFieldTo(xw, "GPOPortNum", GPOPortNum)
            WriteFieldTo(Of Parameter)(xw, "SubParameters", SubParameters)
        End Sub

        #End Region
    End Class
    ''' <summary>
    '''     Returns the radio parameters and set of antenna configurations for the selected antenna.
    '''     Prior to continuing with inventory/access operations, the ROSpec must be valid and enabled and readers should
    '''     be commanded to singulate the tags.
    '''     In addition, the client/ reader should ensure that the RF characteristics (frequency/channels, Tari, encoding
    '''     scheme and link frequency) are within the capabilities of the tags and the reader.
    '''     Finally, readers must validate that all of the necessary data is valid and available; otherwise, the reader
    '''     should return the error response and refuse to start inventory/ access operations.
    '''     The GET_READER_CONFIG_RESPONSE message contains the requested reader configuration parameters.
    '''     As required, the antenna configuration must be a deep copy of the readers current settings.
    ''' </summary>
    Public Class GET_READER_CONFIG_RESPONSE : Inherits Message
        #Region "Standard miscellaneous class members"

        Protected Friend Const _Name As String = "GET_READER_CONFIG_RESPONSE"
        Protected Friend Const _Type As UShort = 12

        #End Region

        #Region "Standard parameters data members"

        ''' <summary>
        ''' Nothing until parsed or assigned. The MessageID constructor does not create a status.
        ''' </summary>
        Public LLRPStatus As LLRPStatus
        Public SubParameters As New List(Of Parameter)

        #End Region

        ''' <summary> Initialize a new instance of an empty GET_READER_CONFIG_RESPONSE message. </summary>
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
            ' Recorded before the status is read, so the subparameters get only the bytes left in
            ' DataSize. For example, DataSize 30 with a status that consumes 8 bytes leaves 22. A
            ' status longer than DataSize makes the unsigned subtraction raise OverflowException
            ' under default overflow checks.
            Dim DataStart As Long = br.Position

            ' Before parsing all of our Subparameters, instantiate the required ones
            LLRPStatus = New LLRPStatus(br)

            ' After parsing out our mandatory parameters, our CustomParameters is everything left in our data
            Dim Remaining As UInt32 = DataSize - CUInt(br.Position - DataStart)
            ' This is done after the stream position is recorded, and generates a list of all custom parameters in the stream.
            SubParameters = ParameterFactory.ParseAll(br, Remaining)
        End Sub

        ''' <summary>
        ''' The status must precede the subparameters because parsing reads it first and hands every
        ''' remaining byte to ParseAll.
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
    '''     Sets the radio parameters and set of antenna configurations for the selected antenna.
    '''     Prior to continuing with inventory/access operations, the ROSpec must be valid and enabled and readers should
    '''     be commanded to singulate the tags.
    '''     In addition, the client/ reader should ensure that the RF characteristics (frequency/channels, Tari, encoding
    '''     scheme and link frequency) are within the capabilities of the tags and the reader.
    '''     Finally, readers must validate that all of the necessary data is valid and available; otherwise, the reader
    '''     should return the error response and refuse to start inventory/ access operations.
    '''     The SET_READER_CONFIG message is used to configure the reader for the current inventory/ access operations.
    ''' </summary>
    Public Class SET_READER_CONFIG : Inherits Message
        #Region "Standard miscellaneous class members"

        Protected Friend Const _Name As String = "SET_READER_CONFIG"
        Protected Friend Const _Type As UShort = 3

        #End Region

        #Region "Standard parameters data members"

        Public ResetToFactoryDefault As Boolean
        ''' <summary>
        ''' Only the low seven bits are kept. EncodeDataInto masks with &amp;H7F, so a value such as
        ''' &amp;HFF is written as &amp;H7F and cannot disturb the flag bit.
        ''' </summary>
        Public Reserved As Byte = 0
        Public SubParameters As New List(Of Parameter)

        #End Region

        ''' <summary> Initialize a new instance of an empty SET_READER_CONFIG message. </summary>
        Public Sub New(MessageID As UInt32)
            MyBase.New(MessageID)
        End Sub

        ''' <summary> Initialize a new instance of an SET_READER_CONFIG message. </summary>
        Public Sub New(MessageID As UInt32, ResetToFactoryDefault As Boolean)
            MyBase.New(MessageID)

            Me.ResetToFactoryDefault = ResetToFactoryDefault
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
                ' One octet carries both ResetToFactoryDefault and the seven Reserved bits,
                ' followed by the subparameters.
                Return 1US + SizeOf(SubParameters)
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
            Dim DataStart As Long = br.Position

            ' Before parsing all of our Subparameters, instantiate the required ones
            Dim Octet As Byte = br.ReadByte()
            ' Reserved takes bits 0 to 6. The flag comes from bit 7, the one bit the mask leaves
            ' out; for an octet of &H85, Reserved is 5. The shift by zero has no effect. Reserved
            ' is kept rather than discarded, so re-encoding a parsed message reproduces the same
            ' octet.
            ResetToFactoryDefault = TestBit(Octet, 7) : Reserved = CByte(Octet >> 0 And &H7F)

            ' After parsing out our mandatory parameters, our CustomParameters is everything left in our data
            Dim Remaining As UInt32 = DataSize - CUInt(br.Position - DataStart)
            ' This is done after the stream position is recorded, and generates a list of all custom parameters in the stream.
            SubParameters = ParameterFactory.ParseAll(br, Remaining)
        End Sub

        Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
            ' Encode our required parameters, in the order they show up in the document
            Dim Octet As Byte = 0
            ' The octet starts at zero, so only the flag and the masked Reserved bits end up set.
            ' Masking keeps an out-of-range Reserved value out of bit 7.
            SetBit(Octet, 7, ResetToFactoryDefault) : Octet = Octet Or CByte((Reserved And &H7F) << 0)
            bw.Write(Octet)
            ' Then, encode the optional parameters
            bw.Write(SubParameters)
        End Sub

        Protected Overrides Sub WriteFieldsTo(xw As XmlWriter)
            WriteFieldTo(xw, "ResetToFactoryDefault", ResetToFactoryDefault)
            ' Reserved is written out so that a non-zero value read from the stream stays visible
            ' in the XML dump.
            WriteFieldTo(xw, "Reserved", Reserved)
            WriteFieldTo(Of Parameter)(xw, "SubParameters", SubParameters)
        End Sub

        #End Region
    End Class
    ''' <summary>
    '''     Returns the status of the corresponding SET_READER_CONFIG message.
    ''' </summary>
    Public Class SET_READER_CONFIG_RESPONSE : Inherits Message
        #Region "Standard miscellaneous class members"

        Protected Friend Const _Name As String = "SET_READER_CONFIG_RESPONSE"
        Protected Friend Const _Type As UShort = 13

        #End Region

        #Region "Standard parameters data members"

        Public LLRPStatus As LLRPStatus

        #End Region

        ''' <summary> Initialize a new instance of an empty SET_READER_CONFIG_RESPONSE message. </summary>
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
    '''     Soft shutdown or clean shutdown has been initiated.
    ''' </summary>
    Public Class CLOSE_CONNECTION : Inherits Message
        #Region "Standard miscellaneous class members"

        Protected Friend Const _Name As String = "CLOSE_CONNECTION"
        Protected Friend Const _Type As UShort = 14

        #End Region

        #Region "Standard parameters data members"
        #End Region

        ''' <summary> Initialize a new instance of an empty CLOSE_CONNECTION message. </summary>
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
                ' Header-only message. Parse, encode and XML output are all empty.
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
    '''     Returns the status in response to the CLOSE_CONNECTION message. It is transmitted before the connection is
    '''     dropped.
    ''' </summary>
    Public Class CLOSE_CONNECTION_RESPONSE : Inherits Message
        #Region "Standard miscellaneous class members"

        Protected Friend Const _Name As String = "CLOSE_CONNECTION_RESPONSE"
        ''' <summary>
        ''' The response code is 4, lower than the request's 14. Unlike the other pairs, it cannot
        ''' be derived by adding ten.
        ''' </summary>
        Protected Friend Const _Type As UShort = 4

        #End Region

        #Region "Standard parameters data members"

        ''' <summary>
        ''' Nothing until parsed or assigned. Set it before sizing or encoding a response built with
        ''' the MessageID constructor.
        ''' </summary>
        Public LLRPStatus As LLRPStatus

        #End Region

        ''' <summary> Initialize a new instance of an empty CLOSE_CONNECTION_RESPONSE message. </summary>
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
    '''     Retrieves the tag data that was collected.
    '''     The GET_REPORT message has no parameters and results in the tags
    '''     seen to be reported to the client in RO_ACCESS_REPORT message(s).
    '''     If no tags have been seen, the report is not sent and the client may issue another GET_REPORT command to
    '''     request the tags be reported later.
    ''' </summary>
    Public Class GET_REPORT : Inherits Message
        #Region "Standard miscellaneous class members"

        Protected Friend Const _Name As String = "GET_REPORT"
        Protected Friend Const _Type As UShort = 60

        #End Region

        #Region "Standard parameters data members"
        #End Region

        ''' <summary> Initialize a new instance of an empty GET_REPORT message. </summary>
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
                ' GET_REPORT carries no fields, so its body is always empty.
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
    '''     Return the tag-related data collected by the reader.
    ''' </summary>
    Public Class RO_ACCESS_REPORT : Inherits Message
        #Region "Standard miscellaneous class members"

        Protected Friend Const _Name As String = "RO_ACCESS_REPORT"
        Protected Friend Const _Type As UShort = 61

        #End Region

        #Region "Standard parameters data members"

        ''' <summary>
        ''' All three lists start empty, so a new report can be sized and encoded with no content,
        ''' giving a DataSize of 0.
        ''' </summary>
        Public TagReportData As New List(Of TagReportData)
        Public RFSurveyReportData As New List(Of RFSurveyReportData)
        Public CustomParameters As New List(Of CustomParameter)

        #End Region

        ''' <summary> Initialize a new instance of an empty RO_ACCESS_REPORT message. </summary>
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
                Return SizeOf(TagReportData) + SizeOf(RFSurveyReportData) + SizeOf(CustomParameters)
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
            ' Parse the entire buffer of data to find our Subparameters
            ' Every parameter in the body is parsed first, using the whole DataSize, and then
            ' split into three groups by position.
            Dim Parameters As List(Of Parameter) = ParameterFactory.ParseAll(br, DataSize)
            ' StartIndex advances by the count each group took, so the groups must appear in the
            ' order TagReportData, RFSurveyReportData, CustomParameter. For example, 3 tag reports
            ' and 1 survey entry put the first custom parameter at index 4.
            Dim StartIndex As Integer

            ' -Optional: First in the stream, 0-Inf TagReportData Parameters
            StartIndex = 0
            ' The bounds 0 and Integer.MaxValue allow each group to be empty or to hold any number
            ' of entries.
            Me.TagReportData = Misc.AddParameters(Of TagReportData)(Parameters, StartIndex, 0, Integer.MaxValue)
            ' -Optional: Second in the stream, 0-Inf RFSurveyReportData Parameters
            StartIndex += Me.TagReportData.Count
            Me.RFSurveyReportData = Misc.AddParameters(Of RFSurveyReportData)(Parameters, StartIndex, 0, Integer.MaxValue)
            ' -Optional: Last in the stream, 0-Inf CustomParameter Parameters
            StartIndex += Me.RFSurveyReportData.Count
            CustomParameters = Misc.AddParameters(Of CustomParameter)(Parameters, StartIndex, 0, Integer.MaxValue)
        End Sub

        ''' <summary>
        ''' Written in the same order ParseDataFrom splits them, so an encoded report reads back
        ''' into the same three lists.
        ''' </summary>
        Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
            ' Encode the optional parameters, in the order they show up in the document
            bw.Write(TagReportData)
            bw.Write(RFSurveyReportData)
            bw.Write(CustomParameters)
        End Sub

        Protected Overrides Sub WriteFieldsTo(xw As XmlWriter)
            WriteFieldTo(Of TagReportData)(xw, "TagReportData", TagReportData)
            WriteFieldTo(Of RFSurveyReportData)(xw, "RFSurveyReportData", RFSurveyReportData)
            WriteFieldTo(Of CustomParameter)(xw, "CustomParameters", CustomParameters)
        End Sub

        #End Region
    End Class
End Namespace
