' Defines one class per protocol parameter: reader event reports, event notification switches, an
' OpSpec identifier, and status and error details. Each class pairs a fixed name and type code
' with three overrides that the base class drives: ParseDataFrom reads the fields in wire order,
' EncodeDataInto writes them in the same order, and WriteFieldsTo emits them as XML. The reader
' constructor hands the stream to the inherited ParseFrom, which passes the body length on to
' ParseDataFrom. DataSize has to equal the bytes EncodeDataInto produces, so fixed layouts return
' a constant and variable ones sum their parts with Misc.SizeOf. Nested parameters are parsed
' through ParameterFactory using whatever part of the declared length the fixed fields leave over.
Imports System.IO, System.Xml

Namespace RFID.EPCglobal.LLRP

    ''' <summary>Enables or disables the notification of one reader event type.</summary>
    Public Class EventNotificationState
        Inherits TLVParameter

        Protected Friend Const _Name As String = "EventNotificationState"
        ''' <summary>
        ''' The Name and Type properties return these constants, and no two classes here share a
        ''' type code; OpSpecID's 17 is the only code below 245.
        ''' </summary>
        Protected Friend Const _Type As UShort = 245

        Public EventType As NotificationEventType
        Public NotificationState As Boolean
        ''' <summary>
        ''' Bits 0–6 of the flag byte are kept here so a parsed value encodes back to the same byte,
        ''' but they are never written to XML.
        ''' </summary>
        Public Reserved As Byte

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Reserved stays 0, so a parameter built this way encodes its flag byte with only bit 7
        ''' possibly set.
        ''' </summary>
        Public Sub New(EventType As NotificationEventType, NotificationState As Boolean)
            Me.New()
            Me.EventType = EventType
            Me.NotificationState = NotificationState
        End Sub

        Public Overrides ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property Type As UShort
            Get
                Return _Type
            End Get
        End Property

        ''' <summary>
        ''' Three bytes: two for the UShort event type and one flag byte that holds
        ''' NotificationState and Reserved.
        ''' </summary>
        Public Overrides ReadOnly Property DataSize As UShort
            Get
                Return 3
            End Get
        End Property

        ''' <summary>
        ''' Used when decoding; the inherited ParseFrom reads the parameter from br and calls
        ''' ParseDataFrom below for the body.
        ''' </summary>
        Protected Friend Sub New(br As BinaryReader)
            ParseFrom(br)
        End Sub

        Protected Overrides Sub ParseDataFrom(br As BinaryReader, DataSize As UShort)
            ' The event type takes two bytes on the wire, unlike the one-byte event types of the
            ' later event classes.
            EventType = CType(br.ReadUInt16(), NotificationEventType)
            Dim bits As Byte = br.ReadByte()
            ' Masking with 127 keeps bits 0–6 only; a flag byte of 0xFF yields Reserved = 127,
            ' with bit 7 going to NotificationState on the next line.
            Reserved = CByte((bits >> 0) And 127)
            NotificationState = Misc.TestBit(bits, 7)
        End Sub

        Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
            bw.Write(CUShort(EventType))
            ' Starting from 0 means no bit is set unless NotificationState or Reserved supplies
            ' it.
            Dim bits As Byte = 0
            Misc.SetBit(bits, 7, NotificationState)
            ' The mask stops Reserved from reaching bit 7; Reserved = 200 (binary 11001000) is
            ' stored as 72, so a value above 127 does not survive a round trip.
            bits = bits Or CByte((Reserved And 127) << 0)
            bw.Write(bits)
        End Sub

        ''' <summary>
        ''' Reserved is left out, so the XML form holds only the two meaningful fields.
        ''' </summary>
        Protected Overrides Sub WriteFieldsTo(xw As XmlWriter)
            Misc.WriteFieldTo(xw, "EventType", EventType)
            Misc.WriteFieldTo(xw, "NotificationState", NotificationState)
        End Sub

    End Class

    ''' <summary>Carries a reader event together with its timestamp.</summary>
    Public Class ReaderEventNotificationData
        Inherits TLVParameter

        Protected Friend Const _Name As String = "ReaderEventNotificationData"
        Protected Friend Const _Type As UShort = 246

        ''' <summary>
        ''' Read as one nested parameter before the list; its encoded size counts towards DataSize
        ''' through Misc.SizeOf.
        ''' </summary>
        Public Timestamp As Parameter
        Public SubParameters As List(Of Parameter)

        ''' <summary>
        ''' Starts as an empty list so DataSize and encoding work on a freshly built instance;
        ''' parsing replaces it.
        ''' </summary>
        Public Sub New()
            SubParameters = New List(Of Parameter)()
        End Sub

        Public Overrides ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property Type As UShort
            Get
                Return _Type
            End Get
        End Property

        Public Overrides ReadOnly Property DataSize As UShort
            Get
                ' The length follows the contents: the timestamp's encoded size plus the sizes of
                ' all sub-parameters. CUShort throws OverflowException if the sum exceeds 65535.
                Return CUShort(Misc.SizeOf(Timestamp) + Misc.SizeOf(SubParameters))
            End Get
        End Property

        Protected Friend Sub New(br As BinaryReader)
            ParseFrom(br)
        End Sub

        Protected Overrides Sub ParseDataFrom(br As BinaryReader, DataSize As UShort)
            ' The start position is recorded so the bytes used by the timestamp can be subtracted
            ' from the declared length.
            Dim startPosition As Long = br.Position
            Timestamp = ParameterFactory.ParseOne(br)
            ' Example: DataSize 40 with a 12-byte timestamp leaves 28 bytes for ParseAll. If the
            ' timestamp used more than DataSize, the unsigned subtraction overflows and throws
            ' under VB's default integer checks.
            Dim remainingSize As UShort = CUShort(DataSize - CUShort(br.Position - startPosition))
            SubParameters = ParameterFactory.ParseAll(br, remainingSize)
        End Sub

        Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
            ' The order must match ParseDataFrom (timestamp first, then the list), or a decoder
            ' would read the fields in the wrong places.
            bw.Write(Timestamp)
            bw.Write(SubParameters)
        End Sub

        Protected Overrides Sub WriteFieldsTo(xw As XmlWriter)
            Misc.WriteFieldTo(xw, "Timestamp", Timestamp)
            Misc.WriteFieldTo(xw, "SubParameters", SubParameters)
        End Sub

    End Class

    ''' <summary>Reports the reader hopping to its next channel.</summary>
    Public Class HoppingEvent
        Inherits TLVParameter

        Protected Friend Const _Name As String = "HoppingEvent"
        Protected Friend Const _Type As UShort = 247

        Public HopTableID As UShort
        Public NextChannelIndex As UShort

        Public Sub New()
        End Sub

        Public Overrides ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property Type As UShort
            Get
                Return _Type
            End Get
        End Property

        Public Overrides ReadOnly Property DataSize As UShort
            Get
                ' Four bytes: two UShort fields.
                Return 4
            End Get
        End Property

        Protected Friend Sub New(br As BinaryReader)
            ParseFrom(br)
        End Sub

        Protected Overrides Sub ParseDataFrom(br As BinaryReader, DataSize As UShort)
            HopTableID = br.ReadUInt16()
            NextChannelIndex = br.ReadUInt16()
        End Sub

        Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
            bw.Write(HopTableID)
            bw.Write(NextChannelIndex)
        End Sub

        Protected Overrides Sub WriteFieldsTo(xw As XmlWriter)
            Misc.WriteFieldTo(xw, "HopTableID", HopTableID)
            Misc.WriteFieldTo(xw, "NextChannelIndex", NextChannelIndex)
        End Sub

    End Class

    ''' <summary>Reports a change on a general purpose input port.</summary>
    Public Class GPIEvent
        Inherits TLVParameter

        Protected Friend Const _Name As String = "GPIEvent"
        Protected Friend Const _Type As UShort = 248

        Public GPIPortNumber As UShort
        ''' <summary>
        ''' Encoded in bit 7 of the flag byte, with bits 0–6 in Reserved, the same layout as
        ''' EventNotificationState.
        ''' </summary>
        Public State As Boolean
        Public Reserved As Byte

        Public Sub New()
        End Sub

        Public Overrides ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property Type As UShort
            Get
                Return _Type
            End Get
        End Property

        Public Overrides ReadOnly Property DataSize As UShort
            Get
                Return 3
            End Get
        End Property

        Protected Friend Sub New(br As BinaryReader)
            ParseFrom(br)
        End Sub

        Protected Overrides Sub ParseDataFrom(br As BinaryReader, DataSize As UShort)
            GPIPortNumber = br.ReadUInt16()
            Dim bits As Byte = br.ReadByte()
            ' Bit 7 and the 0–6 mask take separate parts of the byte, so reading State before
            ' Reserved gives the same result as the opposite order.
            State = Misc.TestBit(bits, 7)
            Reserved = CByte((bits >> 0) And 127)
        End Sub

        Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
            bw.Write(GPIPortNumber)
            Dim bits As Byte = 0
            Misc.SetBit(bits, 7, State)
            ' As in EventNotificationState, Reserved values above 127 lose their top bit.
            bits = bits Or CByte((Reserved And 127) << 0)
            bw.Write(bits)
        End Sub

        Protected Overrides Sub WriteFieldsTo(xw As XmlWriter)
            Misc.WriteFieldTo(xw, "GPIPortNumber", GPIPortNumber)
            Misc.WriteFieldTo(xw, "State", State)
        End Sub

    End Class

    ''' <summary>Reports the start, end or preemption of an ROSpec.</summary>
    Public Class ROSpecEvent
        Inherits TLVParameter

        Protected Friend Const _Name As String = "ROSpecEvent"
        Protected Friend Const _Type As UShort = 249

        Public EventType As ROSpecEventType
        Public ROSpecID As UInteger
        Public PreemptingROSpecID As UInteger

        Public Sub New()
        End Sub

        Public Overrides ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property Type As UShort
            Get
                Return _Type
            End Get
        End Property

        Public Overrides ReadOnly Property DataSize As UShort
            Get
                ' Nine bytes: a one-byte event type and two UInteger IDs of four bytes each.
                Return 9
            End Get
        End Property

        Protected Friend Sub New(br As BinaryReader)
            ParseFrom(br)
        End Sub

        Protected Overrides Sub ParseDataFrom(br As BinaryReader, DataSize As UShort)
            ' The event type takes one byte on the wire; CByte on encode throws OverflowException
            ' for an enum value above 255.
            EventType = CType(br.ReadByte(), ROSpecEventType)
            Me.ROSpecID = br.ReadUInt32()
            PreemptingROSpecID = br.ReadUInt32()
        End Sub

        Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
            bw.Write(CByte(EventType))
            bw.Write(Me.ROSpecID)
            bw.Write(PreemptingROSpecID)
        End Sub

        Protected Overrides Sub WriteFieldsTo(xw As XmlWriter)
            Misc.WriteFieldTo(xw, "EventType", EventType)
            Misc.WriteFieldTo(xw, "ROSpecID", Me.ROSpecID)
            Misc.WriteFieldTo(xw, "PreemptingROSpecID", PreemptingROSpecID)
        End Sub

    End Class

    ''' <summary>Warns that the report buffer is filling up.</summary>
    Public Class ReportBufferLevelWarningEvent
        Inherits TLVParameter

        Protected Friend Const _Name As String = "ReportBufferLevelWarningEvent"
        Protected Friend Const _Type As UShort = 250

        Public ReportBufferPercentageFull As Byte

        Public Sub New()
        End Sub

        Public Overrides ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property Type As UShort
            Get
                Return _Type
            End Get
        End Property

        Public Overrides ReadOnly Property DataSize As UShort
            Get
                ' A single byte, so the percentage can range from 0 to 255 and nothing here limits
                ' it to 100.
                Return 1
            End Get
        End Property

        Protected Friend Sub New(br As BinaryReader)
            ParseFrom(br)
        End Sub

        Protected Overrides Sub ParseDataFrom(br As BinaryReader, DataSize As UShort)
            ReportBufferPercentageFull = br.ReadByte()
        End Sub

        Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
            bw.Write(ReportBufferPercentageFull)
        End Sub

        Protected Overrides Sub WriteFieldsTo(xw As XmlWriter)
            Misc.WriteFieldTo(xw, "ReportBufferPercentageFull", ReportBufferPercentageFull)
        End Sub

    End Class

    ''' <summary>Reports that the report buffer has overflowed.</summary>
    Public Class ReportBufferOverflowErrorEvent
        Inherits TLVParameter

        Protected Friend Const _Name As String = "ReportBufferOverflowErrorEvent"
        Protected Friend Const _Type As UShort = 251

        Public Sub New()
        End Sub

        Public Overrides ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property Type As UShort
            Get
                Return _Type
            End Get
        End Property

        Public Overrides ReadOnly Property DataSize As UShort
            Get
                ' The event carries no body, so the parse and encode methods below read and write
                ' nothing, and WriteFieldsTo emits no fields.
                Return 0
            End Get
        End Property

        Protected Friend Sub New(br As BinaryReader)
            ParseFrom(br)
        End Sub

        Protected Overrides Sub ParseDataFrom(br As BinaryReader, DataSize As UShort)
        End Sub

        Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
        End Sub

        Protected Overrides Sub WriteFieldsTo(xw As XmlWriter)
        End Sub

    End Class

    ''' <summary>Reports an exception raised by the reader.</summary>
    Public Class ReaderExceptionEvent
        Inherits TLVParameter

        Protected Friend Const _Name As String = "ReaderExceptionEvent"
        Protected Friend Const _Type As UShort = 252

        ''' <summary>
        ''' Its encoded size, as Misc.SizeOf measures it, is part of DataSize and must match what
        ''' bw.Write produces for it.
        ''' </summary>
        Public Message As String
        Public SubParameters As List(Of Parameter)

        Public Sub New()
            SubParameters = New List(Of Parameter)()
        End Sub

        Public Overrides ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property Type As UShort
            Get
                Return _Type
            End Get
        End Property

        Public Overrides ReadOnly Property DataSize As UShort
            Get
                ' Variable length: the encoded message size plus the sub-parameters, checked by
                ' CUShort against 65535.
                Return CUShort(Misc.SizeOf(Me.Message) + Misc.SizeOf(SubParameters))
            End Get
        End Property

        Protected Friend Sub New(br As BinaryReader)
            ParseFrom(br)
        End Sub

        Protected Overrides Sub ParseDataFrom(br As BinaryReader, DataSize As UShort)
            ' The string length is only known after reading, so the position difference measures
            ' it for the remaining-size calculation.
            Dim startPosition As Long = br.Position
            Me.Message = br.ReadString()
            ' Example: DataSize 30 and a message that takes 10 bytes leave 20 bytes of
            ' sub-parameters.
            Dim remainingSize As UShort = CUShort(DataSize - CUShort(br.Position - startPosition))
            SubParameters = ParameterFactory.ParseAll(br, remainingSize)
        End Sub

        Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
            bw.Write(Me.Message)
            bw.Write(SubParameters)
        End Sub

        Protected Overrides Sub WriteFieldsTo(xw As XmlWriter)
            Misc.WriteFieldTo(xw, "Message", Me.Message)
            Misc.WriteFieldTo(xw, "SubParameters", SubParameters)
        End Sub

    End Class

    ''' <summary>Identifies an OpSpec.</summary>
    Public Class OpSpecID
        Inherits TVParameter

        Protected Friend Const _Name As String = "OpSpecID"
        Protected Friend Const _Type As UShort = 17

        ''' <summary>
        ''' The only class here that inherits TVParameter rather than TLVParameter; its body is a
        ''' single UShort.
        ''' </summary>
        Public Value As UShort

        Public Sub New()
        End Sub

        Public Overrides ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property Type As UShort
            Get
                Return _Type
            End Get
        End Property

        Public Overrides ReadOnly Property DataSize As UShort
            Get
                ' Two bytes: the UShort Value.
                Return 2
            End Get
        End Property

        Protected Friend Sub New(br As BinaryReader)
            ParseFrom(br)
        End Sub

        Protected Overrides Sub ParseDataFrom(br As BinaryReader, DataSize As UShort)
            Value = br.ReadUInt16()
        End Sub

        Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
            bw.Write(Value)
        End Sub

        Protected Overrides Sub WriteFieldsTo(xw As XmlWriter)
            Misc.WriteFieldTo(xw, "Value", Value)
        End Sub

    End Class

    ''' <summary>Reports the start or end of an RF survey.</summary>
    Public Class RFSurveyEvent
        Inherits TLVParameter

        Protected Friend Const _Name As String = "RFSurveyEvent"
        Protected Friend Const _Type As UShort = 253

        Public EventType As RFSurveyEventType
        Public ROSpecID As UInteger
        Public SpecIndex As UShort

        Public Sub New()
        End Sub

        Public Overrides ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property Type As UShort
            Get
                Return _Type
            End Get
        End Property

        Public Overrides ReadOnly Property DataSize As UShort
            Get
                ' Seven bytes: a one-byte event type, a four-byte ROSpecID and a two-byte
                ' SpecIndex.
                Return 7
            End Get
        End Property

        Protected Friend Sub New(br As BinaryReader)
            ParseFrom(br)
        End Sub

        Protected Overrides Sub ParseDataFrom(br As BinaryReader, DataSize As UShort)
            EventType = CType(br.ReadByte(), RFSurveyEventType)
            Me.ROSpecID = br.ReadUInt32()
            Me.SpecIndex = br.ReadUInt16()
        End Sub

        Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
            bw.Write(CByte(EventType))
            bw.Write(Me.ROSpecID)
            bw.Write(Me.SpecIndex)
        End Sub

        Protected Overrides Sub WriteFieldsTo(xw As XmlWriter)
            Misc.WriteFieldTo(xw, "EventType", EventType)
            Misc.WriteFieldTo(xw, "ROSpecID", Me.ROSpecID)
            Misc.WriteFieldTo(xw, "SpecIndex", Me.SpecIndex)
        End Sub

    End Class

    ''' <summary>Reports the end of an AISpec.</summary>
    Public Class AISpecEvent
        Inherits TLVParameter

        Protected Friend Const _Name As String = "AISpecEvent"
        Protected Friend Const _Type As UShort = 254

        Public EventType As AISpecEventType
        Public ROSpecID As UInteger
        Public SpecIndex As UShort
        Public SubParameters As List(Of Parameter)

        Public Sub New()
            SubParameters = New List(Of Parameter)()
        End Sub

        Public Overrides ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property Type As UShort
            Get
                Return _Type
            End Get
        End Property

        Public Overrides ReadOnly Property DataSize As UShort
            Get
                ' The same seven fixed bytes as RFSurveyEvent, followed by the sub-parameters.
                ' Example: two sub-parameters totalling 12 bytes give 19.
                Return CUShort(7 + Misc.SizeOf(SubParameters))
            End Get
        End Property

        Protected Friend Sub New(br As BinaryReader)
            ParseFrom(br)
        End Sub

        Protected Overrides Sub ParseDataFrom(br As BinaryReader, DataSize As UShort)
            Dim startPosition As Long = br.Position
            EventType = CType(br.ReadByte(), AISpecEventType)
            Me.ROSpecID = br.ReadUInt32()
            Me.SpecIndex = br.ReadUInt16()
            ' The three fixed fields always take 7 bytes, so remainingSize is DataSize − 7; a
            ' DataSize below 7 makes the subtraction overflow and throw.
            Dim remainingSize As UShort = CUShort(DataSize - CUShort(br.Position - startPosition))
            SubParameters = ParameterFactory.ParseAll(br, remainingSize)
        End Sub

        Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
            bw.Write(CByte(EventType))
            bw.Write(Me.ROSpecID)
            bw.Write(Me.SpecIndex)
            ' The list goes last, after the fixed fields, matching the order ParseDataFrom reads
            ' them in.
            bw.Write(SubParameters)
        End Sub

        Protected Overrides Sub WriteFieldsTo(xw As XmlWriter)
            Misc.WriteFieldTo(xw, "EventType", EventType)
            Misc.WriteFieldTo(xw, "ROSpecID", Me.ROSpecID)
            Misc.WriteFieldTo(xw, "SpecIndex", Me.SpecIndex)
            Misc.WriteFieldTo(xw, "SubParameters", SubParameters)
        End Sub

    End Class

    ''' <summary>Reports an antenna being connected or disconnected.</summary>
    Public Class AntennaEvent
        Inherits TLVParameter

        Protected Friend Const _Name As String = "AntennaEvent"
        Protected Friend Const _Type As UShort = 255

        Public EventType As AntennaEventType
        Public AntennaID As UShort

        Public Sub New()
        End Sub

        Public Overrides ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property Type As UShort
            Get
                Return _Type
            End Get
        End Property

        Public Overrides ReadOnly Property DataSize As UShort
            Get
                ' Three bytes: a one-byte event type and a two-byte AntennaID.
                Return 3
            End Get
        End Property

        Protected Friend Sub New(br As BinaryReader)
            ParseFrom(br)
        End Sub

        Protected Overrides Sub ParseDataFrom(br As BinaryReader, DataSize As UShort)
            EventType = CType(br.ReadByte(), AntennaEventType)
            Me.AntennaID = br.ReadUInt16()
        End Sub

        Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
            bw.Write(CByte(EventType))
            bw.Write(Me.AntennaID)
        End Sub

        Protected Overrides Sub WriteFieldsTo(xw As XmlWriter)
            Misc.WriteFieldTo(xw, "EventType", EventType)
            Misc.WriteFieldTo(xw, "AntennaID", Me.AntennaID)
        End Sub

    End Class

    ''' <summary>Reports the outcome of a connection attempt.</summary>
    Public Class ConnectionAttemptEvent
        Inherits TLVParameter

        Protected Friend Const _Name As String = "ConnectionAttemptEvent"
        Protected Friend Const _Type As UShort = 256

        Public Status As ConnectionAttemptStatusType

        Public Sub New()
        End Sub

        Public Overrides ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property Type As UShort
            Get
                Return _Type
            End Get
        End Property

        Public Overrides ReadOnly Property DataSize As UShort
            Get
                ' Two bytes: the status enum is written as a UShort.
                Return 2
            End Get
        End Property

        Protected Friend Sub New(br As BinaryReader)
            ParseFrom(br)
        End Sub

        Protected Overrides Sub ParseDataFrom(br As BinaryReader, DataSize As UShort)
            Status = CType(br.ReadUInt16(), ConnectionAttemptStatusType)
        End Sub

        Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
            bw.Write(CUShort(Status))
        End Sub

        Protected Overrides Sub WriteFieldsTo(xw As XmlWriter)
            Misc.WriteFieldTo(xw, "Status", Status)
        End Sub

    End Class

    ''' <summary>Reports that the reader is closing the connection.</summary>
    Public Class ConnectionCloseEvent
        Inherits TLVParameter

        Protected Friend Const _Name As String = "ConnectionCloseEvent"
        Protected Friend Const _Type As UShort = 257

        Public Sub New()
        End Sub

        Public Overrides ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property Type As UShort
            Get
                Return _Type
            End Get
        End Property

        Public Overrides ReadOnly Property DataSize As UShort
            Get
                ' Like ReportBufferOverflowErrorEvent, the event has an empty body; only the type
                ' tells it apart.
                Return 0
            End Get
        End Property

        Protected Friend Sub New(br As BinaryReader)
            ParseFrom(br)
        End Sub

        Protected Overrides Sub ParseDataFrom(br As BinaryReader, DataSize As UShort)
        End Sub

        Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
        End Sub

        Protected Overrides Sub WriteFieldsTo(xw As XmlWriter)
        End Sub

    End Class

    ''' <summary>Status of a response, with an optional description and error details.</summary>
    Public Class LLRPStatus
        Inherits TLVParameter

        Protected Friend Const _Name As String = "LLRPStatus"
        Protected Friend Const _Type As UShort = 287

        Public StatusCode As StatusCode
        Public ErrorDescription As String
        Public SubParameters As List(Of Parameter)

        Public Sub New()
            SubParameters = New List(Of Parameter)()
        End Sub

        Public Overrides ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property Type As UShort
            Get
                Return _Type
            End Get
        End Property

        Public Overrides ReadOnly Property DataSize As UShort
            Get
                ' Two bytes of StatusCode, then the encoded description, then the sub-parameters.
                ' Example: a description of 8 bytes and no sub-parameters give 10. Each CUShort
                ' throws OverflowException past 65535.
                Return CUShort(CUShort(2 + Misc.SizeOf(ErrorDescription)) + Misc.SizeOf(SubParameters))
            End Get
        End Property

        Protected Friend Sub New(br As BinaryReader)
            ParseFrom(br)
        End Sub

        Public Overrides Function ToString() As String
            ' Adds the status code and description to the base text so a logged status shows the
            ' result without an XML dump.
            Return String.Format("{0} StatusCode={1} ErrorDescription={2}", MyBase.ToString(), Me.StatusCode, ErrorDescription)
        End Function

        Protected Overrides Sub ParseDataFrom(br As BinaryReader, DataSize As UShort)
            Dim startPosition As Long = br.Position
            Me.StatusCode = CType(br.ReadUInt16(), StatusCode)
            ErrorDescription = br.ReadString()
            ' The description's length is only known after reading it, so the bytes used so far
            ' are subtracted from DataSize to bound the list; bytes used beyond DataSize make the
            ' subtraction overflow and throw.
            Dim remainingSize As UShort = CUShort(DataSize - CUShort(br.Position - startPosition))
            SubParameters = ParameterFactory.ParseAll(br, remainingSize)
        End Sub

        Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
            bw.Write(CUShort(Me.StatusCode))
            bw.Write(ErrorDescription)
            ' The write order of code, description and list must match ParseDataFrom.
            bw.Write(SubParameters)
        End Sub

        Protected Overrides Sub WriteFieldsTo(xw As XmlWriter)
            Misc.WriteFieldTo(xw, "StatusCode", Me.StatusCode)
            Misc.WriteFieldTo(xw, "ErrorDescription", ErrorDescription)
            Misc.WriteFieldTo(xw, "SubParameters", SubParameters)
        End Sub

    End Class

    ''' <summary>Identifies the field of a message or parameter that caused an error.</summary>
    Public Class FieldError
        Inherits TLVParameter

        Protected Friend Const _Name As String = "FieldError"
        Protected Friend Const _Type As UShort = 288

        Public FieldNum As UShort
        Public ErrorCode As StatusCode

        Public Sub New()
        End Sub

        Public Overrides ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property Type As UShort
            Get
                Return _Type
            End Get
        End Property

        Public Overrides ReadOnly Property DataSize As UShort
            Get
                ' Four bytes: FieldNum and ErrorCode as two UShorts.
                Return 4
            End Get
        End Property

        Protected Friend Sub New(br As BinaryReader)
            ParseFrom(br)
        End Sub

        Protected Overrides Sub ParseDataFrom(br As BinaryReader, DataSize As UShort)
            FieldNum = br.ReadUInt16()
            ' The error code is stored as a UShort and cast to StatusCode whether or not the value
            ' is a defined member.
            ErrorCode = CType(br.ReadUInt16(), StatusCode)
        End Sub

        Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
            bw.Write(FieldNum)
            bw.Write(CUShort(ErrorCode))
        End Sub

        Protected Overrides Sub WriteFieldsTo(xw As XmlWriter)
            Misc.WriteFieldTo(xw, "FieldNum", FieldNum)
            Misc.WriteFieldTo(xw, "ErrorCode", ErrorCode)
        End Sub

    End Class

    ''' <summary>Identifies the parameter that caused an error.</summary>
    Public Class ParameterError
        Inherits TLVParameter

        Protected Friend Const _Name As String = "ParameterError"
        Protected Friend Const _Type As UShort = 289

        Public ParameterType As UShort
        Public ErrorCode As StatusCode
        Public SubParameters As List(Of Parameter)

        Public Sub New()
            SubParameters = New List(Of Parameter)()
        End Sub

        Public Overrides ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property Type As UShort
            Get
                Return _Type
            End Get
        End Property

        Public Overrides ReadOnly Property DataSize As UShort
            Get
                ' Four fixed bytes (ParameterType and ErrorCode) plus the sub-parameters.
                Return CUShort(4 + Misc.SizeOf(SubParameters))
            End Get
        End Property

        Protected Friend Sub New(br As BinaryReader)
            ParseFrom(br)
        End Sub

        Protected Overrides Sub ParseDataFrom(br As BinaryReader, DataSize As UShort)
            Dim startPosition As Long = br.Position
            Me.ParameterType = br.ReadUInt16()
            ErrorCode = CType(br.ReadUInt16(), StatusCode)
            ' Example: DataSize 16 with the four fixed bytes read leaves 12 bytes for ParseAll.
            Dim remainingSize As UShort = CUShort(DataSize - CUShort(br.Position - startPosition))
            SubParameters = ParameterFactory.ParseAll(br, remainingSize)
        End Sub

        Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
            bw.Write(Me.ParameterType)
            bw.Write(CUShort(ErrorCode))
            bw.Write(SubParameters)
        End Sub

        Protected Overrides Sub WriteFieldsTo(xw As XmlWriter)
            Misc.WriteFieldTo(xw, "ParameterType", Me.ParameterType)
            Misc.WriteFieldTo(xw, "ErrorCode", ErrorCode)
            Misc.WriteFieldTo(xw, "SubParameters", SubParameters)
        End Sub

    End Class

End Namespace
