Imports RenleTro.Utility

Namespace RFID.ThingMagic

    ''' <summary>
    ''' The opcode byte of a command and of its reply.
    ''' </summary>
    Public Enum CommandOpcode As Byte
        ReadFlash = &H2
        GetBootLoaderVersion = &H3
        BootFirmwareImage = &H4
        SetBaudRate = &H6
        EraseFlashSector = &H7
        VerifyImageCRC = &H8
        StartBootLoader = &H9
        GetCurrentProgram = &HC
        ''' <summary>Write Flash Sector: password, address, sector, then the data.</summary>
        WriteFlash = &HD
        GetSectorSize = &HE
        ''' <summary>Hardware version and, with flag &amp;H40, the serial number.</summary>
        GetModuleInfo = &H10
        ReadTagSingle = &H21
        ReadTagMultiple = &H22
        WriteTagEPC = &H23
        WriteTagData = &H24
        LockTag = &H25
        KillTag = &H26
        ReadTagData = &H28
        ''' <summary>Sent with no data: the read and write indices of the tag buffer.</summary>
        GetTagBufferNumTags = &H29
        ''' <summary>Same opcode, sent with metadata flags and read option: the tag records.</summary>
        GetTagBufferMetaData = &H29
        ClearTagBuffer = &H2A
        GetAntennaPort = &H61
        GetReadTxPower = &H62
        GetTagProtocol = &H63
        GetWriteTxPower = &H64
        GetFrequencyHopTable = &H65
        GetUserGPIOInputs = &H66
        GetCurrentRegion = &H67
        GetPowerMode = &H68
        GetUserMode = &H69
        GetReaderConfiguration = &H6A
        GetProtocolConfiguration = &H6B
        GetReaderStatistics = &H6C
        GetAvailableReadProtocols = &H70
        GetAvailableRegions = &H71
        GetCurrentTemperature = &H72
        SetAntennaPort = &H91
        SetReadTxPower = &H92
        SetTagProtocol = &H93
        SetWriteTxPower = &H94
        HopMultipleFrequency = &H95
        SetUserGPOutputs = &H96
        SetCurrentRegion = &H97
        SetPowerMode = &H98
        SetUserMode = &H99
        SetReaderConfiguration = &H9A
        SetProtocolConfiguration = &H9B
    End Enum

    ''' <summary>
    ''' The Get Current Program reply byte: its low two bits are 1 in the bootloader, 2 in the
    ''' application.
    ''' </summary>
    Public Enum ProgramCodes As Byte
        Bootloader_M5e = &H11
        Application_M5e = &H12
    End Enum

    Public Enum RegionCodes As Byte
        NA = 1
        EU = 2
        KR = 3
        [IN] = 4
        JP = 5
        PRC = 6
        EU2 = 7
        EU3 = 8
        KR2 = 9
        PRC2 = 10
        AU = 11
        NZ = 12
        OPEN = &HFF
    End Enum

    Public Enum FlashMemorySector As Byte
        Application = 2
        UserMemory = 3
    End Enum

    ''' <summary>
    ''' The link rates a reader takes. Integer-based, because SetBaudRate tests an Integer against
    ''' it with [Enum].IsDefined.
    ''' </summary>
    Public Enum BaudRateValue As Integer
        B9600 = 9600
        B19200 = 19200
        B38400 = 38400
        B57600 = 57600
        B115200 = 115200
        B230400 = 230400
        B460800 = 460800
        B921600 = 921600
    End Enum

    Public Enum CommandFlags As Byte
        ''' <summary>Search flag: an embedded command follows the search.</summary>
        EmbeddedCommand = &H4
        ''' <summary>Singulation option: a 2-byte metadata flags word follows.</summary>
        MetaDataEnabled = &H10
    End Enum

    ''' <summary>
    ''' Which metadata each tag record carries, in this order after the flags.
    ''' </summary>
    <Flags()> _
    Public Enum MetaDataFlags As UShort
        NONE = 0
        ReadCount = &H1
        RSSI = &H2
        AntennaID = &H4
        Frequency = &H8
        TimeStamp = &H10
        PHASE = &H20
        PROTOCOL = &H40
        TagData = &H80
    End Enum

    Public Enum AntennaSelection As UShort
        CONFIGURED_ANTENNA = 0
    End Enum

    Public Enum Antennas As Byte
        Antenna1 = 1
        Antenna2 = 2
    End Enum

    Public Enum ReaderConfigCode As Byte
        Extended_EPC = 2
        RSSI_In_dBm = 9
    End Enum

    Public Enum ProtocolValue As Byte
        Gen2 = 5
    End Enum

    Public Enum ApplicationProtocol As UShort
        Gen2 = 5
    End Enum

    Public Enum GPOutput As Byte
        Output1 = 1
        Output2 = 2
    End Enum

    Public Enum PowerMode As Byte
        Full = 0
        MinSave = 1
        MedSave = 2
        MaxSave = 3
        Sleep = 4
    End Enum

    Public Enum UserMode As Byte
        Unsupported = 0
    End Enum

    Public Enum StatisticsFlag As Byte
        RFOnTime = 1
        NoiseFloor = 2
        NoiseFloorTxOn = 8
    End Enum

    ''' <summary>
    ''' The option byte of a tag command: what the select compares with, plus option bits.
    ''' </summary>
    Public Enum SelectContents As Byte
        Disabled = 0
        EPCID = 1
        TID = 2
        User = 3
        ''' <summary>Addressed select on the EPC bank: bit pointer, bit length and mask.</summary>
        EPC = 4
        ''' <summary>No select; an access password is used.</summary>
        AccessPassword = 5
        ''' <summary>Option bit: the select matches tags that do not fit the mask.</summary>
        Invert = &H8
        ''' <summary>Option bit: the bit length takes two bytes.</summary>
        ExtendedLength = &H20
    End Enum

    ''' <summary>
    ''' Which tags a tag command addresses: the option byte and the filter data that follows it.
    ''' </summary>
    Public Class SelectFilter

        Private ReadOnly mContents As SelectContents
        Private ReadOnly mInvert As Boolean
        Private ReadOnly mExtendedLength As Boolean
        Private ReadOnly mBitPointer As UInteger
        Private ReadOnly mBitLength As UShort
        Private ReadOnly mMask As Byte()

        ''' <summary>
        ''' The mask is sent as given; BitLength should cover it. A length above 255 bits always
        ''' takes two bytes.
        ''' </summary>
        Public Sub New(Contents As SelectContents, Invert As Boolean, ExtendedLength As Boolean, BitPointer As UInteger, BitLength As UShort, Mask As Byte())
            mContents = Contents
            mInvert = Invert
            mExtendedLength = ExtendedLength OrElse BitLength > 255
            mBitPointer = BitPointer
            mBitLength = BitLength
            mMask = Mask
        End Sub

        Public ReadOnly Property SelectOptions As SelectContents
            Get
                Dim Options As SelectContents = mContents
                If mInvert Then Options = Options Or SelectContents.Invert
                If mExtendedLength Then Options = Options Or SelectContents.ExtendedLength
                Return Options
            End Get
        End Property

        Public ReadOnly Property HasFrameData As Boolean
            Get
                Return mContents <> SelectContents.Disabled AndAlso mContents <> SelectContents.AccessPassword
            End Get
        End Property

        ''' <summary>
        ''' Bit pointer (4 bytes), bit length (1 byte, or 2 with ExtendedLength), then the mask.
        ''' </summary>
        Public Function GetDataForFrame() As Byte()
            Dim Writer As New ByteWriter
            Writer.Write(mBitPointer)
            If mExtendedLength Then Writer.Write(mBitLength) Else Writer.Write(CByte(mBitLength))
            Writer.Write(mMask)
            Return Writer.Data
        End Function

    End Class

    ''' <summary>
    ''' A transmit and receive antenna pair.
    ''' </summary>
    Public Class LogicalAntenna

        Public ReadOnly TxAntenna As Byte
        Public ReadOnly RxAntenna As Byte

        Public Sub New(Tx As Byte, Rx As Byte)
            TxAntenna = Tx
            RxAntenna = Rx
        End Sub

    End Class

    ''' <summary>
    ''' The bootloader version record, filled by MercuryComm.GetBootLoaderVersion.
    ''' </summary>
    Public Class ReaderInformation
        Public Property BootloaderVersion As String
        Public Property HardwareVersion As UInteger
        Public Property ApplicationFWDate As Date
        Public Property ApplicationFWVersion As String
        Public Property SupportedProtocols As UInteger
    End Class

End Namespace
