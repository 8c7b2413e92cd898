' Defines LLRP TLV parameters for inventory triggers, RF survey, looping, access specs, client
' requests, configuration state and reader identification. Each class converts between a binary
' stream, an object and XML. ParseDataFrom reads the fixed fields in the same order EncodeDataInto
' writes them, and DataSize reports the body length as the fixed byte count plus SizeOf of any
' nested list. Classes with a trailing SubParameters list pass the bytes left in the body to
' ParameterFactory.ParseAll on read, and write the list after the fixed fields on encode.
' WriteFieldsTo emits the fields by name for XML output.
Imports System.IO
Namespace RFID.EPCglobal.LLRP
    'A68 - 'AISpecStopTrigger' parameter
    Public Class AISpecStopTrigger
        Inherits TLVParameter
        ''' <summary>
        ''' Starts SubParameters as an empty list, so DataSize and EncodeDataInto have a list to
        ''' measure and write when the object is built in code rather than parsed.
        ''' </summary>
        Public Sub New()
            SubParameters = New List(Of Parameter)
        End Sub
        Public Sub New(AISpecStopTriggerType As AISpecStopTriggerType, DurationTrigger As UInteger)
            ' MyClass.New runs this class's own parameterless constructor, so the empty
            ' SubParameters list exists before the two fields are set.
            MyClass.New
            Me.AISpecStopTriggerType = AISpecStopTriggerType
            Me.DurationTrigger = DurationTrigger
        End Sub
        Protected Friend Const _Name As String = "AISpecStopTrigger"
        Public Overrides ReadOnly Property Name() As String
            Get
                Return _Name
            End Get
        End Property
        ''' <summary>
        ''' Type holds only the low 16 bits of the full type number.
        ''' </summary>
        Protected Friend Const _Type As UShort = &HB8US '&H800000B8 full type
        Public Overrides ReadOnly Property Type() As UShort
            Get
                Return _Type
            End Get
        End Property
        Public Overrides ReadOnly Property DataSize() As UShort
            Get
                ' One byte for the trigger type plus four for DurationTrigger gives 5. With one
                ' nested parameter of 8 bytes the body is 13.
                Return 5US + SizeOf(SubParameters)
            End Get
        End Property
        ''' <summary>
        ''' This constructor does not run the parameterless one, so SubParameters stays Nothing
        ''' until ParseDataFrom assigns it from the stream.
        ''' </summary>
        Protected Friend Sub New(br As BinaryReader)
            ParseFrom(br)
        End Sub
        Public AISpecStopTriggerType As AISpecStopTriggerType
        Public DurationTrigger As UInteger
        Public SubParameters As List(Of Parameter)
        Protected Overrides Sub ParseDataFrom(br As BinaryReader, DataSize As UShort)
            ' StartPosition marks where the body starts so the bytes taken by the fixed fields can be
            ' measured from the reader position.
            Dim StartPosition As Long = br.Position
            ' The trigger type is one byte on the wire; EncodeDataInto turns it back into a byte
            ' with CByte.
            AISpecStopTriggerType = br.ReadByte
            DurationTrigger = br.ReadUInt32
            ' DataSize here is the argument, not the property. A 13-byte body less the 5 bytes
            ' just read leaves 8 for nested parameters. If the argument were smaller than the
            ' fixed fields, the difference would fall below zero, which a UShort cannot hold.
            Dim DataRemaining As UShort = DataSize - CUShort(br.Position - StartPosition)
            ' ParseAll gets the count of bytes left in this body, and its result replaces any
            ' existing list.
            SubParameters = ParameterFactory.ParseAll(br, DataRemaining)
        End Sub
        Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
            ' The fields are written in the order ParseDataFrom reads them: type, duration, then
            ' the nested list. Reordering one side without the other breaks round-tripping.
            bw.Write(CByte(AISpecStopTriggerType))
            bw.Write(DurationTrigger)
            bw.Write(SubParameters)
        End Sub
        Protected Overrides Sub WriteFieldsTo(xw As Xml.XmlWriter)
            WriteFieldTo(xw, NameOf(AISpecStopTriggerType), AISpecStopTriggerType)
            WriteFieldTo(xw, NameOf(DurationTrigger), DurationTrigger)
            WriteFieldTo(xw, NameOf(SubParameters), SubParameters)
        End Sub
    End Class


    'A6A — 'TagObservationTrigger' parameter
    Public Class TagObservationTrigger
        Inherits TLVParameter
        ''' <summary>
        ''' Sets nothing, so every field, including Reserved, starts at zero.
        ''' </summary>
        Public Sub New()

        End Sub
        Public Sub New(TriggerType As TagObservationTriggerType, NumberOfTags As UShort, NumberOfAttempts As UShort, T As UShort, Timeout As UInteger)
            MyClass.New
            Me.TriggerType = TriggerType
            Me.NumberOfTags = NumberOfTags
            Me.NumberOfAttempts = NumberOfAttempts
            Me.T = T
            Me.Timeout = Timeout
        End Sub
        Protected Friend Const _Name As String = "TagObservationTrigger"
        Public Overrides ReadOnly Property Name() As String
            Get
                Return _Name
            End Get
        End Property
        Protected Friend Const _Type As UShort = &HB9US '&H800000B9 full type
        Public Overrides ReadOnly Property Type() As UShort
            Get
                Return _Type
            End Get
        End Property
        ''' <summary>
        ''' The body is 12 bytes: 1 for the trigger type, 1 for Reserved, three 2-byte counts and a
        ''' 4-byte Timeout. There is no nested list, so the size never changes.
        ''' </summary>
        Public Overrides ReadOnly Property DataSize() As UShort
            Get
                Return 12US
            End Get
        End Property
        Protected Friend Sub New(br As BinaryReader)
            ParseFrom(br)
        End Sub
        Public TriggerType As TagObservationTriggerType
        ''' <summary>
        ''' Reserved is kept so that a parsed byte is written back unchanged. WriteFieldsTo does not
        ''' include it in the XML.
        ''' </summary>
        Public Reserved As Byte
        Public NumberOfTags, NumberOfAttempts, T As UShort
        Public Timeout As UInteger
        ''' <summary>
        ''' The DataSize argument is not consulted; exactly 12 bytes are read.
        ''' </summary>
        Protected Overrides Sub ParseDataFrom(br As BinaryReader, DataSize As UShort)
            TriggerType = br.ReadByte
            ' The reserved byte must be consumed so that the UInt16 fields after it start at the
            ' right offset.
            Reserved = br.ReadByte
            NumberOfTags = br.ReadUInt16
            NumberOfAttempts = br.ReadUInt16
            T = br.ReadUInt16
            Timeout = br.ReadUInt32
        End Sub
        Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
            ' The write order must match the read order, including the Reserved byte in second
            ' place.
            bw.Write(CByte(TriggerType))
            bw.Write(Reserved)
            bw.Write(NumberOfTags)
            bw.Write(NumberOfAttempts)
            bw.Write(T)
            bw.Write(Timeout)
        End Sub
        ''' <summary>
        ''' Reserved is left out here, although the binary form carries it.
        ''' </summary>
        Protected Overrides Sub WriteFieldsTo(xw As Xml.XmlWriter)
            WriteFieldTo(xw, NameOf(TriggerType), TriggerType)
            WriteFieldTo(xw, NameOf(NumberOfTags), NumberOfTags)
            WriteFieldTo(xw, NameOf(NumberOfAttempts), NumberOfAttempts)
            WriteFieldTo(xw, NameOf(T), T)
            WriteFieldTo(xw, NameOf(Timeout), Timeout)
        End Sub
    End Class

    'A72 — InventoryParameterSpec parameter
    Public Class InventoryParameterSpec
        Inherits TLVParameter
        ''' <summary>
        ''' Starts SubParameters as an empty list, so a parameter built in code encodes with no
        ''' nested parameters.
        ''' </summary>
        Public Sub New()
            SubParameters = New List(Of Parameter)
        End Sub
        Public Sub New(InventoryParameterSpecID As UShort, ProtocolID As AirProtocols)
            MyClass.New
            Me.InventoryParameterSpecID = InventoryParameterSpecID
            Me.ProtocolID = ProtocolID
        End Sub
        Protected Friend Const _Name As String = "InventoryParameterSpec"
        Public Overrides ReadOnly Property Name() As String
            Get
                Return _Name
            End Get
        End Property
        ''' <summary>
        ''' 186 is &amp;HBA, the low half of the full type, written in decimal.
        ''' </summary>
        Protected Friend Const _Type As UShort = 186US '&H800000BA full type
        Public Overrides ReadOnly Property Type() As UShort
            Get
                Return _Type
            End Get
        End Property
        Public Overrides ReadOnly Property DataSize() As UShort
            Get
                ' 2 bytes for the spec ID plus 1 for ProtocolID gives 3. CUShort narrows the
                ' Integer sum back to the 16-bit length.
                Return CUShort(3 + SizeOf(SubParameters))
            End Get
        End Property
        ''' <summary>
        ''' This constructor does not run the parameterless one, so SubParameters is Nothing until
        ''' ParseDataFrom fills it.
        ''' </summary>
        Protected Friend Sub New(br As BinaryReader)
            ParseFrom(br)
        End Sub
        Public InventoryParameterSpecID As UShort
        Public ProtocolID As AirProtocols
        Public SubParameters As List(Of Parameter)
        Protected Overrides Sub ParseDataFrom(br As BinaryReader, DataSize As UShort)
            Dim StartPosition As Long = br.Position
            InventoryParameterSpecID = br.ReadUInt16
            ' ProtocolID takes one byte on the wire, matched by CByte in EncodeDataInto.
            ProtocolID = br.ReadByte
            ' Three fixed bytes have been read at this point. A 3-byte body leaves 0 for nested
            ' parameters, and a 15-byte body leaves 12.
            Dim DataRemaining As UShort = DataSize - CUShort(br.Position - StartPosition)
            SubParameters = ParameterFactory.ParseAll(br, DataRemaining)
        End Sub
        Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
            ' The ID, the protocol byte and then the nested list, in the same order ParseDataFrom
            ' reads them.
            bw.Write(InventoryParameterSpecID)
            bw.Write(CByte(ProtocolID))
            bw.Write(SubParameters)
        End Sub
        Protected Overrides Sub WriteFieldsTo(xw As Xml.XmlWriter)
            WriteFieldTo(xw, NameOf(InventoryParameterSpecID), InventoryParameterSpecID)
            WriteFieldTo(xw, NameOf(ProtocolID), ProtocolID)
            WriteFieldTo(xw, NameOf(SubParameters), SubParameters)
        End Sub
    End Class


    'A74 — RFSurveySpec parameter
    Public Class RFSurveySpec
        Inherits TLVParameter
        ''' <summary>
        ''' An empty nested list lets DataSize and EncodeDataInto work before any subparameters are
        ''' added.
        ''' </summary>
        Public Sub New()
            SubParameters = New List(Of Parameter)
        End Sub
        Public Sub New(AntennaID As UShort, StartFrequency As UInteger, EndFrequency As UInteger)
            MyClass.New
            Me.AntennaID = AntennaID
            Me.StartFrequency = StartFrequency
            Me.EndFrequency = EndFrequency
        End Sub
        Protected Friend Const _Name As String = "RFSurveySpec"
        Public Overrides ReadOnly Property Name() As String
            Get
                Return _Name
            End Get
        End Property
        ''' <summary>
        ''' 187 is &amp;HBB, matching the low half of the full type.
        ''' </summary>
        Protected Friend Const _Type As UShort = 187US '&H800000BB full type
        Public Overrides ReadOnly Property Type() As UShort
            Get
                Return _Type
            End Get
        End Property
        Public Overrides ReadOnly Property DataSize() As UShort
            Get
                ' 2 bytes for AntennaID plus two 4-byte frequencies gives 10.
                Return CUShort(10 + SizeOf(SubParameters))
            End Get
        End Property
        Protected Friend Sub New(br As BinaryReader)
            ParseFrom(br)
        End Sub
        Public AntennaID As UShort
        Public StartFrequency, EndFrequency As UInteger
        Public SubParameters As List(Of Parameter)
        Protected Overrides Sub ParseDataFrom(br As BinaryReader, DataSize As UShort)
            Dim StartPosition As Long = br.Position
            AntennaID = br.ReadUInt16
            StartFrequency = br.ReadUInt32
            EndFrequency = br.ReadUInt32
            ' Ten fixed bytes are consumed first. A 22-byte body leaves 12 bytes for nested
            ' parameters.
            Dim DataRemaining As UShort = DataSize - CUShort(br.Position - StartPosition)
            SubParameters = ParameterFactory.ParseAll(br, DataRemaining)
        End Sub
        Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
            ' AntennaID, StartFrequency and EndFrequency are written in the same order they are
            ' read, ahead of the nested list.
            bw.Write(AntennaID)
            bw.Write(StartFrequency)
            bw.Write(EndFrequency)
            bw.Write(SubParameters)
        End Sub
        Protected Overrides Sub WriteFieldsTo(xw As Xml.XmlWriter)
            WriteFieldTo(xw, NameOf(AntennaID), AntennaID)
            WriteFieldTo(xw, NameOf(StartFrequency), StartFrequency)
            WriteFieldTo(xw, NameOf(EndFrequency), EndFrequency)
            WriteFieldTo(xw, NameOf(SubParameters), SubParameters)
        End Sub

    End Class


    'A75 — RFSurveySpecStopTrigger parameter
    Public Class RFSurveySpecStopTrigger
        Inherits TLVParameter
        ''' <summary>
        ''' No nested list, so nothing needs creating; the fields start at zero.
        ''' </summary>
        Public Sub New()

        End Sub
        Public Sub New(StopTriggerType As RFSurveySpecStopTriggerType, Duration As UInteger, N As UInteger)
            MyClass.New
            Me.StopTriggerType = StopTriggerType
            Me.Duration = Duration
            Me.N = N
        End Sub
        Protected Friend Const _Name As String = "RFSurveySpecStopTrigger"
        Public Overrides ReadOnly Property Name() As String
            Get
                Return _Name
            End Get
        End Property
        Protected Friend Const _Type As UShort = &HBCUS '&H800000BC full type
        Public Overrides ReadOnly Property Type() As UShort
            Get
                Return _Type
            End Get
        End Property
        Public Overrides ReadOnly Property DataSize() As UShort
            Get
                ' One byte for the trigger type plus two 4-byte values gives 9.
                Return 9US
            End Get
        End Property
        Protected Friend Sub New(br As BinaryReader)
            ParseFrom(br)
        End Sub
        Public StopTriggerType As RFSurveySpecStopTriggerType
        Public Duration, N As UInteger
        ''' <summary>
        ''' The DataSize argument is unused; exactly 9 bytes are read.
        ''' </summary>
        Protected Overrides Sub ParseDataFrom(br As BinaryReader, DataSize As UShort)
            StopTriggerType = br.ReadByte
            Duration = br.ReadUInt32
            N = br.ReadUInt32
        End Sub
        Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
            ' The enum goes out as a single byte, matching the ReadByte in ParseDataFrom.
            bw.Write(CByte(StopTriggerType))
            bw.Write(Duration)
            bw.Write(N)
        End Sub
        Protected Overrides Sub WriteFieldsTo(xw As Xml.XmlWriter)
            WriteFieldTo(xw, NameOf(StopTriggerType), StopTriggerType)
            WriteFieldTo(xw, NameOf(Duration), Duration)
            WriteFieldTo(xw, NameOf(N), N)
        End Sub
    End Class


    'A8B — LoopSpec Parameter
    Public Class LoopSpec
        Inherits TLVParameter
        Public Sub New()
            LoopCount = 0
        End Sub
        ''' <summary>
        ''' MyClass.New runs the parameterless constructor first; LoopCount is then overwritten with
        ''' the argument.
        ''' </summary>
        Public Sub New(LoopCount As UInteger)
            MyClass.New
            Me.LoopCount = LoopCount
        End Sub
        Protected Friend Const _Name As String = "LoopSpec"
        Public Overrides ReadOnly Property Name() As String
            Get
                Return _Name
            End Get
        End Property
        ''' <summary>
        ''' &amp;H163 is the low 16 bits of &amp;H80000163. Unlike the other types in this file, it
        ''' does not fit in one byte.
        ''' </summary>
        Protected Friend Const _Type As UShort = &H163US '&H80000163 full type
        Public Overrides ReadOnly Property Type() As UShort
            Get
                Return _Type
            End Get
        End Property
        Public Overrides ReadOnly Property DataSize() As UShort
            Get
                ' LoopCount alone makes up the body, as one 4-byte value.
                Return 4US
            End Get
        End Property
        Protected Friend Sub New(br As BinaryReader)
            ParseFrom(br)
        End Sub
        Public LoopCount As UInteger
        ''' <summary>
        ''' Reads a single UInt32 whatever the DataSize argument says.
        ''' </summary>
        Protected Overrides Sub ParseDataFrom(br As BinaryReader, DataSize As UShort)
            LoopCount = br.ReadUInt32
        End Sub
        Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
            bw.Write(LoopCount)
        End Sub
        Protected Overrides Sub WriteFieldsTo(xw As Xml.XmlWriter)
            WriteFieldTo(xw, NameOf(LoopCount), LoopCount)
        End Sub
    End Class

    'AF — AccessSpec Parameter
    Public Class AccessSpec
        Inherits TLVParameter
        ''' <summary>
        ''' An empty SubParameters list lets a parameter built in code encode with no nested
        ''' parameters.
        ''' </summary>
        Public Sub New()
            SubParameters = New List(Of Parameter)
        End Sub
        ''' <summary>
        ''' MyClass.New creates the empty list. Reserved is not set here and stays zero.
        ''' </summary>
        Public Sub New(AccessSpecID As UInteger, AntennaID As UShort, ProtocolID As AirProtocols, CurrentState As AccessSpecState, ROSpecID As UInteger)
            MyClass.New
            Me.AccessSpecID = AccessSpecID
            Me.AntennaID = AntennaID
            Me.ProtocolID = ProtocolID
            Me.CurrentState = CurrentState
            Me.ROSpecID = ROSpecID
        End Sub
        Protected Friend Const _Name As String = "AccessSpec"
        Public Overrides ReadOnly Property Name() As String
            Get
                Return _Name
            End Get
        End Property
        Protected Friend Const _Type As UShort = &HCFUS '&H800000CF full type
        Public Overrides ReadOnly Property Type() As UShort
            Get
                Return _Type
            End Get
        End Property
        Public Overrides ReadOnly Property DataSize() As UShort
            Get
                ' 4 bytes for AccessSpecID, 2 for AntennaID, 1 for ProtocolID, 1 for the packed
                ' state byte and 4 for ROSpecID give 12.
                Return CUShort(12 + SizeOf(SubParameters))
            End Get
        End Property
        Protected Friend Sub New(br As BinaryReader)
            ParseFrom(br)
        End Sub
        Public AccessSpecID As UInteger
        Public AntennaID As UShort
        Public ProtocolID As AirProtocols
        Public CurrentState As AccessSpecState
        ''' <summary>
        ''' Holds the low seven bits of the state byte, so they survive a parse-and-encode round
        ''' trip. It is not written to XML.
        ''' </summary>
        Public Reserved As Byte
        Public ROSpecID As UInteger
        Public SubParameters As List(Of Parameter)
        Protected Overrides Sub ParseDataFrom(br As BinaryReader, DataSize As UShort)
            Dim StartPosition As Long = br.Position
            AccessSpecID = br.ReadUInt32
            AntennaID = br.ReadUInt16
            ProtocolID = br.ReadByte
            'continue parsing Byte
            Dim StateByte As Byte = br.ReadByte
            ' For example, a state byte of &H85 gives CurrentState 1, and &H05 gives CurrentState
            ' 0.
            CurrentState = (StateByte >> 7) And 1 'most significant bit
            ' Shifting by 0 leaves the byte as is; the mask keeps bits 0 to 6, so &H85 gives
            ' Reserved 5.
            Reserved = (StateByte >> 0) And &H7F 'remaining 7 bits
            ROSpecID = br.ReadUInt32

            ' Twelve fixed bytes have been read by now. A 20-byte body leaves 8 bytes for nested
            ' parameters.
            Dim DataRemaining As UShort = DataSize - CUShort(br.Position - StartPosition)
            SubParameters = ParameterFactory.ParseAll(br, DataRemaining)
        End Sub
        Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
            bw.Write(AccessSpecID)
            bw.Write(AntennaID)
            bw.Write(CByte(ProtocolID))
            ' The state byte starts at zero, so only the two masked pieces below set any bits.
            Dim StateByte As Byte = 0
            ' Only bit 0 of CurrentState is kept and moved to bit 7, so CurrentState 1 contributes
            ' &H80.
            StateByte = StateByte Or (CByte(CurrentState) And 1) << 7
            ' Masking Reserved to seven bits stops it from overwriting the state bit. With
            ' Reserved 5, the byte becomes &H85, the reverse of the decoding in ParseDataFrom.
            StateByte = StateByte Or (Reserved And &H7F) << 0
            bw.Write(StateByte)
            bw.Write(ROSpecID)
            bw.Write(SubParameters)
        End Sub
        Protected Overrides Sub WriteFieldsTo(xw As Xml.XmlWriter)
            WriteFieldTo(xw, NameOf(AccessSpecID), AccessSpecID)
            WriteFieldTo(xw, NameOf(AntennaID), AntennaID)
            WriteFieldTo(xw, NameOf(ProtocolID), ProtocolID)
            ' CurrentState is written as its decoded value; the Reserved bits are not part of the
            ' XML.
            WriteFieldTo(xw, NameOf(CurrentState), CurrentState)
            WriteFieldTo(xw, NameOf(ROSpecID), ROSpecID)
            WriteFieldTo(xw, NameOf(SubParameters), SubParameters)
        End Sub
    End Class

    'D0 — AccessSpecStopTrigger Parameter
    Public Class AccessSpecStopTrigger
        Inherits TLVParameter
        ''' <summary>
        ''' Has no nested list, so there is nothing to create.
        ''' </summary>
        Public Sub New()

        End Sub
        Public Sub New(AccessSpecStopTrigger As AccessSpecStopTriggerType, OperationCountValue As UShort)
            MyClass.New
            Me.AccessSpecStopTrigger = AccessSpecStopTrigger
            Me.OperationCountValue = OperationCountValue
        End Sub
        Protected Friend Const _Name As String = "AccessSpecStopTrigger"
        Public Overrides ReadOnly Property Name() As String
            Get
                Return _Name
            End Get
        End Property
        Protected Friend Const _Type As UShort = 208US '&H800000D0 full type
        Public Overrides ReadOnly Property Type() As UShort
            Get
                Return _Type
            End Get
        End Property
        Public Overrides ReadOnly Property DataSize() As UShort
            Get
                ' One byte for the trigger type plus a 2-byte count gives 3.
                Return 3US
            End Get
        End Property
        Protected Friend Sub New(br As BinaryReader)
            ParseFrom(br)
        End Sub
        Public AccessSpecStopTrigger As AccessSpecStopTriggerType
        Public OperationCountValue As UShort
        Protected Overrides Sub ParseDataFrom(br As BinaryReader, DataSize As UShort)
            ' Reads the one-byte trigger type and then the 2-byte count, the same order
            ' EncodeDataInto writes them.
            AccessSpecStopTrigger = br.ReadByte
            OperationCountValue = br.ReadUInt16
        End Sub
        Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
            bw.Write(CByte(AccessSpecStopTrigger))
            bw.Write(OperationCountValue)
        End Sub
        Protected Overrides Sub WriteFieldsTo(xw As Xml.XmlWriter)
            WriteFieldTo(xw, NameOf(AccessSpecStopTrigger), AccessSpecStopTrigger)
            WriteFieldTo(xw, NameOf(OperationCountValue), OperationCountValue)
        End Sub
    End Class

    'D1 — AccessCommand Parameter
    Public Class AccessCommand
        Inherits TLVParameter
        ''' <summary>
        ''' With the empty list, DataSize is just SizeOf of that list until subparameters are added.
        ''' </summary>
        Public Sub New()
            SubParameters = New List(Of Parameter)
        End Sub
        Protected Friend Const _Name As String = "AccessCommand"
        Public Overrides ReadOnly Property Name() As String
            Get
                Return _Name
            End Get
        End Property
        Protected Friend Const _Type As UShort = 209US '&H800000D1 full type
        Public Overrides ReadOnly Property Type() As UShort
            Get
                Return _Type
            End Get
        End Property
        Public Overrides ReadOnly Property DataSize() As UShort
            Get
                ' There are no fixed fields, so the whole body is the nested parameter list.
                Return SizeOf(SubParameters)
            End Get
        End Property
        ''' <summary>
        ''' SubParameters is Nothing until ParseDataFrom assigns it, because this constructor skips
        ''' the parameterless one.
        ''' </summary>
        Protected Friend Sub New(br As BinaryReader)
            ParseFrom(br)
        End Sub
        Public SubParameters As List(Of Parameter)
        Protected Overrides Sub ParseDataFrom(br As BinaryReader, DataSize As UShort)
            Dim StartPosition As Long = br.Position
            ' Nothing has been read since StartPosition, so DataRemaining equals DataSize and the whole body
            ' is subparameters.
            Dim DataRemaining As UShort = DataSize - CUShort(br.Position - StartPosition)
            SubParameters = ParameterFactory.ParseAll(br, DataRemaining)
        End Sub
        Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
            ' Only the nested list is written, matching a body made up entirely of subparameters.
            bw.Write(SubParameters)
        End Sub
        Protected Overrides Sub WriteFieldsTo(xw As Xml.XmlWriter)
            WriteFieldTo(xw, NameOf(SubParameters), SubParameters)
        End Sub
    End Class

    'D2 — ClientRequestOpSpec Parameter
    Public Class ClientRequestOpSpec
        Inherits TLVParameter
        Public Sub New()

        End Sub
        ''' <summary>
        ''' MyClass.New runs first, though the parameterless constructor sets nothing.
        ''' </summary>
        Public Sub New(OpSpecID As UShort)
            MyClass.New
            Me.OpSpecID = OpSpecID
        End Sub
        Protected Friend Const _Name As String = "ClientRequestOpSpec"
        Public Overrides ReadOnly Property Name() As String
            Get
                Return _Name
            End Get
        End Property
        Protected Friend Const _Type As UShort = 210US '&H800000D2 full type
        Public Overrides ReadOnly Property Type() As UShort
            Get
                Return _Type
            End Get
        End Property
        Public Overrides ReadOnly Property DataSize() As UShort
            Get
                ' The body is OpSpecID alone, two bytes.
                Return 2US
            End Get
        End Property
        Protected Friend Sub New(br As BinaryReader)
            ParseFrom(br)
        End Sub
        Public OpSpecID As UShort
        ''' <summary>
        ''' Reads exactly two bytes; the DataSize argument is unused.
        ''' </summary>
        Protected Overrides Sub ParseDataFrom(br As BinaryReader, DataSize As UShort)
            OpSpecID = br.ReadUInt16
        End Sub
        Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
            bw.Write(OpSpecID)
        End Sub
        Protected Overrides Sub WriteFieldsTo(xw As Xml.XmlWriter)
            WriteFieldTo(xw, NameOf(OpSpecID), OpSpecID)
        End Sub
    End Class

    'D3 — ClientRequestResponse Parameter
    Public Class ClientRequestResponse
        Inherits TLVParameter
        ''' <summary>
        ''' No constructor takes field values. AccessSpecID and EPCDataParameter start at zero and
        ''' are assigned directly.
        ''' </summary>
        Public Sub New()
            SubParameters = New List(Of Parameter)
        End Sub
        Protected Friend Const _Name As String = "ClientRequestResponse"
        Public Overrides ReadOnly Property Name() As String
            Get
                Return _Name
            End Get
        End Property
        Protected Friend Const _Type As UShort = 211US '&H800000D3 full type
        Public Overrides ReadOnly Property Type() As UShort
            Get
                Return _Type
            End Get
        End Property
        Public Overrides ReadOnly Property DataSize() As UShort
            Get
                ' Two 4-byte fields give 8, plus whatever SizeOf reports for the nested list.
                Return CUShort(8 + SizeOf(SubParameters))
            End Get
        End Property
        Protected Friend Sub New(br As BinaryReader)
            ParseFrom(br)
        End Sub
        Public AccessSpecID As UInteger
        Public EPCDataParameter As UInteger
        Public SubParameters As List(Of Parameter)
        Protected Overrides Sub ParseDataFrom(br As BinaryReader, DataSize As UShort)
            Dim StartPosition As Long = br.Position
            AccessSpecID = br.ReadUInt32
            EPCDataParameter = br.ReadUInt32
            ' After the 8 fixed bytes, an 8-byte body leaves 0 for nested parameters, and a
            ' 20-byte body leaves 12.
            Dim DataRemaining As UShort = DataSize - CUShort(br.Position - StartPosition)
            SubParameters = ParameterFactory.ParseAll(br, DataRemaining)
        End Sub
        Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
            ' Both UInt32 fields are written before the nested list, in the order ParseDataFrom
            ' reads them.
            bw.Write(AccessSpecID)
            bw.Write(EPCDataParameter)
            bw.Write(SubParameters)
        End Sub
        Protected Overrides Sub WriteFieldsTo(xw As Xml.XmlWriter)
            WriteFieldTo(xw, NameOf(AccessSpecID), AccessSpecID)
            WriteFieldTo(xw, NameOf(EPCDataParameter), EPCDataParameter)
            WriteFieldTo(xw, NameOf(SubParameters), SubParameters)
        End Sub
    End Class

    'D9 — LLRPConfigurationStateValue Parameter
    Public Class LLRPConfigurationStateValue
        Inherits TLVParameter
        Public Sub New()

        End Sub
        Protected Friend Const _Name As String = "LLRPConfigurationStateValue"
        Public Overrides ReadOnly Property Name() As String
            Get
                Return _Name
            End Get
        End Property
        Protected Friend Const _Type As UShort = 217US '&H800000D9 full type
        Public Overrides ReadOnly Property Type() As UShort
            Get
                Return _Type
            End Get
        End Property
        Public Overrides ReadOnly Property DataSize() As UShort
            Get
                ' The body is a single 4-byte value.
                Return 4US
            End Get
        End Property
        Protected Friend Sub New(br As BinaryReader)
            ParseFrom(br)
        End Sub
        Public LLRPConfigurationStateValue As UInteger
        ''' <summary>
        ''' Reads one UInt32; the DataSize argument is not consulted.
        ''' </summary>
        Protected Overrides Sub ParseDataFrom(br As BinaryReader, DataSize As UShort)
            LLRPConfigurationStateValue = br.ReadUInt32
        End Sub
        Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
            bw.Write(LLRPConfigurationStateValue)
        End Sub
        Protected Overrides Sub WriteFieldsTo(xw As Xml.XmlWriter)
            WriteFieldTo(xw, NameOf(LLRPConfigurationStateValue), LLRPConfigurationStateValue)
        End Sub
    End Class

    'DA — Identification Parameter
    Public Class Identification
        Inherits TLVParameter
        Public Sub New()
            ' An empty ReaderID lets DataSize and EncodeDataInto run before any ID bytes are
            ' supplied.
            ReaderID = New List(Of Byte)
        End Sub
        Protected Friend Const _Name As String = "Identification"
        Public Overrides ReadOnly Property Name() As String
            Get
                Return _Name
            End Get
        End Property
        Protected Friend Const _Type As UShort = 218US '&H800000DA full type
        Public Overrides ReadOnly Property Type() As UShort
            Get
                Return _Type
            End Get
        End Property
        Public Overrides ReadOnly Property DataSize() As UShort
            Get
                ' One byte for IDType plus whatever SizeOf reports for the ReaderID list.
                Return CUShort(1 + SizeOf(ReaderID))
            End Get
        End Property
        Protected Friend Sub New(br As BinaryReader)
            ParseFrom(br)
        End Sub
        Public IDType As IdentificationType
        Public ReaderID As List(Of Byte)
        Protected Overrides Sub ParseDataFrom(br As BinaryReader, DataSize As UShort)
            ' IDType takes one byte on the wire, matched by CByte in EncodeDataInto.
            IDType = br.ReadByte
            ' ReadListOfByte gets no length from this method, so the DataSize argument does not
            ' limit how many bytes it takes.
            ReaderID = br.ReadListOfByte
        End Sub
        Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
            ' IDType is written before ReaderID, mirroring the read order.
            bw.Write(CByte(IDType))
            bw.Write(ReaderID)
        End Sub
        Protected Overrides Sub WriteFieldsTo(xw As Xml.XmlWriter)
            WriteFieldTo(xw, NameOf(IDType), IDType)
            WriteFieldTo(xw, NameOf(ReaderID), ReaderID.ToArray) 'so displayed as bytes
        End Sub
    End Class
End Namespace
