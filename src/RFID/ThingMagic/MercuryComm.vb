' Drives an RFID reader module over a serial, byte-stream or network link by building command
' frames, sending them through the protocol object and decoding the reply frames into values.
' Every command method follows the same shape: create a frame for an opcode, append a payload with
' ByteWriter, call TxCmdRxRsp, then check the reply status and, where data is expected, the reply
' length before reading it with ByteReader. Connecting runs a fixed start-up sequence that moves
' the reader into its bootloader, records the bootloader and firmware details, boots the firmware
' image and caches the region list and serial number. TxCmd and RxRsp update shared state on every
' exchange: the connection flag and the last reply status. Any command that reaches the send and
' receive helpers needs an open link, because those helpers throw InvalidOperationException
' otherwise.
Imports RenleTro.Communications.SerialPortIO
Imports RenleTro.Utility
Imports RenleTro.RFID
Imports RenleTro.RFID.ThingMagic.C1G2
Imports RenleTro.RFID.EPCglobal
Imports RenleTro.RFID.EPCglobal.TDS
Imports System.Text
Imports RenleTro.Logger

Namespace RFID.ThingMagic
    ''' <summary>
    ''' Wraps one protocol object and keeps the port settings, the cached reader details and the
    ''' outcome of the last exchange. Instances are meant to be connected once and released with
    ''' Dispose, which disposes the protocol object.
    ''' </summary>
    Public Class MercuryComm
        Implements IDisposable
        ''' <summary>
        ''' Default reply wait for TxCmdRxRsp and most commands. Commands with known long or short
        ''' run times pass their own value instead: 500 ms for the quick start-up queries, 3000 ms
        ''' for a flash write, 30000 ms for a sector erase, and the tag search time plus 1000 ms for
        ''' tag operations.
        ''' </summary>
        Const kDefaultResponseTimeout_ms As Integer = 2500
        ' Common USB-RS232 adapter used in Mercury Reader applications
        Public Const FTDIUSB_PID As UInteger = &H403A629UI

        ' Mercury Communications protocol object
        Protected mProtocol As MercuryProtocol

        ' User specified connection (port name and baud rate)
        Protected mPortName As String
        ''' <summary>
        ''' The port settings are only stored in these fields. Connect hands them to the protocol
        ''' object when it opens the port, so changing a property while connected has no effect
        ''' until the next connect. Connect with a byte stream overwrites mBaudRate with that
        ''' stream's rate.
        ''' </summary>
        Protected mBaudRate As Integer
        Protected mParity As System.IO.Ports.Parity
        Protected mStopBits As IO.Ports.StopBits
        Protected mDataBits As Integer
        Protected mHandShake As IO.Ports.Handshake

        ' Currently running program (application or bootloader)
        Protected mCurrentRunningProgram As ProgramCodes

        Protected mAddress As Byte

        ''' <summary>
        ''' TxCmd clears this flag after a failed send, and RxRsp sets it after each reply and
        ''' clears it after a reply timeout. IsConnected therefore turns False after one missed
        ''' reply and True again after the next good one.
        ''' </summary>
        Protected mConnectionStatus As Boolean

        ' ReaderInformation variable
        Protected mReaderInformation As ReaderInformation

        ' Reader serial number variable
        Protected mReaderSerialNumber As String

        ''' <summary>
        ''' Filled during connect by GetAvailableRegions, one entry per byte of the reply. It stays
        ''' Nothing until a connect has run, and it is an empty list if that query failed.
        ''' </summary>
        Protected mAvailableRegions As List(Of RegionCodes)

        ''' <summary>
        ''' Set by RxRsp. It is UnknownError before any reply, and again after a timeout or a reply
        ''' that could not be parsed into a frame.
        ''' </summary>
        Protected mLastStatus As StatusCode
        ''' <summary>
        ''' The 2-byte status of a reply. Nested here so it does not collide with the FTDI
        ''' StatusCode where both namespaces are imported.
        ''' </summary>
        Public Enum StatusCode As UShort
            Success = &H0
            WrongNumberOfData = &H100
            InvalidOpcode = &H101
            InvalidParameterValue = &H105
            ''' <summary>
            ''' ReadTagMultiple and the two read-with-data methods count this status as a successful
            ''' search, so "no tags" is a normal result there rather than a failure.
            ''' </summary>
            ReadTagNoTagsFound = &H400
            InvalidAddress = &H409
            InvalidKillPassword = &H40C
            UnknownError = &H7F00
        End Enum
        Protected mLastErrorCode As Byte

        '*************************************************
        '* Read Only Properties whose value is derived from GetReaderInfo
        Public ReadOnly Property ReaderSerialNumber As String
            Get
                Return mReaderSerialNumber
            End Get
        End Property
        ''' <summary>
        ''' Nothing until GetBootLoaderVersion has decoded a full reply. The string properties below
        ''' then return an empty string, and the power limits fall back to fixed defaults.
        ''' </summary>
        Public ReadOnly Property ReaderInfo As ReaderInformation
            Get
                Return mReaderInformation
            End Get
        End Property
        ''' <summary>
        ''' Each property guards against missing reader details so that callers can read them before
        ''' or after a failed connect without a null check.
        ''' </summary>
        Public ReadOnly Property BootLoaderVersion As String
            Get
                If mReaderInformation Is Nothing Then
                    Return ""
                Else
                    Return mReaderInformation.BootloaderVersion
                End If
            End Get
        End Property
        Public ReadOnly Property HardwareVersion As String
            Get
                If mReaderInformation Is Nothing Then
                    Return ""
                Else
                    ' Formats the 32-bit code as eight upper-case hex digits with leading zeros.
                    ' For example, 255 becomes "000000FF".
                    Return mReaderInformation.HardwareVersion.ToString("X8")
                End If
            End Get
        End Property
        Public ReadOnly Property ApplicationFWDate As String
            Get
                If mReaderInformation Is Nothing Then
                    Return ""
                Else
                    ' The date was parsed from eight hex digits in GetBootLoaderVersion and is
                    ' shown here as year, abbreviated month name and day.
                    Return mReaderInformation.ApplicationFWDate.ToString("yyyy MMM dd")
                End If
            End Get
        End Property
        Public ReadOnly Property ApplicationFWVersion As String
            Get
                If mReaderInformation Is Nothing Then
                    Return ""
                Else
                    Return mReaderInformation.ApplicationFWVersion
                End If
            End Get
        End Property
        Public ReadOnly Property SupportedProtocols As String
            Get
                If mReaderInformation Is Nothing Then
                    Return ""
                Else
                    Return mReaderInformation.SupportedProtocols.ToString("X8")
                End If
            End Get
        End Property
        ''' <summary>
        ''' Lower transmit power limit in dBm. It is chosen from the hardware version code read at
        ''' connect: the first group of codes gives 5, the second gives 10, the third gives 0 and
        ''' any other code gives 10. Before the reader details are known it returns 5. Callers that
        ''' set power in centi-dBm must multiply by 100.
        ''' </summary>
        Public ReadOnly Property MinTxPower_dBm As Double
            Get
                If mReaderInformation Is Nothing Then
                    Return 5
                Else
                    Select Case mReaderInformation.HardwareVersion
                        Case &H1, &H2, &H3, &H3020000 'Sos 700/ Sos900 +
                            ' As far as MinTransmit power goes M5e and M5i series have the same min power
                            Return 5 'Enforce On chip HW Limit
                        Case &H1000001, &H1000003
                            ' As far as MinTransmit power goes M5e and M5i series have the same min power
                            Return 10 'Enforce On chip HW Limit
                        Case &H20000001, &H30000002
                            Return 0
                        Case Else
                            Return 10
                    End Select
                End If
            End Get
        End Property
        ''' <summary>
        ''' Upper transmit power limit in dBm, matched on the same hardware codes as MinTxPower_dBm.
        ''' It gives 30, 23, 30 or 27 for the listed codes and 23 for any other code. Without reader
        ''' details it returns 30.
        ''' </summary>
        Public ReadOnly Property MaxTxPower_dBm As Double
            Get
                If mReaderInformation Is Nothing Then
                    Return 30
                Else
                    Select Case mReaderInformation.HardwareVersion
                        Case &H1, &H2, &H3, &H3020000
                            Return 30
                        Case &H1000003
                            'Limited By my Regulatory circuit
                            Return 23
                        Case &H20000001
                            'MERC-7899
                            Return 30
                        Case &H30000002
                            'Limited By my Regulatory circuit
                            Return 27
                        Case Else
                            Return 23 'Min (MaxTransmitPower,MaxRegulatory Power)
                    End Select
                End If
            End Get
        End Property
        ''' <summary>
        ''' Answers False until a connect has read the reader details. After that, it checks the
        ''' region against the list cached at connect time rather than querying the reader again.
        ''' </summary>
        Public Function IsValidOperatingRegion(OpReg As RegionCodes) As Boolean
            If mReaderInformation Is Nothing Then Return False
            Return mAvailableRegions.Contains(OpReg)
        End Function
        ''' <summary>
        ''' Leaves a valid region unchanged. Otherwise it replaces the ByRef value with the first
        ''' region the reader reported and returns True. It relies on the cached region list holding
        ''' at least one entry. It returns False, without touching OpReg, before the reader details
        ''' are known.
        ''' </summary>
        Public Function GetValidRegion(ByRef OpReg As RegionCodes) As Boolean
            If mReaderInformation Is Nothing Then Return False
            If Not IsValidOperatingRegion(OpReg) Then
                OpReg = mAvailableRegions(0)
            End If
            Return True
        End Function
        ''' <summary>
        ''' The raw 2-byte status of the last reply, or the UnknownError value after a timeout.
        ''' </summary>
        Public ReadOnly Property LastStatusCode As UShort
            Get
                Return mLastStatus
            End Get
        End Property
        ''' <summary>
        ''' The enum member name of the last status. A status that has no member in StatusCode comes
        ''' out as its number in text form, following Enum.ToString.
        ''' </summary>
        Public ReadOnly Property LastStatusMessage As String
            Get
                Return mLastStatus.ToString
            End Get
        End Property
        '*************************************************
        Public Property PortName As String
            Get
                Return mPortName
            End Get
            Set(value As String)
                mPortName = value
            End Set
        End Property
        Public Property BaudRate As Integer
            Get
                Return mBaudRate
            End Get
            Set(value As Integer)
                mBaudRate = value
            End Set
        End Property
        Public Property Parity As IO.Ports.Parity
            Get
                Return mParity
            End Get
            Set(value As IO.Ports.Parity)
                mParity = value
            End Set
        End Property
        Public Property DataBits As Integer
            Get
                Return mDataBits
            End Get
            Set(value As Integer)
                mDataBits = value
            End Set
        End Property
        Public Property StopBits As IO.Ports.StopBits
            Get
                Return mStopBits
            End Get
            Set(value As IO.Ports.StopBits)
                mStopBits = value
            End Set
        End Property
        ''' <summary>
        ''' All three conditions must hold: a protocol object exists, its link is open, and the last
        ''' exchange did not fail. A reader that stops answering therefore reports False even while
        ''' the port is still open.
        ''' </summary>
        Public ReadOnly Property IsConnected As Boolean
            Get
                ' Returns connection status 
                Return ((Not mProtocol Is Nothing) AndAlso mProtocol.IsConnected AndAlso mConnectionStatus)
            End Get
        End Property

        ''' <summary>
        ''' Defaults are 9600 baud, 8 data bits, no parity, one stop bit and no handshake. The
        ''' running program is assumed to be the bootloader until the reader is asked at connect.
        ''' </summary>
        Public Sub New()
            ' Initialize reader connection class
            mProtocol = New MercuryProtocol()
            mCurrentRunningProgram = ProgramCodes.Bootloader_M5e 'Default to Bootloader
            mConnectionStatus = False
            mBaudRate = 9600
            mParity = IO.Ports.Parity.None
            mDataBits = 8
            mStopBits = IO.Ports.StopBits.One
            mHandShake = IO.Ports.Handshake.None
        End Sub
        ''' <summary>
        ''' Only stores the settings. Nothing is sent to the reader or the open port until one of
        ''' the Connect overloads runs.
        ''' </summary>
        Public Sub Config(BaudRate As Integer, Parity As IO.Ports.Parity, DataBits As Integer, StopBits As IO.Ports.StopBits, HandShaking As IO.Ports.Handshake)
            mBaudRate = BaudRate
            mParity = Parity
            mDataBits = DataBits
            mStopBits = StopBits
            mHandShake = HandShaking
        End Sub
        ''' <summary>
        ''' Start-up sequence run after every kind of link is opened. It asks which program is
        ''' running. If that fails, it closes the link and reports failure. If the application is
        ''' running, it lowers the baud rate to 230400 when the stored rate is higher and starts the
        ''' bootloader. From bootloader state it reads the version block, boots the firmware image,
        ''' restores the stored baud rate, and caches the regions and serial number. It returns
        ''' mConnectionStatus as left by the last exchange.
        ''' </summary>
        Private Function OpenMercuryConnection() As Boolean
            Dim BaudRateChanged As Boolean
            ' Connects to reader
            If mProtocol.IsConnected Then
                ' Get current running program 
                System.Threading.Thread.Sleep(100)

                '**************************************************
                ' The following will perform a baud rate change if
                ' required to switch between bootloader and application
                ' since MVP Remote Controls use 9600 for bootloader
                ' and application they do not bother setting the baud
                ' rate in the Connection String or passed in value
                '**************************************************
                mConnectionStatus = GetCurrentProgram(mCurrentRunningProgram)
                ' The pause before this query gives the freshly opened link time to settle. A
                ' failed query here is the only point where the sequence gives up and closes the
                ' link.
                If mConnectionStatus Then
                    BaudRateChanged = False
                    ' If program is in application
                    If mCurrentRunningProgram = ProgramCodes.Application_M5e Then
                        ' Rates above 230400 are stepped down before the bootloader starts, and
                        ' BaudRateChanged records this so the stored rate can be restored after
                        ' BootFirmware. When the reader is already in the bootloader, the rate is
                        ' never touched.
                        If mBaudRate > 230400 Then
                            ' Set Baud rate to max OTA upgrade baud rate
                            BaudRateChanged = True
                            SetBaudRate(230400) 'Transition to OtaBaudRate
                        End If

                        ' Starts bootloader but not applicaiton
                        StartBootloader()
                    End If
                Else
                    ' The link is closed only on this path. A closed port makes every later
                    ' command throw, so stopping here keeps the rest of the sequence from running.
                    mProtocol.Disconnect()
                    Return mConnectionStatus 'Considered Failed
                End If
            Else
                ' The protocol object did not open the link, so no command is sent at all.
                mConnectionStatus = False
                Return mConnectionStatus
            End If
            ' Must run before anything reads ReaderInfo or the power limits, because it is the
            ' only method that creates mReaderInformation.
            GetBootLoaderVersion()
            BootFirmware()
            ' SetBaudRate only switches the host port after the reader acknowledges the change. If
            ' the restore is refused, both sides stay at 230400.
            If BaudRateChanged Then SetBaudRate(mBaudRate) ' Set baud to old baud rate
            ' The region list and the serial number are fetched after the firmware boot, so they
            ' come from the booted image rather than the bootloader.
            GetAvailableRegions(mAvailableRegions)
            GetSerialNumber(mReaderSerialNumber)
            ' This is the flag from the final exchange (the serial number query), not from the
            ' program query, so any later timeout in the sequence makes it False.
            Return mConnectionStatus
        End Function
        ''' <summary>
        ''' The baud rate is copied from the stream before the sequence runs, so the check against
        ''' 230400 and the restore after booting use the stream's own rate.
        ''' </summary>
        Public Sub Connect(ByteStreamObject As RenleTro.Communications.ByteStreamIO)
            mBaudRate = ByteStreamObject.BaudRate
            mProtocol.Connect(ByteStreamObject)
            OpenMercuryConnection()
        End Sub

        ''' <summary>
        ''' The stored mBaudRate is left as it is, so the baud rate step in the start-up sequence
        ''' compares against whatever was configured last (9600 by default).
        ''' </summary>
        Public Sub ConnectEthernet(IPAddress As String, Port As Integer)
            mProtocol.ConnectEthernet(IPAddress, Port)
            OpenMercuryConnection()
        End Sub
        Public Sub Connect()
            ' Sets up serial port connection using port name and baud rate
            ' Reads reader current status
            ' mCurrentRunningProgram is set to ProgramApplication or ProgramBootloader based on the 
            '  reader current status.
            ' Sets mConnectionStatus to True if connection is established
            ' Application and Bootloader connection operations are mutually exclusive

            If IsConnected Then Throw New InvalidOperationException("Connection is already established.")

            ' Opens the serial port with the stored settings and then runs the shared start-up
            ' sequence. The overloads below only update fields and then call this method.
            mProtocol.ConnectSerial(mPortName, mBaudRate, mParity, mDataBits, mStopBits)
            OpenMercuryConnection()
        End Sub
        Public Sub Connect(PortName As String)
            mPortName = PortName
            Connect()
        End Sub
        Public Sub Connect(PortName As String, BaudRate As Integer)
            mPortName = PortName
            mBaudRate = BaudRate
            Connect()
        End Sub

        ''' <summary>
        ''' Config stores all settings first, then the port name overload opens the link, so every
        ''' setting takes effect in this single connect.
        ''' </summary>
        Public Sub Connect(PortName As String, BaudRate As Integer, Parity As IO.Ports.Parity, DataBits As Integer, StopBits As IO.Ports.StopBits, HandShaking As IO.Ports.Handshake)
            Config(BaudRate, Parity, DataBits, StopBits, HandShaking)
            Connect(PortName)
        End Sub
        ''' <summary>
        ''' Closes the link and disposes the protocol object. Any exception from either call is
        ''' swallowed, so Disconnect never throws, even when called on a link that was never opened.
        ''' </summary>
        Public Sub Disconnect()
            Try
                mProtocol.Disconnect()
                mProtocol.Dispose()
            Catch ex As Exception
            End Try
        End Sub
        ''' <summary>
        ''' Reads NumWords 16-bit words from a flash sector. The payload is the 4-byte start
        ''' address, the sector byte and the word count. The reply must hold exactly two bytes per
        ''' word: for NumWords = 4 it must be 8 bytes, which decode to 4 words. On any mismatch Data
        ''' is left unchanged and False is returned.
        ''' </summary>
        Public Function ReadFlash(Sector As FlashMemorySector, StartAddress As UInteger, NumWords As Byte, ByRef Data() As UShort) As Boolean
            ' Returns True if successful
            ' Reads Flash specified by sector and word count (2 bytes)
            ' Returns an array of data words
            Dim Cmd As MercuryCmdFrame
            Dim Rsp As MercuryRspFrame
            Dim RetVal As Boolean

            RetVal = False

            Cmd = New MercuryCmdFrame(CommandOpcode.ReadFlash)
            Rsp = Nothing
            Dim lWriter As New ByteWriter(False)
            lWriter.Write(StartAddress)
            lWriter.Write(CType(Sector, Byte))
            lWriter.Write(NumWords)

            Cmd.SetData(lWriter.Data)

            If TxCmdRxRsp(Cmd, Rsp, kDefaultResponseTimeout_ms) Then
                If Not Rsp.Data Is Nothing Then
                    ' NumWords * 2 is computed as Integer because the literal 2 is Integer, so 255
                    ' words gives 510 without overflowing Byte.
                    If Rsp.Data.Length = (NumWords * 2) Then
                        Dim lReader As New ByteReader(Rsp.Data)
                        Data = lReader.ReadUInt16Array(NumWords)
                        RetVal = True
                    End If
                End If
            End If
            Return RetVal
        End Function
        ''' <summary>
        ''' Sends the version query with a 500 ms wait and decodes a 20-byte reply as five 32-bit
        ''' fields, in order: bootloader version, hardware code, firmware date, firmware version and
        ''' supported-protocol bits. Any reply of another length leaves the previous reader details
        ''' in place and returns False.
        ''' </summary>
        Public Function GetBootLoaderVersion() As Boolean
            Dim RetVal As Boolean
            Dim Reader As ByteReader
            Dim Cmd As MercuryCmdFrame
            Dim Rsp As MercuryRspFrame
            ' Returns True if successful
            ' Reads Bootloader Firmware version

            RetVal = False
            Cmd = New MercuryCmdFrame(CommandOpcode.GetBootLoaderVersion)
            Rsp = Nothing
            If TxCmdRxRsp(Cmd, Rsp, 500) Then
                If Not Rsp.Data Is Nothing Then
                    If Rsp.Data.Length = 20 Then
                        Reader = New ByteReader(Rsp.Data)
                        ' A new object is created only once the length check passed, so a short
                        ' reply never leaves half-filled reader details behind.
                        mReaderInformation = New ReaderInformation
                        'Example 7.2.1.8 is 0x00070201_08000000_60806802_E07400C5_00000000

                        mReaderInformation.BootloaderVersion = Reader.ReadUInt32.ToString("X8").Insert(6, ".").Insert(4, ".").Insert(2, ".")

                        mReaderInformation.HardwareVersion = Reader.ReadUInt32
                        ' The date word is printed as eight hex digits and split 4/2/2 with
                        ' slashes, inserting the later slash first so the earlier index still
                        ' points at the right place. DateTime.Parse then reads the text, and it
                        ' throws if the digits do not form a valid date.
                        mReaderInformation.ApplicationFWDate = DateTime.Parse(Reader.ReadUInt32.ToString("X8").Insert(6, "/").Insert(4, "/"))
                        mReaderInformation.ApplicationFWVersion = Reader.ReadUInt32.ToString("X8").Insert(6, ".").Insert(4, ".").Insert(2, ".")
                        mReaderInformation.SupportedProtocols = Reader.ReadUInt32

                        RetVal = True
                    End If
                End If
            End If
            Return RetVal
        End Function
        ''' <summary>
        ''' Asks the reader to start its firmware image. Success is judged only by the reply status,
        ''' and no data is read from the reply.
        ''' </summary>
        Public Function BootFirmware() As Boolean
            Dim Cmd As MercuryCmdFrame
            Dim Rsp As MercuryRspFrame
            Dim RetVal As Boolean

            RetVal = False
            Cmd = New MercuryCmdFrame(CommandOpcode.BootFirmwareImage)
            Rsp = Nothing

            If TxCmdRxRsp(Cmd, Rsp, kDefaultResponseTimeout_ms) Then
                'Sends Response containing the Current Status Code (0 means Successful)
                RetVal = (Rsp.Status = StatusCode.Success)
            End If
            Return RetVal
        End Function
        ''' <summary>
        ''' Changes the link speed on both ends. The requested rate must be a member of
        ''' BaudRateValue, or ArgumentException is thrown before anything is sent. The reader
        ''' acknowledges at the old rate, and only a Success status switches the host port. A failed
        ''' or missing reply leaves both ends at the old speed and returns False.
        ''' </summary>
        Public Function SetBaudRate(BaudRate As Integer) As Boolean
            ' Returns True if successful
            ' CMD: 0x06 SetBaudRate

            Dim Cmd As MercuryCmdFrame
            Dim Rsp As MercuryRspFrame
            Dim RetVal As Boolean

            ' BaudRate must be valid            
            If Not [Enum].IsDefined(GetType(BaudRateValue), BaudRate) Then
                Throw New ArgumentException("Provided BaudRate is an unsupported value", "BaudRate")
            End If

            ' Initialize RetVals
            Rsp = Nothing
            Cmd = New MercuryCmdFrame(CommandOpcode.SetBaudRate)

            Dim lWriter As New ByteWriter(False)
            lWriter.Write(BaudRate)
            Cmd.SetData(lWriter.Data)

            If TxCmdRxRsp(Cmd, Rsp, kDefaultResponseTimeout_ms) Then
                ' Writes new baud rate to the serial port
                RetVal = (Rsp.Status = StatusCode.Success)

                ' The host port switches only after the acknowledgement. Switching earlier would
                ' make the reply unreadable, because the reader sends it at the old rate.
                If RetVal Then
                    ' Reset BaudRate
                    mProtocol.SetBaudRate(BaudRate)
                End If
            End If
            Return RetVal
        End Function
        ''' <summary>
        ''' Asks the reader to check the CRC of its stored image. Only the reply status is used.
        ''' </summary>
        Public Function VerifyImageCRC() As Boolean
            ' Returns True if successful
            Dim Cmd As MercuryCmdFrame
            Dim Rsp As MercuryRspFrame
            Dim RetVal As Boolean

            RetVal = False
            Cmd = New MercuryCmdFrame(CommandOpcode.VerifyImageCRC)
            Rsp = Nothing
            If TxCmdRxRsp(Cmd, Rsp, kDefaultResponseTimeout_ms) Then
                RetVal = (Rsp.Status = StatusCode.Success)
            End If
            Return RetVal
        End Function
        ''' <summary>
        ''' Used during connect to leave the application. When the reader accepts, later commands in
        ''' the start-up sequence talk to the bootloader.
        ''' </summary>
        Public Function StartBootloader() As Boolean
            ' This Command starts Bootloader Application

            Dim Cmd As MercuryCmdFrame
            Dim Rsp As MercuryRspFrame
            Dim RetVal As Boolean

            RetVal = False
            Cmd = New MercuryCmdFrame(CommandOpcode.StartBootLoader)
            Rsp = Nothing
            If TxCmdRxRsp(Cmd, Rsp, kDefaultResponseTimeout_ms) Then
                RetVal = (Rsp.Status = StatusCode.Success)
            End If
            Return RetVal
        End Function
        ''' <summary>
        ''' Uses a short 500 ms wait because it is the first query after a link opens. ProgCode is
        ''' set only from a 1-byte reply, but the return value still follows the status, so a
        ''' Success reply of another length returns True with ProgCode unchanged.
        ''' </summary>
        Public Function GetCurrentProgram(ByRef ProgCode As ProgramCodes) As Boolean
            ' Returns True if successful
            ' Sets the passes ByRef ProgCode as follows:
            '           ProgCode=ProgramApplication if application is running
            '       ProgCode=ProgramBootloader if bootloader application is running

            Dim Cmd As MercuryCmdFrame
            Dim Rsp As MercuryRspFrame
            Dim RetVal As Boolean

            RetVal = False
            Cmd = New MercuryCmdFrame(CommandOpcode.GetCurrentProgram)
            Rsp = Nothing
            If TxCmdRxRsp(Cmd, Rsp, 500) Then
                ' The single data byte is taken as the program code. OpenMercuryConnection
                ' compares it with the application code to decide whether to start the bootloader.
                If Not Rsp Is Nothing AndAlso Rsp.Data.Length = 1 Then ProgCode = Rsp.Data(0)
                RetVal = (Rsp.Status = StatusCode.Success)
            End If
            Return RetVal
        End Function
        ''' <summary>
        ''' Erases a whole sector after checking that it is one of the two writable sectors. The
        ''' payload is the 4-byte password followed by the sector byte. The 30000 ms wait allows for
        ''' the erase time before the reader replies.
        ''' </summary>
        Public Function EraseFlashSector(Password As UInteger, Sector As FlashMemorySector) As Boolean
            'Response
            Dim Cmd As MercuryCmdFrame
            Dim Rsp As MercuryRspFrame
            Dim RetVal As Boolean

            RetVal = False
            Cmd = New MercuryCmdFrame(CommandOpcode.EraseFlashSector)
            Rsp = Nothing

            ' Only the application and user memory sectors are accepted, and any other sector
            ' throws before a frame is built or sent. The write and modify methods share this same
            ' check.
            If Sector <> FlashMemorySector.Application AndAlso _
                    Sector <> FlashMemorySector.UserMemory Then
                Throw New ArgumentException("Only Application and UserMemory sectors may be written to", "Sector")
            End If

            Dim lWriter As New ByteWriter(False)
            lWriter.Write(Password)
            lWriter.Write(CType(Sector, Byte))
            Cmd.SetData(lWriter.Data)
            If TxCmdRxRsp(Cmd, Rsp, 30000) Then
                RetVal = (Rsp.Status = StatusCode.Success)
            End If
            Return RetVal
        End Function
        ''' <summary>
        ''' Sends raw bytes to a writable sector. The payload comes from FlashWriteData and is the
        ''' same as the one ModifyFlashSector sends. Only the reply wait differs: 3000 ms here, the
        ''' default wait there.
        ''' </summary>
        Public Function WriteFlashSector(Password As UInteger, StartAddress As UInteger, Sector As FlashMemorySector, Data() As Byte) As Boolean
            ' Writes data to flash memory sector
            ' RetVal returns True if communication is successful
            ' and writing in flash memory is successful

            Dim Cmd As MercuryCmdFrame
            Dim Rsp As MercuryRspFrame
            Dim RetVal As Boolean
            RetVal = False
            Cmd = New MercuryCmdFrame(CommandOpcode.WriteFlash)
            Rsp = Nothing
            If Sector <> FlashMemorySector.Application AndAlso _
                    Sector <> FlashMemorySector.UserMemory Then
                Throw New ArgumentException("Only Application and UserMemory sectors may be written to", "Sector")
            End If
            Cmd.SetData(FlashWriteData(Password, StartAddress, Sector, Data))
            If TxCmdRxRsp(Cmd, Rsp, 3000) Then
                RetVal = (Rsp.Status = StatusCode.Success)
            End If
            Return RetVal
        End Function
        ''' <summary>
        ''' Asks for the size of one sector. SectorSize is reset to Nothing first, so it has a value
        ''' only when a 4-byte reply arrived. A Success status with a reply of another length still
        ''' returns True, with SectorSize left empty.
        ''' </summary>
        Public Function GetSectorSize(Sector As FlashMemorySector, ByRef SectorSize As Nullable(Of UInteger)) As Boolean
            ' Reads max flash memory sector size
            Dim Cmd As MercuryCmdFrame
            Dim Rsp As MercuryRspFrame
            Dim RetVal As Boolean

            RetVal = False
            Cmd = New MercuryCmdFrame(CommandOpcode.GetSectorSize)
            Rsp = Nothing
            SectorSize = Nothing

            Dim lWriter As New ByteWriter(False)
            lWriter.Write(CType(Sector, Byte))
            Cmd.SetData(lWriter.Data)
            If TxCmdRxRsp(Cmd, Rsp, kDefaultResponseTimeout_ms) Then
                If Not Rsp Is Nothing AndAlso Rsp.Data.Length = 4 Then
                    Dim lReader As New ByteReader(Rsp.Data)
                    SectorSize = lReader.ReadUInt32
                End If
                RetVal = (Rsp.Status = StatusCode.Success)
            End If
            Return RetVal
        End Function
        ''' <summary>
        ''' The WriteFlash payload: 4-byte password, 4-byte start address, sector byte, then the raw data.
        ''' </summary>
        Private Function FlashWriteData(Password As UInteger, StartAddress As UInteger, Sector As FlashMemorySector, Data() As Byte) As Byte()
            ' The field order (password, address, sector, data) is shared by WriteFlashSector and
            ' ModifyFlashSector, so both send identical frames for the same arguments.
            Dim lWriter As New ByteWriter(False)
            lWriter.Write(Password)
            lWriter.Write(StartAddress)
            lWriter.Write(CType(Sector, Byte))
            lWriter.Write(Data)
            Return lWriter.Data
        End Function
        ''' <summary>
        ''' Sends exactly the same WriteFlash frame as WriteFlashSector, with the default reply wait
        ''' in place of 3000 ms.
        ''' </summary>
        Public Function ModifyFlashSector(Password As UInteger, StartAddress As UInteger, Sector As FlashMemorySector, Data() As Byte) As Boolean
            'Use the WriteFlash Command to replace To modify
            ' Returns True if successful
            Dim Cmd As MercuryCmdFrame
            Dim Rsp As MercuryRspFrame
            Dim RetVal As Boolean

            RetVal = False
            Cmd = New MercuryCmdFrame(CommandOpcode.WriteFlash)
            Rsp = Nothing
            If Sector <> FlashMemorySector.Application AndAlso _
                    Sector <> FlashMemorySector.UserMemory Then
                Throw New ArgumentException("Only Application and UserMemory sectors may be written to", "Sector")
            End If
            Cmd.SetData(FlashWriteData(Password, StartAddress, Sector, Data))
            If TxCmdRxRsp(Cmd, Rsp, kDefaultResponseTimeout_ms) Then
                RetVal = (Rsp.Status = StatusCode.Success)
            End If
            Return RetVal
        End Function

        ''' <summary>
        ''' Empties the reader's tag buffer, the buffer that GetNumberTagsInBuffer counts and
        ''' GetTagsInBuffer reads. Only the status is checked.
        ''' </summary>
        Public Function ClearTagBuffer() As Boolean
            ' Returns True if successful
            Dim Cmd As MercuryCmdFrame
            Dim Rsp As MercuryRspFrame
            Dim RetVal As Boolean

            RetVal = False
            Cmd = New MercuryCmdFrame(CommandOpcode.ClearTagBuffer)
            Rsp = Nothing
            If TxCmdRxRsp(Cmd, Rsp, kDefaultResponseTimeout_ms) Then
                RetVal = (Rsp.Status = StatusCode.Success)
            End If
            Return RetVal
        End Function

        ''' <summary>
        ''' Searches for one tag and decodes its reply into a new RFIDTag. The payload is the search
        ''' time, an option field enabling metadata and a flags word. The reply starts with an
        ''' antenna byte and a flags word. A series of optional metadata fields follows, each
        ''' present only when its flag bit is set and read in fixed order. The EPC words and a CRC
        ''' word come last. EPCTagData is replaced only on a Success reply.
        ''' </summary>
        Public Function ReadTagSingle(ByRef EPCTagData As RFIDTag, Timeout_ms As UShort) As Boolean

            Dim RetVal As Boolean
            Dim lResponse As ByteReader
            Dim lFlags As UShort

            Dim Cmd As MercuryCmdFrame
            Dim Rsp As MercuryRspFrame
            ' returns true IF ReadTagSingle() success
            RetVal = False
            Cmd = New MercuryCmdFrame(CommandOpcode.ReadTagSingle)
            Rsp = Nothing
            lFlags = 0

            'Timeout = XX XX
            'Flags = XX
            Dim lWriter As New ByteWriter(False)
            ' The same search time is sent to the reader and, plus 1000 ms, used as the host's
            ' reply wait, so the reader can finish its search before the host gives up.
            lWriter.Write(Timeout_ms)

            lWriter.Write(CommandFlags.MetaDataEnabled)
            lWriter.Write(lFlags)
            Cmd.SetData(lWriter.Data)

            ' Timeout_ms + 1000 is computed as Integer, so a search time of 65535 gives a 66535 ms
            ' wait without UShort overflow.
            If TxCmdRxRsp(Cmd, Rsp, Timeout_ms + 1000) Then
                If Not Rsp Is Nothing AndAlso Rsp.Status = StatusCode.Success Then
                    lResponse = New ByteReader(Rsp.Data)
                    ' The leading antenna byte is skipped. The antenna is taken only from the
                    ' AntennaID metadata field below.
                    lResponse.ReadByte() 'Discard Antenna value
                    lFlags = lResponse.ReadUInt16 'Tag Information Flags
                    EPCTagData = New RFIDTag()

                    'Checking Single Bit 0x01
                    If (lFlags And MetaDataFlags.ReadCount) = MetaDataFlags.ReadCount Then EPCTagData.ReadCount = lResponse.ReadByte

                    ' The flag checks must stay in this order because the fields sit back to back
                    ' in the reply. Skipping or reordering one read would shift every later field,
                    ' including the EPC.
                    If (lFlags And MetaDataFlags.RSSI) = MetaDataFlags.RSSI Then EPCTagData.RSSI = lResponse.ReadSByte

                    If (lFlags And MetaDataFlags.AntennaID) = MetaDataFlags.AntennaID Then
                        EPCTagData.SetLogicalAntenna(lResponse.ReadByte)
                    End If

                    ' A set frequency bit occupies three bytes, which are read and dropped just to
                    ' keep the reader position right. The same applies to the phase word below.
                    If (lFlags And MetaDataFlags.Frequency) = MetaDataFlags.Frequency Then
                        'Discard Frequency offset
                        lResponse.ReadBytes(3) 'M6e Only not M5e 
                    End If
                    If (lFlags And MetaDataFlags.TimeStamp) = MetaDataFlags.TimeStamp Then
                        EPCTagData.TimeStamp = lResponse.ReadUInt32 'M6e Only not M5e
                    End If
                    If (lFlags And MetaDataFlags.PHASE) = MetaDataFlags.PHASE Then
                        lResponse.ReadUInt16() 'Discard Phase
                    End If
                    If (lFlags And MetaDataFlags.PROTOCOL) = MetaDataFlags.PROTOCOL Then
                        EPCTagData.ProtocolID = lResponse.ReadByte()
                    End If
                    ' The tag data length is given in bits and converted to whole words by integer
                    ' division. For example, 64 bits gives 4 words. Bits beyond the last full word
                    ' are not read.
                    If (lFlags And MetaDataFlags.TagData) = MetaDataFlags.TagData Then
                        EPCTagData.TagDataLength = lResponse.ReadUInt16()
                        'TagDataLength is the number of bits
                        Dim lTagDataWords As Integer = EPCTagData.TagDataLength \ 16
                        EPCTagData.TagData = lResponse.ReadUInt16Array(lTagDataWords)
                    End If

                    ' Everything left except the final 2-byte CRC is EPC. For example, 14
                    ' remaining bytes give (14 - 2) \ 2 = 6 EPC words, and the CRC word is read
                    ' after them.
                    Dim EPCLength As Integer = (lResponse.BytesRemaining - 2) \ 2
                    Dim EPCdata As UInt16() = lResponse.ReadUInt16Array(EPCLength)
                    ' No protocol control word is read here. One is built from the EPC word count
                    ' so that the encoding factory receives a PC that matches the words just read.
                    Dim PC = Functions.EncodeProtocolControl(EPCLength, False, 0)
                    EPCTagData.EPCData = EPCEncodingFactory.Create(PC, EPCdata)
                    EPCTagData.EPCCRC = lResponse.ReadUInt16
                End If
                ' The status decides the result even when the metadata branch did not run, so a
                ' non-Success reply returns False with EPCTagData untouched.
                RetVal = (Rsp.Status = StatusCode.Success)
            End If
            Return RetVal
        End Function

        ''' <summary>
        ''' Nothing passed as an enum argument becomes its zero value, so this overload searches
        ''' with all antenna selection bits clear.
        ''' </summary>
        Public Function ReadTagMultiple(Timeout_ms As UShort, ByRef NumTagsRead As Byte) As Boolean
            Return ReadTagMultiple(Nothing, Timeout_ms, NumTagsRead)
        End Function

        ''' <summary>
        ''' Starts a multi-tag search and reports only how many tags were found. The tags themselves
        ''' stay in the reader's buffer for GetNumberTagsInBuffer and GetTagsInBuffer. The payload
        ''' is the 2-byte selection flags and the 2-byte search time. NumTagsRead is reset to 0
        ''' before sending, so it stays 0 on any failure.
        ''' </summary>
        Public Function ReadTagMultiple(SearchFlags As AntennaSelection, Timeout_ms As UShort, ByRef NumTagsRead As Byte) As Boolean

            ' Returns True if successful
            ' Reads epc code
            Dim Cmd As MercuryCmdFrame
            Dim Rsp As MercuryRspFrame
            Dim RetVal As Boolean

            RetVal = False
            Cmd = New MercuryCmdFrame(CommandOpcode.ReadTagMultiple)
            Rsp = Nothing
            NumTagsRead = 0
            Dim lWriter As New ByteWriter(False)

            lWriter.Write(CType(SearchFlags, UShort))
            lWriter.Write(Timeout_ms)

            Cmd.SetData(lWriter.Data) 'SearchFlags(2bytes) Timeout_ms(2bytes)
            If TxCmdRxRsp(Cmd, Rsp, Timeout_ms + 1000) Then
                If Not Rsp Is Nothing Then
                    ' Only a 1-byte reply is decoded. Any other length returns False, even if the
                    ' status is Success.
                    If Rsp.Data.Length = 1 Then
                        ' This means a tag is present
                        NumTagsRead = Rsp.Data(0)
                        ' Both Success and ReadTagNoTagsFound count as a completed search. The
                        ' caller tells them apart by NumTagsRead or LastStatusCode.
                        RetVal = Rsp.Status = StatusCode.Success OrElse _
                                 Rsp.Status = StatusCode.ReadTagNoTagsFound
                    Else
                        ' Error condition. Data Should be a 1 Byte numTags
                        RetVal = False
                    End If
                End If
            End If
            Return RetVal
        End Function

        'EPC Plus version (Reads the memory banks of the tags)
        'This code is depricated.
        Public Function ReadTagMultipleWithData(SearchFlags As AntennaSelection, Membank As MemoryBank, WordPtr As UInteger, WordCount As Byte,
                                                Timeout_ms As UShort, ByRef NumTagsRead As Byte) As Boolean

            ' Payload: leading zero byte, search flags with EmbeddedCommand set, timeout, three
            ' fixed option bytes, a zero word, no access password, then bank, word pointer and
            ' word count.
            Dim Cmd As MercuryCmdFrame
            ' Unlike ReadTagMultiple, this method does not reset NumTagsRead, so the caller's
            ' value stays in place on every path that does not reach the count byte.
            Dim Rsp As MercuryRspFrame
            Dim RetVal As Boolean
            RetVal = False
            Cmd = New MercuryCmdFrame(CommandOpcode.ReadTagMultiple)
            Rsp = Nothing
            Dim lWriter As New ByteWriter(False)
            lWriter.Write(CType(0, Byte)) 'Must Pad from the most significant
            ' The EmbeddedCommand bit is ORed into the caller's selection flags so the reader runs
            ' the embedded ReadTagData command on each tag it finds.
            lWriter.Write(CType(CType(SearchFlags, UShort) Or CommandFlags.EmbeddedCommand, UShort))
            lWriter.Write(Timeout_ms)
            lWriter.Write(CType(1, Byte))
            lWriter.Write(CType(9, Byte))
            lWriter.Write(CType(CommandOpcode.ReadTagData, Byte))
            lWriter.Write(CType(0, UShort)) 'Starting with 
            lWriter.Write(CType(0, Byte)) 'No access password
            lWriter.Write(CType(Membank, Byte))
            lWriter.Write(WordPtr)
            lWriter.Write(WordCount)

            Cmd.SetData(lWriter.Data)
            If TxCmdRxRsp(Cmd, Rsp, Timeout_ms + 1000) Then
                If Not Rsp Is Nothing Then
                    ' A reply of at least 10 bytes carries the tag count at byte index 3. A
                    ' shorter reply is accepted only when its status is ReadTagNoTagsFound, and
                    ' then NumTagsRead stays as it was.
                    If Rsp.Data.Length >= 10 Then
                        ' This means a tag is present
                        NumTagsRead = Rsp.Data(3)
                        RetVal = (Rsp.Status = StatusCode.Success OrElse Rsp.Status = StatusCode.ReadTagNoTagsFound)
                    ElseIf Rsp.Status = StatusCode.ReadTagNoTagsFound Then '1024
                        'Happens sometimes even though it says all was good.
                        RetVal = True
                    Else
                        ' Error condition
                        RetVal = False
                    End If
                End If
            End If
            Return RetVal
        End Function

        'Experimental  
        'EPC Plus version (Reads the memory banks of the tags)
        Public Function ReadTagMultipleWithTagFilterWithData(TagFilter As SelectFilter, AccessPassword As UInteger,
                                                             Timeout_ms As UShort, ByRef NumTagsRead As Byte) As Boolean

            ' Payload layout: select options byte, a zero word, search time, 4-byte access
            ' password, then the filter's frame data when the filter has any. The reply is read
            ' like the other read-with-data method, with the count at byte index 3 once at least 4
            ' bytes arrived.
            Dim Cmd As MercuryCmdFrame
            Dim Rsp As MercuryRspFrame
            Dim RetVal As Boolean
            RetVal = False
            Cmd = New MercuryCmdFrame(CommandOpcode.ReadTagMultiple)
            Rsp = Nothing
            Dim lWriter As New ByteWriter(False)
            ' The SelectOptions byte tells the reader how to interpret the filter data appended
            ' below, so both must come from the same SelectFilter.
            lWriter.Write(CType(TagFilter.SelectOptions, Byte))
            lWriter.Write(CType(0, UShort))
            lWriter.Write(Timeout_ms)
            lWriter.Write(AccessPassword)
            If TagFilter.HasFrameData Then lWriter.Write(TagFilter.GetDataForFrame()) 'Filter Data

            Cmd.SetData(lWriter.Data)
            ' The reply wait is the reader's own search time plus one second, as in ReadTagSingle.
            If TxCmdRxRsp(Cmd, Rsp, Timeout_ms + 1000) Then
                If Not Rsp Is Nothing Then
                    ' As in ReadTagMultipleWithData, a short reply with ReadTagNoTagsFound is
                    ' still a success, and NumTagsRead is neither reset nor set on that path.
                    If Rsp.Data.Length >= 4 Then
                        ' This means a tag is present
                        NumTagsRead = Rsp.Data(3)
                        RetVal = (Rsp.Status = StatusCode.Success OrElse Rsp.Status = StatusCode.ReadTagNoTagsFound)
                    ElseIf Rsp.Status = StatusCode.ReadTagNoTagsFound Then
                        'Happens sometimes even though it says all was good.
                        RetVal = True
                    Else
                        ' Error condition
                        RetVal = False
                    End If
                End If
            End If
            Return RetVal
        End Function
#Region "This code is Unreviewed"

        ''' <summary>
        ''' Reads WordCount words from one memory bank of a single tag. The payload is the search
        ''' time, a zero option byte, the bank byte, the 4-byte word pointer and the word count. The
        ''' reply must be exactly one leading byte plus two bytes per word: for WordCount = 2 that
        ''' is 5 bytes. Data is left unchanged on any length mismatch.
        ''' </summary>
        Public Function ReadTagData(MemBank As MemoryBank, WordPointer As UInteger, WordCount As Byte, ByRef Data() As UShort, Timeout_ms As UShort) As Boolean
            ' Returns True if successful
            'returns the number of words you request this only reads from a single tag,
            'This is used to read the ID (tid) of the tag, or store a simple serial number.

            Dim Cmd As MercuryCmdFrame
            Dim Rsp As MercuryRspFrame
            Dim RetVal As Boolean

            RetVal = False
            Cmd = New MercuryCmdFrame(CommandOpcode.ReadTagData)
            Rsp = Nothing
            Dim lWriter As New ByteWriter(False)
            lWriter.Write(Timeout_ms)
            lWriter.Write(CType(0, Byte)) 'NoRecords
            lWriter.Write(CType(MemBank, Byte))
            lWriter.Write(WordPointer)
            lWriter.Write(WordCount)

            Cmd.SetData(lWriter.Data)
            If TxCmdRxRsp(Cmd, Rsp, Timeout_ms + 1000) Then
                ' 1 + WordCount * 2 is computed as Integer, so the largest count, 255, expects 511
                ' bytes without overflow.
                If Not Rsp Is Nothing AndAlso Rsp.Data.Length = (1 + (WordCount * 2)) Then
                    Dim lReader As New ByteReader(Rsp.Data)

                    lReader.ReadByte() 'discard likely is error code
                    Data = lReader.ReadUInt16Array(WordCount)
                End If
                ' The result follows the status alone, so a Success reply of the wrong length
                ' returns True with Data not filled.
                RetVal = Rsp.Status = StatusCode.Success
            End If
            Return RetVal
        End Function

        ''' <summary>
        ''' Derives the number of buffered tags as WriteIndex minus ReadIndex. For example, read
        ''' index 3 and write index 10 give 7. TagsInBuffer stays 0 when the query fails.
        ''' </summary>
        Public Function GetNumberTagsInBuffer(ByRef TagsInBuffer As Integer) As Boolean
            Dim ReadIndex As UShort = 0
            Dim WriteIndex As UShort = 0
            Dim ReturnValue As Boolean = False
            TagsInBuffer = 0
            If GetNumberTagsInBuffer(ReadIndex, WriteIndex) Then
                ' When the reply had the wrong length, both indices are still 0 and the count
                ' comes out 0 even though the query returned True.
                TagsInBuffer = WriteIndex - ReadIndex
                ReturnValue = True
            End If
            Return ReturnValue
        End Function
        ''' <summary>
        ''' The reply is two 16-bit indices, read index first and write index second. They are
        ''' filled only from a 4-byte reply, and the return value follows the status.
        ''' </summary>
        Public Function GetNumberTagsInBuffer(ByRef ReadIndex As UShort, ByRef WriteIndex As UShort) As Boolean
            ' Returns True if successful
            Dim Cmd As MercuryCmdFrame
            Dim Rsp As MercuryRspFrame
            Dim RetVal As Boolean

            RetVal = False
            Cmd = New MercuryCmdFrame(CommandOpcode.GetTagBufferNumTags)
            Rsp = Nothing
            If TxCmdRxRsp(Cmd, Rsp, kDefaultResponseTimeout_ms) Then
                If Not Rsp Is Nothing AndAlso Rsp.Data.Length = 4 Then
                    Dim lReader As New ByteReader(Rsp.Data)
                    ReadIndex = lReader.ReadUInt16
                    WriteIndex = lReader.ReadUInt16
                End If
                RetVal = Rsp.Status = StatusCode.Success
            End If

            Return RetVal
        End Function
        ''' <summary>
        ''' Fetches the buffered tags with the metadata fields chosen in Flags. The same Flags value
        ''' drives parsing, so each record must contain exactly the fields requested. The payload is
        ''' the flags word and a zero option byte. The reply starts with a length word, one skipped
        ''' byte and a tag count, followed by records that each end with an EPC bit count, a PC
        ''' word, the EPC words and a CRC word.
        ''' </summary>
        Public Function GetTagsInBuffer(Flags As MetaDataFlags, ByRef TagList As List(Of RFIDTag)) As Boolean
            ' Returns True if successful
            Dim Cmd As MercuryCmdFrame
            Dim Rsp As MercuryRspFrame
            Dim RetVal As Boolean
            Dim lReader As ByteReader
            Dim lTagCount As Byte
            RetVal = False
            Cmd = New MercuryCmdFrame(CommandOpcode.GetTagBufferMetaData)
            Rsp = Nothing
            ' A fresh list is assigned before sending, so the caller gets an empty list, never
            ' Nothing, on failure or when no tags are reported.
            TagList = New List(Of RFIDTag)

            Dim lWriter As New ByteWriter(False)
            lWriter.Write(CType(Flags, UShort))
            lWriter.Write(CType(0, Byte)) 'Setup Mode
            Cmd.SetData(lWriter.Data)
            If TxCmdRxRsp(Cmd, Rsp, kDefaultResponseTimeout_ms) Then
                ' At least 4 bytes are needed to reach the tag count. A shorter Success reply
                ' returns True with an empty list.
                If Not Rsp Is Nothing AndAlso Rsp.Data.Length >= 4 Then

                    lReader = New ByteReader(Rsp.Data)
                    'We discard Reserved (upper 4 bits)/Length (lower 12 bits)
                    lReader.ReadUInt16()
                    ' The byte between the length word and the tag count is read only to move past
                    ' it.
                    lReader.ReadByte() 'NextTme
                    lTagCount = lReader.ReadByte
                    ' A count of 0 skips record parsing entirely. A Byte is never negative, so
                    ' this branch runs only for 0.
                    If lTagCount <= 0 Then GoTo Done
                    ' Records are read until the reported count is reached or the data runs out,
                    ' whichever comes first. A reply holding fewer records than its count yields a
                    ' shorter list without error.
                    Do While Not lReader.EndOfData
                        Dim Tag As New RFIDTag

                        'Checking Single Bit 0x01
                        If (Flags And MetaDataFlags.ReadCount) = MetaDataFlags.ReadCount Then Tag.ReadCount = lReader.ReadByte
                        ' Metadata fields are read in the same fixed order as in ReadTagSingle,
                        ' gated by the requested Flags rather than flags from the reply. Unlike
                        ' ReadTagSingle, the phase value is kept on the tag.
                        If (Flags And MetaDataFlags.RSSI) = MetaDataFlags.RSSI Then Tag.RSSI = lReader.ReadSByte

                        If (Flags And MetaDataFlags.AntennaID) = MetaDataFlags.AntennaID Then
                            Tag.SetLogicalAntenna(lReader.ReadByte)
                        End If

                        If (Flags And MetaDataFlags.Frequency) = MetaDataFlags.Frequency Then lReader.ReadBytes(3) 'Discard Frequency
                        If (Flags And MetaDataFlags.TimeStamp) = MetaDataFlags.TimeStamp Then Tag.TimeStamp = lReader.ReadUInt32
                        If (Flags And MetaDataFlags.PHASE) = MetaDataFlags.PHASE Then Tag.Phase = lReader.ReadUInt16

                        If (Flags And MetaDataFlags.PROTOCOL) = MetaDataFlags.PROTOCOL Then Tag.ProtocolID = lReader.ReadByte

                        If (Flags And MetaDataFlags.TagData) = MetaDataFlags.TagData Then
                            Tag.TagDataLength = lReader.ReadUInt16
                            'TagDataLength is the number of bits
                            Dim lTagDataWords As Integer = Tag.TagDataLength \ 16
                            Tag.TagData = lReader.ReadUInt16Array(lTagDataWords)
                        End If

                        ' The PC word here comes from the reply itself, unlike ReadTagSingle,
                        ' which builds one from the word count.
                        Dim lEPCBitCount As UShort = lReader.ReadUInt16
                        Dim lPC As UShort = lReader.ReadUInt16()
                        ' lEPCBitCount counts the PC and CRC too, 32 bits not read as EPC words. For
                        ' example, 128 gives (128 - 32) \ 16 = 6 words.
                        Dim lDataLength As Integer = (lEPCBitCount - 32) \ 16
                        Dim lData As UShort() = lReader.ReadUInt16Array(lDataLength)
                        Tag.EPCData = EPCEncodingFactory.Create(lPC, lData)
                        Tag.EPCCRC = lReader.ReadUInt16
                        TagList.Add(Tag)
                        ' Stops as soon as the list holds the reported number of tags, so bytes
                        ' after the last counted record are ignored.
                        If TagList.Count >= lTagCount Then Exit Do
                    Loop
Done:
                End If
                RetVal = Rsp.Status = StatusCode.Success
            End If

            Return RetVal
        End Function


        ''' <summary>
        ''' Writes words into a tag memory bank, with the target chosen by a select filter. The bank
        ''' must be a defined MemoryBank member, or ArgumentOutOfRangeException is thrown before
        ''' sending. The payload is the search time, select options byte, 4-byte word pointer, bank
        ''' byte, 4-byte access password, optional filter frame data and then the words. The reply
        ''' wait is the search time plus 1000 ms.
        ''' </summary>
        Public Function C1G2WriteMemoryBank(WordPointer As UInteger, Bank As MemoryBank, AccessPassword As UInteger, TagFilter As SelectFilter, Data() As UShort, Timeout_ms As UShort) As Boolean

            Dim Cmd As MercuryCmdFrame
            Dim Rsp As MercuryRspFrame
            Dim RetVal As Boolean

            If Not [Enum].IsDefined(GetType(MemoryBank), Bank) Then Throw New ArgumentOutOfRangeException("Bank", "Provided Bank argument is an illegal value")
            RetVal = False
            Cmd = New MercuryCmdFrame(CommandOpcode.WriteTagData)
            Rsp = Nothing
            Dim lWriter As New ByteWriter
            lWriter.Write(Timeout_ms)
            lWriter.Write(CType(TagFilter.SelectOptions, Byte)) 'SELECT Options, Mask Bits
            lWriter.Write(WordPointer)
            lWriter.Write(CType(Bank, Byte))
            lWriter.Write(AccessPassword)
            ' Filter data sits between the password and the words to write, so the reader can only
            ' locate the data when SelectOptions says filter data is present.
            If TagFilter.HasFrameData Then lWriter.Write(TagFilter.GetDataForFrame())
            lWriter.Write(Data)
            Cmd.SetData(lWriter.Data)
            If TxCmdRxRsp(Cmd, Rsp, Timeout_ms + 1000) Then
                RetVal = Rsp.Status = StatusCode.Success
            End If

            Return RetVal
        End Function

        ''' <summary>
        ''' Short form with no filter. The tag is selected by access password alone, and a fixed
        ''' timeout is sent. The host waits the default reply time rather than a caller-given one.
        ''' </summary>
        Public Function C1G2WriteMemoryBank(WordPointer As UInteger, Bank As MemoryBank, AccessPassword As UInteger, Data() As UShort) As Boolean
            Dim Cmd As MercuryCmdFrame
            Dim Rsp As MercuryRspFrame
            Dim RetVal As Boolean

            If Not [Enum].IsDefined(GetType(MemoryBank), Bank) Then Throw New ArgumentOutOfRangeException("Bank", "Provided Bank argument is an illegal value")
            RetVal = False
            Cmd = New MercuryCmdFrame(CommandOpcode.WriteTagData)
            Rsp = Nothing
            Dim lWriter As New ByteWriter
            lWriter.Write(CType(&HFA, UShort)) 'Timeout
            ' This select option tells the reader that the access password, not filter data,
            ' identifies the tag, so no filter frame data follows the password.
            lWriter.Write(CType(SelectContents.AccessPassword, Byte)) 'SELECT Options, Mask Bits
            lWriter.Write(WordPointer)
            lWriter.Write(CType(Bank, Byte))
            lWriter.Write(AccessPassword)
            lWriter.Write(Data)
            Cmd.SetData(lWriter.Data)
            If TxCmdRxRsp(Cmd, Rsp, kDefaultResponseTimeout_ms) Then
                RetVal = Rsp.Status = StatusCode.Success
            End If

            Return RetVal
        End Function
        ''' <summary>
        ''' Writes a new EPC to the tag in the field. The payload is the search time, a zero word
        ''' and the EPC words exactly as given, so any padding must already be included in EPCData.
        ''' </summary>
        Public Function C1G2WriteTagEPC(EPCData() As UShort, Timeout_ms As UShort) As Boolean
            Dim Cmd As MercuryCmdFrame
            Dim Rsp As MercuryRspFrame
            Dim RetVal As Boolean

            RetVal = False
            Cmd = New MercuryCmdFrame(CommandOpcode.WriteTagEPC)
            Rsp = Nothing
            Dim lWriter As New ByteWriter
            lWriter.Write(Timeout_ms)
            lWriter.Write(CType(0, UShort))
            lWriter.Write(EPCData) '16 Bytes Including Pad bytes
            Cmd.SetData(lWriter.Data)
            If TxCmdRxRsp(Cmd, Rsp, Timeout_ms + 1000) Then
                RetVal = Rsp.Status = StatusCode.Success
            End If
            Return RetVal
        End Function
        ''' <summary>
        ''' Sends a kill with a fixed timeout value, the select options byte, the 4-byte kill
        ''' password, a zero option byte and optional filter data. The host waits the default reply
        ''' time. A wrong password comes back as a status other than Success, which returns False.
        ''' </summary>
        Public Function C1G2KillTag(KillPassword As UInteger, TagFilter As SelectFilter) As Boolean

            Dim Cmd As MercuryCmdFrame
            Dim Rsp As MercuryRspFrame
            Dim RetVal As Boolean

            RetVal = False
            Cmd = New MercuryCmdFrame(CommandOpcode.KillTag)
            Rsp = Nothing
            Dim lWriter As New ByteWriter
            lWriter.Write(CType(&HFA, UShort)) 'Timeout
            lWriter.Write(CType(TagFilter.SelectOptions, Byte)) 'SELECT Options, Mask Bits
            lWriter.Write(KillPassword)
            lWriter.Write(CType(0, Byte))
            'This is some type of IO options
            '0x00 IO Disabled
            '0x01 - 0x03 IO Enable Stuff pg 11-5
            If TagFilter.HasFrameData Then lWriter.Write(TagFilter.GetDataForFrame()) 'SingulationMRule
            Cmd.SetData(lWriter.Data)
            If TxCmdRxRsp(Cmd, Rsp, kDefaultResponseTimeout_ms) Then
                RetVal = Rsp.Status = StatusCode.Success
            End If

            Return RetVal
        End Function
        ''' <summary>
        ''' Applies lock mask and action bits to the selected tag. A filter whose select option is
        ''' the access password is rejected with an exception before any frame is built. The payload
        ''' is the search time, select options byte, 4-byte access password, mask word, action word
        ''' and optional filter data.
        ''' </summary>
        Public Function C1G2LockTag(AccessPassword As UInteger, MaskBits As UShort, ActionBits As UShort, TagFilter As SelectFilter, Timeout_ms As UShort) As Boolean
            Dim RetVal As Boolean = False
            Dim Cmd As MercuryCmdFrame
            Dim Rsp As MercuryRspFrame
            Dim Writer As ByteWriter

            Cmd = New MercuryCmdFrame(CommandOpcode.LockTag)
            Rsp = Nothing

            If TagFilter.SelectOptions = SelectContents.AccessPassword Then Throw New Exception("The ModuleProtocol.PreCheckFilter reprented the use of this Select Option")

            Writer = New ByteWriter()
            Writer.Write(Timeout_ms)

            Writer.Write(CType(TagFilter.SelectOptions, Byte)) 'SELECT Options
            Writer.Write(AccessPassword)
            Writer.Write(MaskBits)
            Writer.Write(ActionBits)
            If TagFilter.HasFrameData Then Writer.Write(TagFilter.GetDataForFrame())

            Cmd.SetData(Writer.Data)
            ' The host waits the caller's search time plus 1000 ms, so a long lock attempt is not
            ' cut short by the default reply wait.
            If TxCmdRxRsp(Cmd, Rsp, Timeout_ms + 1000) Then
                RetVal = Rsp.Status = StatusCode.Success
            End If


            Return RetVal
        End Function
#End Region
        ''' <summary>
        ''' Sets a single transmit and receive antenna pair. The leading 0 option byte sets
        ''' single-port mode, and each port is sent as one byte.
        ''' </summary>
        Public Function SetSingleTagAntennaPort(TxPort As Antennas, RxPort As Antennas) As Boolean
            Dim RetVal As Boolean
            RetVal = False
            Dim Cmd As New MercuryCmdFrame(CommandOpcode.SetAntennaPort)
            Dim Rsp As MercuryRspFrame = Nothing
            Dim Writer As New ByteWriter(False)
            Writer.Write(CType(0, Byte))
            Writer.Write(CType(TxPort, Byte))
            Writer.Write(CType(RxPort, Byte))
            Cmd.SetData(Writer.Data)
            If TxCmdRxRsp(Cmd, Rsp) Then
                RetVal = Rsp.Status = StatusCode.Success
            End If
            Return RetVal
        End Function
        ''' <summary>
        ''' Same frame as the single-port form except for the leading option byte, 2, which selects
        ''' the multiple-search setup.
        ''' </summary>
        Public Function SetMultiTagAntennaPort(TxPort As Antennas, RxPort As Antennas) As Boolean
            Dim RetVal As Boolean
            RetVal = False
            Dim Cmd As New MercuryCmdFrame(CommandOpcode.SetAntennaPort)
            Dim Rsp As MercuryRspFrame = Nothing
            Dim Writer As New ByteWriter(False)
            Writer.Write(CType(2, Byte)) 'SearchFlags for Multiple Setup Mode
            Writer.Write(CType(TxPort, Byte))
            Writer.Write(CType(RxPort, Byte))
            Cmd.SetData(Writer.Data)
            If TxCmdRxRsp(Cmd, Rsp) Then
                RetVal = Rsp.Status = StatusCode.Success
            End If
            Return RetVal
        End Function
        ''' <summary>
        ''' Sends one transmit/receive pair per logical antenna after option byte 2, in list order.
        ''' A Nothing or empty list returns False without contacting the reader.
        ''' </summary>
        Public Function SetMultiAntennaSearchConfigurations(LogicalAnts As List(Of LogicalAntenna)) As Boolean
            Dim ReturnValue = False
            Dim CMD = New MercuryCmdFrame(CommandOpcode.SetAntennaPort)
            Dim Resp As MercuryRspFrame = Nothing

            If (LogicalAnts Is Nothing) OrElse (LogicalAnts.Count < 1) Then Return False

            Dim Writer As New ByteWriter(False)
            Writer.Write(CType(2, Byte)) 'SearchFlags for Multiple Setup Mode
            ' Each pair is written with the ByteWriter overload that matches the type of TxAntenna
            ' and RxAntenna, so the field width on the wire follows those property types.
            For Each Ant In LogicalAnts
                Writer.Write(Ant.TxAntenna)
                Writer.Write(Ant.RxAntenna)
            Next

            CMD.SetData(Writer.Data)

            If TxCmdRxRsp(CMD, Resp) Then ReturnValue = (Resp.Status = StatusCode.Success)

            Return ReturnValue
        End Function

        ''' <summary>
        ''' Power is in hundredths of a dBm, so 2500 means 25 dBm. The value is not checked here
        ''' against MinTxPower_dBm or MaxTxPower_dBm, and out-of-range values are left to the
        ''' reader's status reply.
        ''' </summary>
        Public Function SetReadTxPower(TxPower_cdBm As UShort) As Boolean
            Dim RetVal As Boolean
            RetVal = False
            Dim Cmd As New MercuryCmdFrame(CommandOpcode.SetReadTxPower)
            Dim Rsp As MercuryRspFrame = Nothing
            Dim Writer As New ByteWriter(False)
            Writer.Write(TxPower_cdBm)
            Cmd.SetData(Writer.Data)
            If TxCmdRxRsp(Cmd, Rsp) Then
                RetVal = Rsp.Status = StatusCode.Success
            End If
            Return RetVal
        End Function
        ''' <summary>
        ''' Same centi-dBm unit and frame shape as SetReadTxPower, under the write-power opcode.
        ''' </summary>
        Public Function SetWriteTxPower(TxPower_cdBm As UShort) As Boolean

            Dim RetVal As Boolean
            RetVal = False
            Dim Cmd As New MercuryCmdFrame(CommandOpcode.SetWriteTxPower)
            Dim Rsp As MercuryRspFrame = Nothing
            Dim Writer As New ByteWriter(False)
            Writer.Write(TxPower_cdBm)
            Cmd.SetData(Writer.Data)
            If TxCmdRxRsp(Cmd, Rsp) Then
                RetVal = Rsp.Status = StatusCode.Success
            End If
            Return RetVal
        End Function
        ''' <summary>
        ''' Sends the protocol code as a single 16-bit word. GetCurrentTagProtocol reads it back in
        ''' the same width.
        ''' </summary>
        Public Function SetCurrentTagProtocol(CurrentProtocol As UShort) As Boolean

            Dim RetVal As Boolean
            RetVal = False
            Dim Cmd As New MercuryCmdFrame(CommandOpcode.SetTagProtocol)
            Dim Rsp As MercuryRspFrame = Nothing
            Dim Writer As New ByteWriter(False)
            Writer.Write(CurrentProtocol)

            Cmd.SetData(Writer.Data)
            If TxCmdRxRsp(Cmd, Rsp) Then
                RetVal = Rsp.Status = StatusCode.Success
            End If
            Return RetVal
        End Function
        ''' <summary>
        ''' Sends the list of hop frequencies as 32-bit values with no count or option byte in
        ''' front. More than 62 entries throws ArgumentOutOfRangeException before sending. An empty
        ''' table is sent as a frame with no data.
        ''' </summary>
        Public Function SetFrequencyHopTable(HopTable() As UInteger) As Boolean
            Dim RetVal As Boolean = False
            Dim Cmd As New MercuryCmdFrame(CommandOpcode.HopMultipleFrequency)
            Dim Resp As MercuryRspFrame = Nothing

            If HopTable.Length > 62 Then
                Throw New ArgumentOutOfRangeException("HopTable", "Module only supports 62 Frequencies")
            End If

            Dim Writer As New ByteWriter(False)
            Writer.Write(HopTable)
            Cmd.SetData(Writer.Data)
            If TxCmdRxRsp(Cmd, Resp) Then
                RetVal = (Resp.Status = StatusCode.Success)
            End If
            Return RetVal
        End Function
        ''' <summary>
        ''' Shares the hop opcode with SetFrequencyHopTable. The leading option byte 1 marks the
        ''' payload as the 4-byte hop time rather than a frequency list.
        ''' </summary>
        Public Function SetRegulatoryHopTime(RegulatoryHopTime_ms As UInteger) As Boolean
            Dim RetVal As Boolean
            RetVal = False
            Dim Cmd As New MercuryCmdFrame(CommandOpcode.HopMultipleFrequency)
            Dim Rsp As MercuryRspFrame = Nothing
            Dim Writer As New ByteWriter(False)
            Writer.Write(CType(&H1, Byte))
            Writer.Write(RegulatoryHopTime_ms)
            Cmd.SetData(Writer.Data)
            If TxCmdRxRsp(Cmd, Rsp) Then
                RetVal = Rsp.Status = StatusCode.Success
            End If
            Return RetVal
        End Function
        ''' <summary>
        ''' Sends the output identifier as a byte followed by the level, written with ByteWriter's
        ''' Boolean overload.
        ''' </summary>
        Public Function SetUserGPOutputs(Output As GPOutput, Value As Boolean) As Boolean
            Dim RetVal As Boolean
            RetVal = False
            Dim Cmd As New MercuryCmdFrame(CommandOpcode.SetUserGPOutputs)
            Dim Rsp As MercuryRspFrame = Nothing
            Dim Writer As New ByteWriter(False)
            Writer.Write(CType(Output, Byte)) 'Num outputs
            Writer.Write(Value) 'Value
            Cmd.SetData(Writer.Data)
            If TxCmdRxRsp(Cmd, Rsp) Then
                RetVal = Rsp.Status = StatusCode.Success
            End If
            Return RetVal
        End Function
        ''' <summary>
        ''' Sends the GPIO read opcode with option 1 and expects exactly 7 bytes: the echoed option,
        ''' then three bytes for each of two pins. Outputs is resized to two elements only when that
        ''' exact reply arrives. Each pin's identifier and direction bytes are skipped and its level
        ''' read as a Boolean.
        ''' </summary>
        Public Function GetUserGPOutputs(ByRef Outputs() As Boolean) As Boolean
            Dim RetVal As Boolean
            RetVal = False
            Dim Cmd As New MercuryCmdFrame(CommandOpcode.GetUserGPIOInputs)
            Dim Rsp As MercuryRspFrame = Nothing
            ' Option 1 reads every pin: option echo, then pin ID, direction and level per pin.
            Cmd.SetData(New Byte() {1})
            If TxCmdRxRsp(Cmd, Rsp) Then
                If Not Rsp Is Nothing AndAlso Rsp.Data.Length = 7 Then
                    Dim Reader As New ByteReader(Rsp.Data)
                    Reader.ReadByte()
                    ' ReDim with upper bound 1 gives two elements, index 0 and 1, matching the two
                    ' pin records the loop reads.
                    ReDim Outputs(1)
                    For Pin As Integer = 0 To 1
                        Reader.ReadBytes(2)
                        Outputs(Pin) = Reader.ReadBoolean
                    Next
                End If
                RetVal = Rsp.Status = StatusCode.Success
            End If
            Return RetVal
        End Function
        ''' <summary>
        ''' The region is sent as a single byte. GetValidRegion can first replace a region the
        ''' reader did not report.
        ''' </summary>
        Public Function SetCurrentRegion(Region As RegionCodes) As Boolean
            Dim RetVal As Boolean
            RetVal = False
            Dim Cmd As New MercuryCmdFrame(CommandOpcode.SetCurrentRegion)
            Dim Rsp As MercuryRspFrame = Nothing
            Dim Writer As New ByteWriter(False)
            Writer.Write(CType(Region, Byte)) 'Region
            Cmd.SetData(Writer.Data)
            If TxCmdRxRsp(Cmd, Rsp) Then
                RetVal = Rsp.Status = StatusCode.Success
            End If
            Return RetVal
        End Function
        Public Function SetPowerMode(PMode As PowerMode) As Boolean
            Dim RetVal As Boolean
            RetVal = False
            Dim Cmd As New MercuryCmdFrame(CommandOpcode.SetPowerMode)
            Dim Rsp As MercuryRspFrame = Nothing
            Dim Writer As New ByteWriter(False)
            Writer.Write(CType(PMode, Byte)) 'Power Mode
            Cmd.SetData(Writer.Data)
            If TxCmdRxRsp(Cmd, Rsp) Then
                RetVal = Rsp.Status = StatusCode.Success
            End If
            Return RetVal
        End Function
        ''' <summary>
        ''' UserMode.Unsupported is refused with ArgumentException before sending, so only real
        ''' modes reach the reader.
        ''' </summary>
        Public Function SetUserMode(Mode As UserMode) As Boolean
            Dim RetVal As Boolean
            RetVal = False
            Dim Cmd As New MercuryCmdFrame(CommandOpcode.SetUserMode)
            Dim Rsp As MercuryRspFrame = Nothing

            If Mode = UserMode.Unsupported Then Throw New ArgumentException("May not set UserMode to invalid mode", "Mode")

            Dim Writer As New ByteWriter(False)
            Writer.Write(CType(Mode, Byte)) 'User Mode
            Cmd.SetData(Writer.Data)
            If TxCmdRxRsp(Cmd, Rsp) Then
                RetVal = Rsp.Status = StatusCode.Success
            End If
            Return RetVal
        End Function
        ''' <summary>
        ''' Sets one configuration entry: a count byte of 1, the configuration code and its value.
        ''' </summary>
        Public Function SetReaderConfiguration(ConfigCode As ReaderConfigCode, Value As Byte) As Boolean
            Dim RetVal As Boolean
            RetVal = False
            Dim Cmd As New MercuryCmdFrame(CommandOpcode.SetReaderConfiguration)
            Dim Rsp As MercuryRspFrame = Nothing
            Dim Writer As New ByteWriter(False)
            Writer.Write(CType(1, Byte)) 'num Configurations
            Writer.Write(CType(ConfigCode, Byte))
            Writer.Write(Value)
            Cmd.SetData(Writer.Data)
            If TxCmdRxRsp(Cmd, Rsp) Then
                RetVal = Rsp.Status = StatusCode.Success
            End If
            Return RetVal
        End Function

        ''' <summary>
        ''' Payload is protocol byte, parameter byte, and then the option and value bytes only when
        ''' they have values, giving 2 to 4 bytes. When only Value is given, it follows Parameter
        ''' directly with no placeholder for the option.
        ''' </summary>
        Public Function SetProtocolConfiguration(Protocol As ProtocolValue, Parameter As Byte, ParamOption As Byte?, Value As Byte?) As Boolean
            Dim RetVal As Boolean
            RetVal = False
            Dim Cmd As New MercuryCmdFrame(CommandOpcode.SetProtocolConfiguration)
            Dim Rsp As MercuryRspFrame = Nothing
            Dim Writer As New ByteWriter(False)
            Writer.Write(CType(Protocol, Byte))
            Writer.Write(Parameter)

            If ParamOption.HasValue Then Writer.Write(ParamOption.Value)
            If Value.HasValue Then Writer.Write(Value.Value)

            Cmd.SetData(Writer.Data)
            If TxCmdRxRsp(Cmd, Rsp) Then
                RetVal = Rsp.Status = StatusCode.Success
            End If
            Return RetVal
        End Function
        ''' <summary>
        ''' Returns the raw module information reply for the given flags. Data is set from any
        ''' received frame, even one with a failed status, so callers should check the return value
        ''' before using it.
        ''' </summary>
        Public Function GetHardwareVersion(Flags As Byte, ByRef Data() As Byte) As Boolean
            Dim RetVal As Boolean
            RetVal = False
            Dim Cmd As New MercuryCmdFrame(CommandOpcode.GetModuleInfo)
            Dim Rsp As MercuryRspFrame = Nothing
            Dim Writer As New ByteWriter(False)
            Writer.Write(CType(0, Byte))
            Writer.Write(Flags)
            Cmd.SetData(Writer.Data)
            If TxCmdRxRsp(Cmd, Rsp) Then
                Data = Rsp.Data
                RetVal = Rsp.Status = StatusCode.Success
            End If
            Return RetVal
        End Function
        ''' <summary>
        ''' Requests module information with flag value 64. Byte index 3 of the reply is the serial
        ''' number length, and the text starts at index 4. The total length must be exactly 4 plus
        ''' that length: a length of 10 needs 14 bytes. Those 10 bytes are then decoded as UTF-8. On
        ''' any mismatch SerialNumber stays Nothing and False is returned.
        ''' </summary>
        Public Function GetSerialNumber(ByRef SerialNumber As String) As Boolean
            Dim Data() As Byte = Nothing
            Dim SNLength As Byte = 0
            Dim RetVal As Boolean = False

            SerialNumber = Nothing
            If GetHardwareVersion(64, Data) Then
                SNLength = Data(3)
                If Data.Length = SNLength + 4 Then
                    SerialNumber = System.Text.Encoding.UTF8.GetString(ArrayEx.GetSubset(Of Byte)(Data, 4, SNLength))
                    RetVal = True
                End If
            Else
                RetVal = False
            End If
            Return RetVal
        End Function
        ''' <summary>
        ''' Reads back the current port pair as two bytes, transmit first. The ports are set only
        ''' from a 2-byte reply, while the return value follows the status.
        ''' </summary>
        Public Function GetAntennaConfiguration(ByRef TxPort As Antennas, ByRef RxPort As Antennas) As Boolean
            Dim RetVal As Boolean
            RetVal = False
            Dim Cmd As New MercuryCmdFrame(CommandOpcode.GetAntennaPort)
            Dim Rsp As MercuryRspFrame = Nothing
            If TxCmdRxRsp(Cmd, Rsp) Then
                If Rsp.Data.Length = 2 Then
                    TxPort = Rsp.Data(0)
                    RxPort = Rsp.Data(1)
                End If
                RetVal = Rsp.Status = StatusCode.Success
            End If
            Return RetVal
        End Function

        ''' <summary>
        ''' Requests the read power with option 1 and accepts only a 7-byte reply: the echoed
        ''' option, the current power word and two more words that are read and dropped. Any other
        ''' length leaves TxPower_cdBm unchanged.
        ''' </summary>
        Public Function GetReadTxPower(ByRef TxPower_cdBm As UShort) As Boolean
            Dim RetVal As Boolean
            RetVal = False
            Dim Cmd As New MercuryCmdFrame(CommandOpcode.GetReadTxPower)
            Dim Rsp As MercuryRspFrame = Nothing
            Dim Writer As New ByteWriter(False)
            Writer.Write(CType(1, Byte))
            Cmd.SetData(Writer.Data)
            If TxCmdRxRsp(Cmd, Rsp) Then
                If Not Rsp Is Nothing Then
                    If Rsp.Data.Length = 7 Then
                        Dim Reader = New ByteReader(Rsp.Data)
                        Dim ReplyOption As Byte = Reader.ReadByte()
                        TxPower_cdBm = Reader.ReadUInt16
                        ' The two trailing words are read only to step over them when the reply
                        ' echoes option 1.
                        If ReplyOption = 1 Then
                            Reader.ReadUInt16()
                            Reader.ReadUInt16()
                        End If
                    End If
                End If
                RetVal = Rsp.Status = StatusCode.Success
            End If
            Return RetVal
        End Function

        ''' <summary>
        ''' Same request as GetReadTxPower under the write-power opcode, but any reply of 3 or more
        ''' bytes is accepted, and the power word is always the second and third bytes.
        ''' </summary>
        Public Function GetWriteTxPower(ByRef TxPower_cdBm As UShort) As Boolean
            Dim RetVal As Boolean
            RetVal = False
            Dim Cmd As New MercuryCmdFrame(CommandOpcode.GetWriteTxPower)
            Dim Rsp As MercuryRspFrame = Nothing
            Dim Writer As New ByteWriter(False)
            Writer.Write(CType(1, Byte))
            Cmd.SetData(Writer.Data)
            If TxCmdRxRsp(Cmd, Rsp) Then
                If Not Rsp Is Nothing Then
                    If Rsp.Data.Length >= 3 Then
                        Dim Reader = New ByteReader(Rsp.Data)
                        Dim ReplyOption As Byte = Reader.ReadByte()
                        TxPower_cdBm = Reader.ReadUInt16
                        If ReplyOption = 1 Then
                            Reader.ReadUInt16()
                            Reader.ReadUInt16()
                        End If
                    End If
                End If
                RetVal = Rsp.Status = StatusCode.Success
            End If
            Return RetVal
        End Function
        ''' <summary>
        ''' Reads the protocol code as one 16-bit word from a 2-byte reply and casts it to
        ''' ApplicationProtocol.
        ''' </summary>
        Public Function GetCurrentTagProtocol(ByRef CurrentProtocol As ApplicationProtocol) As Boolean
            Dim RetVal As Boolean
            RetVal = False
            Dim Cmd As New MercuryCmdFrame(CommandOpcode.GetTagProtocol)
            Dim Rsp As MercuryRspFrame = Nothing
            If TxCmdRxRsp(Cmd, Rsp) Then
                If Not Rsp Is Nothing AndAlso Rsp.Data.Length = 2 Then
                    Dim Reader = New ByteReader(Rsp.Data)
                    CurrentProtocol = CType(Reader.ReadUInt16, ApplicationProtocol)
                End If
                RetVal = Rsp.Status = StatusCode.Success
            End If
            Return RetVal
        End Function
        ''' <summary>
        ''' Sends the hop table query with no option byte, so the reply is the frequency list
        ''' itself. It is split into 32-bit entries: 12 bytes give 3 frequencies, and trailing bytes
        ''' short of a full entry are ignored. HopTable is reset to Nothing before sending.
        ''' </summary>
        Public Function GetFrequencyHopTable(ByRef HopTable() As UInteger) As Boolean
            Dim RetVal As Boolean
            RetVal = False
            Dim Cmd As New MercuryCmdFrame(CommandOpcode.GetFrequencyHopTable)
            Dim Rsp As MercuryRspFrame = Nothing
            HopTable = Nothing
            If TxCmdRxRsp(Cmd, Rsp) Then
                If (Rsp IsNot Nothing) Then
                    Dim Reader = New ByteReader(Rsp.Data)
                    HopTable = Reader.ReadUInt32Array(Rsp.Data.Length \ 4)
                End If
                RetVal = Rsp.Status = StatusCode.Success
            End If
            Return RetVal
        End Function

        ''' <summary>
        ''' Uses the same opcode as GetFrequencyHopTable with option byte 1. The reply must be 5
        ''' bytes: the echoed option, then the 4-byte hop time.
        ''' </summary>
        Public Function GetRegulatoryHopTime(ByRef RegulatoryHopTime_ms As UInteger) As Boolean
            Dim RetVal As Boolean
            RetVal = False
            Dim Cmd As New MercuryCmdFrame(CommandOpcode.GetFrequencyHopTable)
            Dim Rsp As MercuryRspFrame = Nothing
            Dim Writer As New ByteWriter(False)
            Writer.Write(CType(1, Byte))
            Cmd.SetData(Writer.Data)
            If TxCmdRxRsp(Cmd, Rsp) Then
                If Not Rsp Is Nothing AndAlso Rsp.Data.Length = 5 Then
                    Dim Reader = New ByteReader(Rsp.Data)
                    Reader.ReadByte()
                    RegulatoryHopTime_ms = Reader.ReadUInt32
                End If
                RetVal = Rsp.Status = StatusCode.Success
            End If
            Return RetVal
        End Function
        ''' <summary>
        ''' Sends the GPIO read opcode with no option byte and expects exactly two bytes, one level
        ''' per input. Both inputs are cleared first, so they read False unless that reply arrives.
        ''' </summary>
        Public Function GetUserGPInputs(ByRef Input1 As Boolean, ByRef Input2 As Boolean) As Boolean
            Dim RetVal As Boolean
            RetVal = False
            Dim Cmd As New MercuryCmdFrame(CommandOpcode.GetUserGPIOInputs)
            Dim Rsp As MercuryRspFrame = Nothing
            Input1 = False
            Input2 = False
            If TxCmdRxRsp(Cmd, Rsp) Then
                If Not Rsp Is Nothing AndAlso Rsp.Data.Length = 2 Then
                    Dim Reader = New ByteReader(Rsp.Data)
                    Input1 = Reader.ReadBoolean
                    Input2 = Reader.ReadBoolean
                End If
                RetVal = Rsp.Status = StatusCode.Success
            End If
            Return RetVal
        End Function
        ''' <summary>
        ''' Reads the region code from a 1-byte reply. Region keeps its old value on any other
        ''' length.
        ''' </summary>
        Public Function GetCurrentRegion(ByRef Region As RegionCodes) As Boolean
            Dim RetVal As Boolean
            RetVal = False
            Dim Cmd As New MercuryCmdFrame(CommandOpcode.GetCurrentRegion)
            Dim Rsp As MercuryRspFrame = Nothing
            If TxCmdRxRsp(Cmd, Rsp) Then
                If Not Rsp Is Nothing AndAlso Rsp.Data.Length = 1 Then
                    Region = Rsp.Data(0)
                End If
                RetVal = Rsp.Status = StatusCode.Success
            End If
            Return RetVal
        End Function
        ''' <summary>
        ''' Reads the power mode from a 1-byte reply, with the same length rule as the region query.
        ''' </summary>
        Public Function GetPowerMode(ByRef PMode As PowerMode) As Boolean
            Dim RetVal As Boolean
            RetVal = False
            Dim Cmd As New MercuryCmdFrame(CommandOpcode.GetPowerMode)
            Dim Rsp As MercuryRspFrame = Nothing
            If TxCmdRxRsp(Cmd, Rsp) Then
                If Not Rsp Is Nothing AndAlso Rsp.Data.Length = 1 Then
                    PMode = Rsp.Data(0)
                End If
                RetVal = Rsp.Status = StatusCode.Success
            End If
            Return RetVal
        End Function
        ''' <summary>
        ''' Reads the user mode from a 1-byte reply, with the same length rule as the region query.
        ''' </summary>
        Public Function GetUserMode(ByRef Mode As UserMode) As Boolean
            Dim RetVal As Boolean
            RetVal = False
            Dim Cmd As New MercuryCmdFrame(CommandOpcode.GetUserMode)
            Dim Rsp As MercuryRspFrame = Nothing
            If TxCmdRxRsp(Cmd, Rsp) Then
                If Not Rsp Is Nothing AndAlso Rsp.Data.Length = 1 Then
                    Mode = Rsp.Data(0)
                End If
                RetVal = Rsp.Status = StatusCode.Success
            End If
            Return RetVal
        End Function

        ''' <summary>
        ''' Asks for one configuration entry (count 1 and the code) and expects the value alone as a
        ''' 1-byte reply.
        ''' </summary>
        Public Function GetReaderConfiguration(ConfigCode As ReaderConfigCode, ByRef Value As Byte) As Boolean
            Dim RetVal As Boolean
            RetVal = False
            Dim Cmd As New MercuryCmdFrame(CommandOpcode.GetReaderConfiguration)
            Dim Rsp As MercuryRspFrame = Nothing
            Dim Writer As New ByteWriter(False)
            Writer.Write(CType(1, Byte)) 'Num Configurations
            Writer.Write(CType(ConfigCode, Byte)) 'Config Codes
            Cmd.SetData(Writer.Data)
            If TxCmdRxRsp(Cmd, Rsp) Then
                If Not Rsp Is Nothing AndAlso Rsp.Data.Length = 1 Then
                    Value = Rsp.Data(0)
                End If
                RetVal = Rsp.Status = StatusCode.Success
            End If
            Return RetVal
        End Function
        ''' <summary>
        ''' Asks for one protocol parameter and expects a 1-byte reply holding its value. Unlike
        ''' SetProtocolConfiguration, no option byte is sent.
        ''' </summary>
        Public Function GetProtocolConfiguration(Protocol As ProtocolValue, Parameter As Byte, ByRef Value As Byte) As Boolean
            Dim RetVal As Boolean
            RetVal = False
            Dim Cmd As New MercuryCmdFrame(CommandOpcode.GetProtocolConfiguration)
            Dim Rsp As MercuryRspFrame = Nothing
            Dim Writer As New ByteWriter(False)
            Writer.Write(CType(Protocol, Byte))
            Writer.Write(Parameter)
            Cmd.SetData(Writer.Data)
            If TxCmdRxRsp(Cmd, Rsp) Then
                If Not Rsp Is Nothing AndAlso Rsp.Data.Length = 1 Then
                    Value = Rsp.Data(0)
                End If
                RetVal = Rsp.Status = StatusCode.Success
            End If
            Return RetVal
        End Function
        ''' <summary>
        ''' Requests a single statistic: option byte 0, then the requested flag. Value is set only
        ''' when the reply is exactly 3 bytes long.
        ''' </summary>
        Public Function GetReaderStatistics(RequestedStatFlag As StatisticsFlag, ByRef Value As Byte) As Boolean
            Dim RetVal As Boolean
            RetVal = False
            Dim Cmd As New MercuryCmdFrame(CommandOpcode.GetReaderStatistics)
            Dim Rsp As MercuryRspFrame = Nothing
            Dim Writer As New ByteWriter(False)
            Writer.Write(CType(0, Byte))
            Writer.Write(CType(RequestedStatFlag, Byte))
            Cmd.SetData(Writer.Data)
            If TxCmdRxRsp(Cmd, Rsp) Then
                ' The reply echoes the option and flag bytes before the value.
                If Rsp.Data.Length = 3 Then Value = Rsp.Data(2)
                RetVal = Rsp.Status = StatusCode.Success
            End If
            Return RetVal
        End Function
        ''' <summary>
        ''' Each 16-bit word of the reply is one protocol code. A 6-byte reply gives three
        ''' protocols, and an odd trailing byte is ignored. AvailableProtocols stays Nothing unless
        ''' at least one word arrived.
        ''' </summary>
        Public Function GetAvailableProtocols(ByRef AvailableProtocols() As ApplicationProtocol) As Boolean
            Dim RetVal As Boolean
            RetVal = False
            Dim Cmd As New MercuryCmdFrame(CommandOpcode.GetAvailableReadProtocols)
            Dim Rsp As MercuryRspFrame = Nothing
            AvailableProtocols = Nothing
            If TxCmdRxRsp(Cmd, Rsp) Then
                If Not Rsp Is Nothing AndAlso Rsp.Data.Length >= 2 Then
                    Dim Reader = New ByteReader(Rsp.Data)
                    ' The UShort array returned by ReadUInt16Array is cast to the enum array type
                    ' in a single step, with no per-element conversion.
                    AvailableProtocols = CType(Reader.ReadUInt16Array(Rsp.Data.Length \ 2), ApplicationProtocol())
                End If
                RetVal = Rsp.Status = StatusCode.Success
            End If
            Return RetVal
        End Function

        ''' <summary>
        ''' Called during connect to fill mAvailableRegions. Each reply byte becomes one region
        ''' code, in reply order.
        ''' </summary>
        Public Function GetAvailableRegions(ByRef AvailableRegions As List(Of RegionCodes)) As Boolean
            Dim RetVal As Boolean
            RetVal = False
            Dim Cmd As New MercuryCmdFrame(CommandOpcode.GetAvailableRegions)
            Dim Rsp As MercuryRspFrame = Nothing
            ' A new list is assigned before sending, so even a failed query replaces the cached
            ' regions with an empty list.
            AvailableRegions = New List(Of RegionCodes)
            If TxCmdRxRsp(Cmd, Rsp) Then
                Dim lRegions() As Byte
                If Not Rsp Is Nothing AndAlso Rsp.Data.Length >= 1 Then
                    lRegions = Rsp.Data
                    For Index = 0 To lRegions.Length - 1
                        AvailableRegions.Add(CType(lRegions(Index), RegionCodes))
                    Next
                End If
                RetVal = Rsp.Status = StatusCode.Success
            End If
            Return RetVal
        End Function
        ''' <summary>
        ''' Reads the temperature in degrees Celsius from a 1-byte reply, as an unsigned byte.
        ''' </summary>
        Public Function GetCurrentTemperature(ByRef TempDegreesC As Byte) As Boolean
            Dim RetVal As Boolean
            RetVal = False
            Dim Cmd As New MercuryCmdFrame(CommandOpcode.GetCurrentTemperature)
            Dim Rsp As MercuryRspFrame = Nothing
            If TxCmdRxRsp(Cmd, Rsp) Then
                If Not Rsp Is Nothing AndAlso Rsp.Data.Length = 1 Then
                    TempDegreesC = Rsp.Data(0)
                End If
                RetVal = Rsp.Status = StatusCode.Success
            End If
            Return RetVal
        End Function

        '******************************************************************************
        Protected Function TxCmdRxRsp(Cmd As MercuryCmdFrame, ByRef Rsp As MercuryRspFrame, Optional RspTimeOut_ms As Integer = kDefaultResponseTimeout_ms) As Boolean
            ' This check sits outside the Try block, so a closed link reaches the caller as
            ' InvalidOperationException instead of being logged and turned into False.
            If Not mProtocol.IsConnected Then Throw New InvalidOperationException("SerialPort not connected.")

            Dim RetVal As Boolean
            RetVal = False
            ' True means a frame was sent and a reply frame came back. It does not mean the reader
            ' reported success, so callers still test Rsp.Status. Any exception during the
            ' exchange is logged and yields False, and Rsp may then be Nothing.
            Try
                If TxCmd(Cmd) Then
                    RetVal = RxRsp(Rsp, RspTimeOut_ms)
                End If
            Catch ex As Exception
                AppLogger.LogMsg(RenleTro.Logger.LogLevel.Critical, "Unhandled exception in MercuryComm.TxCmdRxRsp: {0}", ex.Message)
            End Try
            Return RetVal
        End Function
        ''' <summary>
        ''' Sends one frame. A send that reports failure clears mConnectionStatus and is logged.
        ''' Exceptions from the protocol object are logged and return False instead of propagating.
        ''' </summary>
        Protected Function TxCmd(Cmd As MercuryCmdFrame) As Boolean
            ' Returns True if successful
            ' Transmits command 
            If Not mProtocol.IsConnected Then Throw New InvalidOperationException("SerialPort not connected.")

            Dim RetVal As Boolean
            RetVal = False
            Try
                DebugPrintPayload("Tx Cmd", Cmd) 'Note:  This is a wrapper method

                RetVal = mProtocol.TxCommand(Cmd)

                ' Clearing the flag here makes IsConnected report False at once, before any reply
                ' wait starts.
                If Not RetVal Then
                    mConnectionStatus = False
                    AppLogger.LogMsg(RenleTro.Logger.LogLevel.Error, "TxCmd failure: {0}", Cmd.ToString)
                End If
            Catch ex As Exception
                AppLogger.LogMsg(RenleTro.Logger.LogLevel.Critical, "Unhandled exception in MercuryComm.TxCmd: {0}", ex.Message)
            End Try

            Return RetVal
        End Function
        ''' <summary>
        ''' Waits up to TimeOut_ms for one reply and tries to parse it into a response frame. Rsp
        ''' and mLastStatus are reset before waiting, so a stale reply or status from an earlier
        ''' command can never appear to answer this one.
        ''' </summary>
        Protected Function RxRsp(ByRef Rsp As MercuryRspFrame, TimeOut_ms As Integer) As Boolean
            If Not mProtocol.IsConnected Then Throw New InvalidOperationException("SerialPort not connected.")

            Dim RetVal As Boolean
            RetVal = False
            mLastStatus = StatusCode.UnknownError
            Rsp = Nothing
            Try
                ' TryCreate returns Nothing for a timeout or an unparsable reply. Both cases are
                ' handled as one failure in the Else branch.
                Rsp = MercuryRspFrame.TryCreate(mProtocol.RxResponse(TimeOut_ms))

                If Not Rsp Is Nothing Then
                    mConnectionStatus = True
                    DebugPrintPayload("Rx Rsp", Rsp)

                    RetVal = True
                    mLastStatus = Rsp.Status
                Else
                    ' A missing reply marks the link as not connected, and IsConnected stays False
                    ' until a later reply arrives.
                    mConnectionStatus = False
                    mLastStatus = StatusCode.UnknownError
                    AppLogger.LogMsg(LogLevel.Error, "Rx Rsp - Timeout")
                End If
            Catch ex As Exception
                AppLogger.LogMsg(RenleTro.Logger.LogLevel.Critical, "Unhandled exception in MercuryComm.TxCmdRxRsp: {0}", ex.Message)
            End Try

            Return RetVal
        End Function
        Protected Shared Sub DebugPrintPayload(Label As String, Frame As MercuryFrame)
        End Sub

#Region " IDisposable Support "
        Private disposedValue As Boolean ' To detect redundant calls
        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            ' Only managed cleanup is done: the protocol object is disposed when called through
            ' Dispose. The flag is set on every call, so a second Dispose does nothing.
            If Not Me.disposedValue Then
                If disposing Then
                    If Not mProtocol Is Nothing Then mProtocol.Dispose()
                End If

            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Finalization is suppressed after the managed cleanup, because the class holds no
            ' unmanaged resources of its own.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

#End Region


    End Class

End Namespace
