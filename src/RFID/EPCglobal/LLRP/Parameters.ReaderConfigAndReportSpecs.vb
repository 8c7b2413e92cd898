' Defines LLRP TLV parameter classes for GPO output, keepalive, antenna, GPI, event-hold and
' report settings, each pairing a constant name and type number with a fixed binary layout. An
' instance is built either from its public constructors or from a BinaryReader; the reader
' constructor calls the inherited ParseFrom, and the overridden ParseDataFrom then fills the
' fields from the data length it is given. EncodeDataInto writes the same fields in the same
' order, and DataSize must report exactly the bytes it writes. WriteFieldsTo emits the named
' fields as XML. Boolean flags sit in the top bits of a byte or word, with the leftover low bits
' kept in Reserved so a parse-then-encode round trip returns them unchanged.
Imports System.IO
Imports System.Xml


Namespace RFID.EPCglobal.LLRP


'14.3.1.3 Start of Event Generic Parameters
'14.3.1.3.1 GPOWriteData Parameter
Public Class GPOWriteData
    Inherits TLVParameter
    Protected Friend Const _Name As String = "GPOWriteData"
    ''' <summary>
    ''' Type returns this constant, so every GPOWriteData instance reports type number 219
    ''' regardless of its field values.
    ''' </summary>
    Protected Friend Const _Type As UInt16 = 219

    'GPO_Data_Configuration'
    Public GPOPortNumber As UInt16
    ''' <summary>
    ''' Packed into bit 7 of the third data byte; Reserved holds the other seven bits of that byte.
    ''' </summary>
    Public GPOData As Boolean
    Public Reserved As Byte

    ''' <summary>
    ''' Leaves all fields at their defaults: port 0, GPOData False, Reserved 0.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(ByVal GPOPortNumber As UInt16, ByVal GPOData As Boolean)
        Me.New()
        Me.GPOPortNumber = GPOPortNumber
        Me.GPOData = GPOData
    End Sub
    ''' <summary>
    ''' Name and Type just return the class constants, so they cannot vary between instances.
    ''' </summary>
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
    ''' Two bytes for GPOPortNumber plus one packed flag byte; this must stay equal to what
    ''' EncodeDataInto writes.
    ''' </summary>
    Public Overrides ReadOnly Property DataSize As UInt16
        Get
            Return 3
        End Get
    End Property

    ''' <summary>
    ''' Bypasses the public constructors; every field is set by ParseDataFrom through the inherited
    ''' ParseFrom.
    ''' </summary>
    Protected Friend Sub New(br As BinaryReader)
        Me.ParseFrom(br)
    End Sub

    ''' <summary>
    ''' Reads exactly three bytes whatever DataSize says: the port number, then the flag byte.
    ''' </summary>
    Protected Overrides Sub ParseDataFrom(br As BinaryReader, DataSize As UInt16)
        GPOPortNumber = br.ReadUInt16()
        Dim b = br.ReadByte()
        GPOData = TestBit(b, 7)
        ' The mask &H7F keeps the seven bits below the flag, so byte &HC5 gives Reserved &H45.
        Reserved = (b >> 0) And &H7F
    End Sub

    ''' <summary>
    ''' Writes the port before the flag byte, mirroring ParseDataFrom; swapping the order would make
    ''' a parsed copy differ from the original.
    ''' </summary>
    Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
        bw.Write(GPOPortNumber)
        Dim b As Byte = 0
        SetBit(b, 7, GPOData)
        ' Masking Reserved with &H7F keeps it from touching the flag bit: Reserved &HFF
        ' contributes only &H7F.
        b = b Or (((Reserved And &H7F) << 0))
        bw.Write(b)
    End Sub


    ''' <summary>
    ''' Reserved is not written to XML; only the port and flag appear.
    ''' </summary>
    Protected Overrides Sub WriteFieldsTo(xw As XmlWriter)
        WriteFieldTo(xw, "GPOPortNumber", GPOPortNumber)
        WriteFieldTo(xw, "GPOData", GPOData)
    End Sub
End Class


'14.3.1.3.2 KeepaliveSpec Parameter
Public Class KeepaliveSpec
    Inherits TLVParameter
    Protected Friend Const _Name As String = "KeepaliveSpec"
    Protected Friend Const _Type As UInt16 = 220

    'Fields as LLRP 1.0.1 defines them

    Public KeepaliveTriggerType As KeepaliveTriggerType
    Public TimeInterval As UInt32

    Public Sub New()
    End Sub

    Public Sub New(ByVal KeepaliveTriggerType As KeepaliveTriggerType, ByVal TimeInterval As UInt32)
        Me.New()
        Me.KeepaliveTriggerType = KeepaliveTriggerType
        Me.TimeInterval = TimeInterval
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

    ''' <summary>
    ''' One byte for the trigger type plus four bytes for TimeInterval.
    ''' </summary>
    Public Overrides ReadOnly Property DataSize As UInt16
        Get
            Return 5
        End Get
    End Property

    Protected Friend Sub New(br As BinaryReader)
        Me.ParseFrom(br)
    End Sub

    Protected Overrides Sub ParseDataFrom(br As BinaryReader, DataSize As UInt16)
        ' The byte is stored in the enum as read, so a value with no named member is kept rather
        ' than rejected.
        Me.KeepaliveTriggerType = br.ReadByte()
        TimeInterval = br.ReadUInt32()
    End Sub

    Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
        ' CByte narrows the enum to one byte and throws OverflowException for a value above 255.
        bw.Write(CByte(Me.KeepaliveTriggerType))
        bw.Write(TimeInterval)
    End Sub


    Protected Overrides Sub WriteFieldsTo(xw As XmlWriter)
        WriteFieldTo(xw, "KeepaliveTriggerType", Me.KeepaliveTriggerType)
        WriteFieldTo(xw, "TimeInterval", TimeInterval)
    End Sub
End Class


'14.3.1.4 Start of Reader Device Capability Generic Parameters
'14.3.1.4.1 AntennaProperties Parameter
Public Class AntennaProperties
    Inherits TLVParameter
    Protected Friend Const _Name As String = "AntennaProperties"
    Protected Friend Const _Type As UInt16 = 221


    'Fields as LLRP 1.0.1 defines them
    'Antenna_Connected'
    Public AntennaConnected As Boolean
    ''' <summary>
    ''' Low seven bits of the first data byte, below the AntennaConnected flag in bit 7.
    ''' </summary>
    Public Reserved As Byte
    'Antenna_ID'
    Public AntennaID As UInt16
    'Antenna_Gain'
    Public AntennaGain As UInt16

    Public Sub New()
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

    ''' <summary>
    ''' One flag byte, two bytes for AntennaID and two for AntennaGain.
    ''' </summary>
    Public Overrides ReadOnly Property DataSize As UInt16
        Get
            Return 5
        End Get
    End Property

    Protected Friend Sub New(br As BinaryReader)
        Me.ParseFrom(br)
    End Sub

    ''' <summary>
    ''' Unlike GPOWriteData, the flag byte comes first here and the two 16-bit fields follow it.
    ''' </summary>
    Protected Overrides Sub ParseDataFrom(br As BinaryReader, DataSize As UInt16)
        Dim b = br.ReadByte()
        AntennaConnected = TestBit(b, 7)
        Reserved = (b >> 0) And &H7F
        AntennaID = br.ReadUInt16()
        AntennaGain = br.ReadUInt16()
    End Sub

    Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
        Dim b As Byte = 0
        SetBit(b, 7, AntennaConnected)
        b = b Or (((Reserved And &H7F) << 0))
        bw.Write(b)
        bw.Write(AntennaID)
        bw.Write(AntennaGain)
    End Sub


    Protected Overrides Sub WriteFieldsTo(xw As XmlWriter)
        WriteFieldTo(xw, "AntennaConnected", AntennaConnected)
        WriteFieldTo(xw, "AntennaID", AntennaID)
        WriteFieldTo(xw, "AntennaGain", AntennaGain)
    End Sub
End Class


'14.3.1.4.2 AntennaConfiguration Parameter
Public Class AntennaConfiguration
    Inherits TLVParameter
    Protected Friend Const _Name As String = "AntennaConfiguration"
    Protected Friend Const _Type As UInt16 = 222


    'Fields as LLRP 1.0.1 defines them
    'Antenna_ID'
    Public AntennaID As UInt16
    'SubParameters'
    Public RFReceiver As List(Of RFReceiver) 'optional'
    ''' <summary>
    ''' Both optional lists start empty from New(); ParseDataFrom replaces all three lists with the
    ''' ones it builds.
    ''' </summary>
    Public RFTransmitter As List(Of RFTransmitter) 'optional'
    Public AirProtocolInventoryCommandSettings As List(Of AirProtocolInventoryCommandSettings)

    ''' <summary>
    ''' Creates empty lists so a freshly constructed instance has lists rather than Nothing before
    ''' DataSize, encoding or XML output use them.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Me.RFReceiver = New List(Of RFReceiver)
        Me.RFTransmitter = New List(Of RFTransmitter)
        Me.AirProtocolInventoryCommandSettings = New List(Of AirProtocolInventoryCommandSettings)
    End Sub

    Public Sub New(ByVal AntennaID As UInt16)
        Me.New()
        Me.AntennaID = AntennaID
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

    Public Overrides ReadOnly Property DataSize As UInt16
        Get
            ' Two bytes for AntennaID plus whatever SizeOf reports for each sub-parameter list, so
            ' adding or removing list items changes the size.
            Return 2 + SizeOf(RFReceiver) + SizeOf(RFTransmitter) + SizeOf(AirProtocolInventoryCommandSettings)
        End Get
    End Property

    ''' <summary>
    ''' Does not call New(), so the lists stay Nothing until ParseDataFrom assigns them.
    ''' </summary>
    Protected Friend Sub New(br As BinaryReader)
        Me.ParseFrom(br)
    End Sub

    Protected Overrides Sub ParseDataFrom(br As BinaryReader, DataSize As UInt16)
        ' Recorded so the sub-parameter length is computed from the bytes actually consumed rather
        ' than a hard-coded count.
        Dim StartPosition = br.Position

        AntennaID = br.ReadUInt16()
        ' Bytes left for sub-parameters are DataSize minus what has been read since StartPosition, which is 2
        ' here. For example, DataSize 14 leaves 12. If DataSize were below 2 the difference would
        ' be negative and CUShort would throw.
        Dim SubParametersSize = CUShort(DataSize - (br.Position - StartPosition))
        ' Reads every sub-parameter in the remaining bytes into one list in stream order, before
        ' it is split by type below.
        Dim SubParams = ParameterFactory.ParseAll(br, SubParametersSize)
        Dim idx As Integer = 0
        ' Each AddParameters call starts at idx and idx then advances by the count taken, so the
        ' receiver, transmitter and settings lists are taken one after another in that order.
        RFReceiver = AddParameters(Of RFReceiver)(SubParams, idx, 0, 1) : idx += RFReceiver.Count
        RFTransmitter = AddParameters(Of RFTransmitter)(SubParams, idx, 0, 1) : idx += RFTransmitter.Count
        AirProtocolInventoryCommandSettings = AddParameters(Of AirProtocolInventoryCommandSettings)(SubParams, idx, 0, Int32.MaxValue) : idx += AirProtocolInventoryCommandSettings.Count
    End Sub

    ''' <summary>
    ''' Writes AntennaID and then the lists in the same order ParseDataFrom splits them; reordering
    ''' these writes would make a re-parse put items into the wrong lists.
    ''' </summary>
    Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
        bw.Write(AntennaID)
        bw.Write(RFReceiver)
        bw.Write(RFTransmitter)
        bw.Write(AirProtocolInventoryCommandSettings)
    End Sub


    Protected Overrides Sub WriteFieldsTo(xw As XmlWriter)
        WriteFieldTo(xw, "AntennaID", AntennaID)
        WriteFieldTo(xw, "RFReceiver", RFReceiver)
        WriteFieldTo(xw, "RFTransmitter", RFTransmitter)
        WriteFieldTo(xw, "AirProtocolInventoryCommandSettings", AirProtocolInventoryCommandSettings)
    End Sub
End Class


'14.3.1.4.2.1 RFReceiver Parameter
Public Class RFReceiver
    Inherits TLVParameter
    Protected Friend Const _Name As String = "RFReceiver"
    Protected Friend Const _Type As UInt16 = 223


    'Fields as LLRP 1.0.1 defines them
    'Receiver_Sensitivity'
    Public ReceiverSensitivity As UInt16 'Max Receiver Sensitivity is Defined via Get_Reader_Capabilities for this Reader.In addition —to the max receiver sensitivity, any reader supports a range of gains that can be used to reduce the actual sensitivity at the —antenna.This gain is specified in dB and lowest numerically valid value of 1, corresponding to no gain.'

    Public Sub New()
    End Sub

    Public Sub New(ByVal ReceiverSensitivity As UInt16)
        Me.New()
        Me.ReceiverSensitivity = ReceiverSensitivity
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

    ''' <summary>
    ''' ReceiverSensitivity is the only field, two bytes.
    ''' </summary>
    Public Overrides ReadOnly Property DataSize As UInt16
        Get
            Return 2
        End Get
    End Property

    Protected Friend Sub New(br As BinaryReader)
        Me.ParseFrom(br)
    End Sub

    ''' <summary>
    ''' Reads exactly two bytes and ignores the DataSize argument.
    ''' </summary>
    Protected Overrides Sub ParseDataFrom(br As BinaryReader, DataSize As UInt16)
        ReceiverSensitivity = br.ReadUInt16()
    End Sub

    Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
        bw.Write(ReceiverSensitivity)
    End Sub


    Protected Overrides Sub WriteFieldsTo(xw As XmlWriter)
        WriteFieldTo(xw, "ReceiverSensitivity", ReceiverSensitivity)
    End Sub
End Class


'14.3.1.4.2.2 RFTransmitter Parameter
Public Class RFTransmitter
    Inherits TLVParameter
    Protected Friend Const _Name As String = "RFTransmitter"
    Protected Friend Const _Type As UInt16 = 224


    'Fields as LLRP 1.0.1 defines them
    'Hop_Table_ID'
    Public HopTableID As UInt16
    'Channel_Index'
    Public ChannelIndex As UInt16
    'Transmit_Power'
    Public TransmitPower As UInt16

    Public Sub New()
    End Sub

    Public Sub New(ByVal HopTableID As UInt16, ByVal ChannelIndex As UInt16, ByVal TransmitPower As UInt16)
        Me.New()
        Me.HopTableID = HopTableID
        Me.ChannelIndex = ChannelIndex
        Me.TransmitPower = TransmitPower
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

    ''' <summary>
    ''' Three 16-bit fields in the order hop table, channel index, transmit power.
    ''' </summary>
    Public Overrides ReadOnly Property DataSize As UInt16
        Get
            Return 6
        End Get
    End Property

    Protected Friend Sub New(br As BinaryReader)
        Me.ParseFrom(br)
    End Sub

    ''' <summary>
    ''' Read order must match the write order in EncodeDataInto, since the three fields share a type
    ''' and a swap would go unnoticed.
    ''' </summary>
    Protected Overrides Sub ParseDataFrom(br As BinaryReader, DataSize As UInt16)
        HopTableID = br.ReadUInt16()
        ChannelIndex = br.ReadUInt16()
        TransmitPower = br.ReadUInt16()
    End Sub

    Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
        bw.Write(HopTableID)
        bw.Write(ChannelIndex)
        bw.Write(TransmitPower)
    End Sub


    Protected Overrides Sub WriteFieldsTo(xw As XmlWriter)
        WriteFieldTo(xw, "HopTableID", HopTableID)
        WriteFieldTo(xw, "ChannelIndex", ChannelIndex)
        WriteFieldTo(xw, "TransmitPower", TransmitPower)
    End Sub
End Class


'14.3.1.4.3 GPIPortCurrentState Parameter
Public Class GPIPortCurrentState
    Inherits TLVParameter
    Protected Friend Const _Name As String = "GPIPortCurrentState"
    Protected Friend Const _Type As UInt16 = 225


    'Fields as LLRP 1.0.1 defines them
    'GPI_Port_Num
    Public GPIPortNum As UInt16
    'GPI_Config
    Public GPIConfig As Boolean
    ''' <summary>
    ''' Low seven bits of the third data byte, below the GPIConfig flag in bit 7.
    ''' </summary>
    Public Reserved As Byte
    'GPI_State
    Public GPIState As GPIPortState

    Public Sub New()
    End Sub

    Public Sub New(ByVal GPIPortNum As UInt16, ByVal GPIConfig As Boolean, ByVal GPIState As GPIPortState)
        Me.New()
        Me.GPIPortNum = GPIPortNum
        Me.GPIConfig = GPIConfig
        Me.GPIState = GPIState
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

    ''' <summary>
    ''' Two bytes for the port number, one packed flag byte and one byte for the state.
    ''' </summary>
    Public Overrides ReadOnly Property DataSize As UInt16
        Get
            Return 4
        End Get
    End Property

    Protected Friend Sub New(br As BinaryReader)
        Me.ParseFrom(br)
    End Sub

    ''' <summary>
    ''' Layout is port number, flag byte, then the state byte, four bytes in all.
    ''' </summary>
    Protected Overrides Sub ParseDataFrom(br As BinaryReader, DataSize As UInt16)
        GPIPortNum = br.ReadUInt16()
        Dim b = br.ReadByte()
        GPIConfig = TestBit(b, 7)
        Reserved = (b >> 0) And &H7F
        ' The state byte goes straight into the enum, so any value from 0 to 255 is accepted.
        GPIState = br.ReadByte()
    End Sub

    Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
        bw.Write(GPIPortNum)
        Dim b As Byte = 0
        SetBit(b, 7, GPIConfig)
        b = b Or (((Reserved And &H7F) << 0))
        bw.Write(b)
        ' CByte throws OverflowException if GPIState holds a value above 255.
        bw.Write(CByte(GPIState))
    End Sub


    Protected Overrides Sub WriteFieldsTo(xw As XmlWriter)
        WriteFieldTo(xw, "GPIPortNum", GPIPortNum)
        WriteFieldTo(xw, "GPIConfig", GPIConfig)
        WriteFieldTo(xw, "GPIState", GPIState)
    End Sub
End Class


'14.3.1.4.4 EventsAndReports Parameter
Public Class EventsAndReports
    Inherits TLVParameter
    Protected Friend Const _Name As String = "EventsAndReports"
    Protected Friend Const _Type As UInt16 = 226


    'Fields as LLRP 1.0.1 defines them
    'Hold_Events_and_Reports_Upon_Reconnect'
    Public HoldEventsAndReportsUponReconnect As Boolean

    ''' <summary>
    ''' Low seven bits of the single data byte; the hold flag takes bit 7.
    ''' </summary>
    Public Reserved As Byte


    Public Sub New()
    End Sub

    Public Sub New(ByVal HoldEventsAndReportsUponReconnect As Boolean)
        Me.New()
        Me.HoldEventsAndReportsUponReconnect = HoldEventsAndReportsUponReconnect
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

    ''' <summary>
    ''' The whole parameter data is one byte holding the flag and Reserved.
    ''' </summary>
    Public Overrides ReadOnly Property DataSize As UInt16
        Get
            Return 1
        End Get
    End Property

    Protected Friend Sub New(br As BinaryReader)
        Me.ParseFrom(br)
    End Sub

    Protected Overrides Sub ParseDataFrom(br As BinaryReader, DataSize As UInt16)
        Dim b = br.ReadByte()
        HoldEventsAndReportsUponReconnect = TestBit(b, 7)
        ' Byte &H80 gives Reserved 0, and byte &H01 gives Reserved 1 with the top bit clear.
        Reserved = (b >> 0) And &H7F
    End Sub

    Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
        Dim b As Byte = 0
        SetBit(b, 7, HoldEventsAndReportsUponReconnect)
        ' Masking with &H7F keeps Reserved out of bit 7, so it can never set the hold flag.
        b = b Or (((Reserved And &H7F) << 0))
        bw.Write(b)
    End Sub


    Protected Overrides Sub WriteFieldsTo(xw As XmlWriter)
        WriteFieldTo(xw, "HoldEventsAndReportsUponReconnect", HoldEventsAndReportsUponReconnect)
    End Sub
End Class


'14.3.1.5 Start of ROSpec Generic Parameters
'14.3.1.5.1 ROReportSpec Parameter
Public Class ROReportSpec
    Inherits TLVParameter
    Protected Friend Const _Name As String = "ROReportSpec"
    Protected Friend Const _Type As UInt16 = 237


    'Fields as LLRP 1.0.1 defines them
    'RO_Report_Trigger
    Public ROReportTrigger As ROReportTriggerType

    'N
    Public N As UInt16

    'SubParameters
    Public SubParameters As List(Of Parameter)
    ''' <summary>
    ''' Starts with an empty list so DataSize and encoding have a list to work with on a new
    ''' instance.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        SubParameters = New List(Of Parameter)
    End Sub

    Public Sub New(ByVal ROReportTrigger As ROReportTriggerType, ByVal N As UInt16)
        Me.New()
        Me.ROReportTrigger = ROReportTrigger
        Me.N = N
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

    ''' <summary>
    ''' One trigger byte and two bytes for N, plus the encoded size of the sub-parameters.
    ''' </summary>
    Public Overrides ReadOnly Property DataSize As UInt16
        Get
            Return 3 + SizeOf(SubParameters)
        End Get
    End Property

    Protected Friend Sub New(br As BinaryReader)
        Me.ParseFrom(br)
    End Sub

    Protected Overrides Sub ParseDataFrom(br As BinaryReader, DataSize As UInt16)
        ' Used with br.Position to find how many bytes of DataSize remain after the fixed fields.
        Dim StartPosition = br.Position

        ROReportTrigger = br.ReadByte()
        N = br.ReadUInt16()
        ' After the three fixed bytes, DataSize 10 leaves 7 bytes for sub-parameters and DataSize
        ' 3 leaves 0; a DataSize below 3 makes the difference negative and CUShort throws.
        Dim SubParametersSize = CUShort(DataSize - (br.Position - StartPosition))
        ' All sub-parameters are kept together in one untyped list in stream order, with no split
        ' by type as in AntennaConfiguration.
        SubParameters = ParameterFactory.ParseAll(br, SubParametersSize)
    End Sub

    Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
        ' CByte throws OverflowException for a trigger value above 255.
        bw.Write(CByte(ROReportTrigger))
        bw.Write(N)
        bw.Write(SubParameters)
    End Sub


    Protected Overrides Sub WriteFieldsTo(xw As XmlWriter)
        WriteFieldTo(xw, "ROReportTrigger", ROReportTrigger)
        WriteFieldTo(xw, "N", N)
        WriteFieldTo(xw, "SubParameters", SubParameters)
    End Sub
End Class


'14.3.1.5.2 TagReportContentSelector Parameter
Public Class TagReportContentSelector
    Inherits TLVParameter
    Protected Friend Const _Name As String = "TagReportContentSelector"
    Protected Friend Const _Type As UInt16 = 238


    'Fields as LLRP 1.0.1 defines them
    'Enable_ROSpec_ID
    Public EnableROSpecID As Boolean
    'Enable_Spec_Index
    Public EnableSpecIndex As Boolean
    'Enable_Inventory_Parameter_Spec_ID
    Public EnableInventoryParameterSpecID As Boolean
    'Enable_Antenna_ID
    Public EnableAntennaID As Boolean
    'Enable_Channel_Index
    Public EnableChannelIndex As Boolean
    'Enable_Peak_RSSI
    Public EnablePeakRSSI As Boolean
    'Enable_First_Seen_Timestamp
    Public EnableFirstSeenTimestamp As Boolean
    'Enable_Last_Seen_Timestamp
    Public EnableLastSeenTimestamp As Boolean
    'Enable_Tag_Seen_Count
    Public EnableTagSeenCount As Boolean

    'Enable_Access_Spec_ID
    Public EnableAccessSpecID As Boolean

    ''' <summary>
    ''' Bits 0 to 5 of the 16-bit flag word, below the ten enable flags in bits 15 to 6.
    ''' </summary>
    Public Reserved As UInt16

    'SubParameters
    Public SubParameters As List(Of Parameter)

    ''' <summary>
    ''' There is no constructor taking the flags, so they are set through the public fields after
    ''' construction.
    ''' </summary>
    Public Sub New()
        SubParameters = New List(Of Parameter)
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

    ''' <summary>
    ''' Two bytes for the flag word plus the encoded size of the sub-parameters.
    ''' </summary>
    Public Overrides ReadOnly Property DataSize As UInt16
        Get
            Return 2 + SizeOf(SubParameters)
        End Get
    End Property

    Protected Friend Sub New(br As BinaryReader)
        Me.ParseFrom(br)
    End Sub

    Protected Overrides Sub ParseDataFrom(br As BinaryReader, DataSize As UInt16)
        Dim StartPosition = br.Position
        ' The ten flags occupy bits 15 down to 6; word &HFFC0 sets all ten with Reserved 0, while
        ' &H8001 sets only EnableROSpecID with Reserved 1.
        Dim b = br.ReadUInt16()
        EnableROSpecID = TestBit(b, 15)
        EnableSpecIndex = TestBit(b, 14)
        EnableInventoryParameterSpecID = TestBit(b, 13)
        EnableAntennaID = TestBit(b, 12)
        EnableChannelIndex = TestBit(b, 11)
        EnablePeakRSSI = TestBit(b, 10)
        EnableFirstSeenTimestamp = TestBit(b, 9)
        EnableLastSeenTimestamp = TestBit(b, 8)
        EnableTagSeenCount = TestBit(b, 7)
        EnableAccessSpecID = TestBit(b, 6)
        Reserved = (b >> 0) And &H3F
        ' Whatever DataSize holds beyond the two-byte flag word is read as sub-parameters;
        ' DataSize 2 leaves 0 bytes.
        Dim SubParametersSize = CUShort(DataSize - (br.Position - StartPosition))
        SubParameters = ParameterFactory.ParseAll(br, SubParametersSize)
    End Sub

    Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
        ' Builds the word with the same bit positions ParseDataFrom reads, so each flag survives a
        ' round trip.
        Dim b As UInt16 = 0
        SetBit(b, 15, EnableROSpecID)
        SetBit(b, 14, EnableSpecIndex)
        SetBit(b, 13, EnableInventoryParameterSpecID)
        SetBit(b, 12, EnableAntennaID)
        SetBit(b, 11, EnableChannelIndex)
        SetBit(b, 10, EnablePeakRSSI)
        SetBit(b, 9, EnableFirstSeenTimestamp)
        SetBit(b, 8, EnableLastSeenTimestamp)
        SetBit(b, 7, EnableTagSeenCount)
        SetBit(b, 6, EnableAccessSpecID)
        ' The &H3F mask keeps Reserved in bits 0 to 5 so it cannot switch on an enable flag.
        b = b Or (((Reserved And &H3F) << 0))
        bw.Write(b)
        bw.Write(SubParameters)
    End Sub


    ''' <summary>
    ''' Reserved is not written to XML; only the ten flags and the sub-parameters are.
    ''' </summary>
    Protected Overrides Sub WriteFieldsTo(xw As XmlWriter)
        WriteFieldTo(xw, "EnableROSpecID", EnableROSpecID)
        WriteFieldTo(xw, "EnableSpecIndex", EnableSpecIndex)
        WriteFieldTo(xw, "EnableInventoryParameterSpecID", EnableInventoryParameterSpecID)
        WriteFieldTo(xw, "EnableAntennaID", EnableAntennaID)
        WriteFieldTo(xw, "EnableChannelIndex", EnableChannelIndex)
        WriteFieldTo(xw, "EnablePeakRSSI", EnablePeakRSSI)
        WriteFieldTo(xw, "EnableFirstSeenTimestamp", EnableFirstSeenTimestamp)
        WriteFieldTo(xw, "EnableLastSeenTimestamp", EnableLastSeenTimestamp)
        WriteFieldTo(xw, "EnableTagSeenCount", EnableTagSeenCount)
        WriteFieldTo(xw, "EnableAccessSpecID", EnableAccessSpecID)
        WriteFieldTo(xw, "SubParameters", SubParameters)
    End Sub
End Class


'14.3.1.6 Start of AccessSpec Generic Parameters
'14.3.1.6.1 AccessReportSpec Parameter
Public Class AccessReportSpec
    Inherits TLVParameter
    Protected Friend Const _Name As String = "AccessReportSpec"
    Protected Friend Const _Type As UInt16 = 239


    'Fields as LLRP 1.0.1 defines them
    'Access_Report_Trigger
    Public AccessReportTrigger As AccessReportTriggerType

    Public Sub New()
    End Sub

    Public Sub New(ByVal AccessReportTrigger As AccessReportTriggerType)
        Me.New()
        Me.AccessReportTrigger = AccessReportTrigger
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

    ''' <summary>
    ''' The trigger type is the only field, written as one byte.
    ''' </summary>
    Public Overrides ReadOnly Property DataSize As UInt16
        Get
            Return 1
        End Get
    End Property

    Protected Friend Sub New(br As BinaryReader)
        Me.ParseFrom(br)
    End Sub

    Protected Overrides Sub ParseDataFrom(br As BinaryReader, DataSize As UInt16)
        ' Any byte value is stored in the enum, named or not.
        AccessReportTrigger = br.ReadByte()
    End Sub

    Protected Overrides Sub EncodeDataInto(bw As BinaryWriter)
        ' CByte throws OverflowException if the trigger value is above 255.
        bw.Write(CByte(AccessReportTrigger))
    End Sub


    Protected Overrides Sub WriteFieldsTo(xw As XmlWriter)
        WriteFieldTo(xw, "AccessReportTrigger", AccessReportTrigger)
    End Sub
End Class


End Namespace
