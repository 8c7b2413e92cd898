Imports RenleTro
Imports System.IO
Imports System.ServiceModel
Imports RenleTro.FTDI.FTDI
Imports System.Threading
Imports System.ComponentModel
Imports RenleTro.RFID.ThingMagic
Imports System.Threading.Thread
Imports System.Text.RegularExpressions
Imports RenleTro.RFID.EPCglobal
Imports RenleTro.Utility
Imports RenleTro.CabineTRACK.Alvinix
Imports System.Management


Namespace Global.AlnoRix
''' <summary>
''' Wraps one MXeControl and passes its events on as this class's events. A write goes through
''' StartWriteTag, and on success a short read confirms what was written.
''' </summary>
Public Class RG900_API

    ' The state texts that StateChange delivers (ReaderState), and display texts RG9Test also handles.
    Public Const CONNECTED As String = "Idle"
    Public Const READER_ERROR As String = "Faulted"
    Public Const DISCONNECTED As String = "Disconnected"
    Public Const ILLEGAL_READ As String = "Illegal Read"
    Public Const GOOD_READ As String = "Good Read"
    Public Const BAD_TAGS As String = "Bad Tags"

    Public mRG900Ctrl As MXeControl = Nothing
    Public RdrState As String = "Faulted"
    Private crApexRG900State As MXeControl.CtrlState = MXeControl.CtrlState.Faulted
    Private crApexFoundTag As RenleTro.RFID.ThingMagic.C1G2.RFIDTag = Nothing
    Private crApexFoundTagList As List(Of String)
    Private crApexIsConnected As Boolean = False
    Private crApexIsAutoScanning As Boolean = False
    Private crApexWriteTagData As RenleTro.RFID.EPCglobal.TDS.EPCEncoding = Nothing
    ''' <summary>
    ''' True only between a successful write response and the end of the read-back that checks it.
    ''' While it is set, the next batch of read tags is treated as the write check, and TagRead is
    ''' not raised for it.
    ''' </summary>
    Private wait_AutoScan_UntilIdleAndStop As Boolean = False
    Private crApexSerialNbrString As String = String.Empty

    '=========================================================================================================
    '  Reader Status Event
    '=========================================================================================================
    Public Delegate Sub TagReadDelegate(ByVal EPCHexStrings As List(Of String))
    Public Delegate Sub ConnectionStatusChangedDelegate(ByVal IsConnected As Boolean)
    Public Delegate Sub StateChangeDelegate(ByVal sender As RG900_API, ByVal Status As String)
    Public Delegate Sub WriteDataResponseDelegate(ByVal sender As RG900_API, ByVal Status As Boolean, ByVal DataWritten() As UShort, ByVal FailedMsg As String)
    Public Delegate Sub RFIDProcessTimeoutDelegate(ByVal sender As RG900_API)
    Public Delegate Sub ReaderInformationChangeDelegate(ByVal sender As RG900_API, ByVal ReaderInfo As ReaderInformation)
    Public Delegate Sub ReaderChipIdChangeDelegate(ByVal sender As RG900_API, ByVal ChipID As UInteger)

    Public Event TagRead As TagReadDelegate
    Public Event ConnectionStatusChanged As ConnectionStatusChangedDelegate
    Public Event StateChange As StateChangeDelegate
    Public Event WriteDataResponse As WriteDataResponseDelegate
    Public Event RFIDProcessTimeout As RFIDProcessTimeoutDelegate
    Public Event ReaderInformationChange As ReaderInformationChangeDelegate
    Public Event ReaderChipIdChange As ReaderChipIdChangeDelegate
    Dim ResetEvent As New ManualResetEvent(New Boolean)
    Private wh As WaitHandle

    '=========================================================================================================
    '  Reader Status Property
    '=========================================================================================================
    ' - Is the control connected to the reader
    Public ReadOnly Property isConnected() As Boolean
        Get
            ' Asked from the control on every read. Having no control counts as not connected.
            If (mRG900Ctrl Is Nothing) Then
                crApexIsConnected = False
            Else
                crApexIsConnected = mRG900Ctrl.IsConnected
            End If
            Return crApexIsConnected
        End Get
    End Property

    '=========================================================================================================
    '  Reader Auto-Scan Status Property
    '=========================================================================================================
    ' - Is the auto-scan enabled
    Public ReadOnly Property IsAutoScanning() As Boolean
        Get
            Return crApexIsAutoScanning
        End Get
    End Property

    '=========================================================================================================
    '  Reader Serial Number String Property
    '=========================================================================================================
    ' - RG900 S/N 
    Public ReadOnly Property ReaderSerialNumber() As String
        Get
            Return crApexSerialNbrString
        End Get
    End Property

    '=========================================================================================================
    '  Reader State String Property
    '=========================================================================================================
    ' - Return a string representing the current reader control state 
    Public ReadOnly Property ReaderState() As String
        Get
            ' Stopped and Faulted both report "Faulted". A state not listed here leaves the
            ' previous RdrState text in place.
            Select Case crApexRG900State
                Case MXeControl.CtrlState.ReadingTag
                    RdrState = "Reading"
                Case MXeControl.CtrlState.Idle
                    RdrState = "Idle"
                Case MXeControl.CtrlState.Stopped, MXeControl.CtrlState.Faulted
                    RdrState = "Faulted"
                Case MXeControl.CtrlState.Initializing
                    RdrState = "Initialize"
            End Select
            Return RdrState
        End Get
    End Property


    '=========================================================================================================
    '  GetAlvinixEPC()
    '=========================================================================================================
    ' - Creates AlvinixEPC and returns hex string
    Public Function GetAlvinixEPC(ByVal TagType As String, ByVal ItmType As String, ByVal RefNbr As String, ByVal LineNbr As String, ByVal SeqNbr As String) As String

        Dim crApexAlvinixHex As String = String.Empty

        Try
            Dim crApexAlvinixID = New Alvinix128(Alvinix128.FilterValues.SingleItem, TagType, ItmType, RefNbr, LineNbr, SeqNbr)

            crApexAlvinixHex = crApexAlvinixID.GetHexString()

        Catch ex As Exception
            ' Any failure to build the code from the item fields comes back as this one exception,
            ' with the cause as its inner exception.
            Throw New Exception("Unable to generate a Alvinix EPC for the specified Item.", ex)
        End Try

        Return crApexAlvinixHex
    End Function

    '=========================================================================================================
    '  Starts the RFID Reader Control
    '=========================================================================================================
    ' - Starts up and configures RG900 for RFID tag reads
    Public Sub Startup_RFIDReader()

        Try
            'register the Alvinix tagtype factory
            RenleTro.CabineTRACK.Alvinix.Alvinix128Factory.Register()

            '- Get and set the Serial Number of the Reader
            Get_RFIDReaderSerialNumber()

            'Shutdown RFID Reader Control if already running
            If mRG900Ctrl IsNot Nothing Then
                ' First a graceful shutdown with up to 2000 ms of wait.
                mRG900Ctrl.ShutdownWithWait(2000)

                'safer to sleep
                If (mRG900Ctrl.IsRunning) Then
                    ' If it is still running, wait another 2 s and then force Shutdown.
                    System.Threading.Thread.Sleep(2000)
                    mRG900Ctrl.Shutdown()
                End If
                mRG900Ctrl = Nothing

            End If

            ' Create a new control and wire it up
            mRG900Ctrl = New MXeControl()

            ' The handlers are attached before Start() is called, so events raised once the
            ' control starts reach this class.
            AddHandler mRG900Ctrl.RFIDTagsRead, AddressOf Me_TagRead
            AddHandler mRG900Ctrl.StatusChange, AddressOf Me_StatusChange
            AddHandler mRG900Ctrl.ConnectionStatusChanged, AddressOf Me_ConnectionStatusChanged
            AddHandler mRG900Ctrl.WriteDataResponse, AddressOf Me_WriteDataResponse
            AddHandler mRG900Ctrl.RFIDProcessTimeout, AddressOf Me_RFIDProcessTimeout
            AddHandler mRG900Ctrl.ReaderInformationChange, AddressOf Me_ReaderInformationChange

            ' --------------------------------------------------
            ' Set our initial operational configs 
            ' --------------------------------------------------

            If crApexSerialNbrString <> String.Empty Then
                ' - from WIN7 
                mRG900Ctrl.SerialNumber = crApexSerialNbrString
            ElseIf App.Configuration.RG900_SerialNumber <> String.Empty Then
                ' - If already saved then use it.
                mRG900Ctrl.SerialNumber = App.Configuration.RG900_SerialNumber
            End If

            ' Always antenna 1. The power comes from configuration in dBm, and SetReaderPower
            ' changes it there.
            mRG900Ctrl.Antenna = RenleTro.RFID.ThingMagic.Antennas.Antenna1
            mRG900Ctrl.TxPower = App.Configuration.RG900_TxPower_dBm


            ' If we have a serial number, start the control
            If mRG900Ctrl.SerialNumber IsNot Nothing AndAlso mRG900Ctrl.SerialNumber <> String.Empty Then
                ' If something in the XML config wants a specific reader, we'll use that, otherwise it resets to the only one found
                ' and replaces the XML config.
                mRG900Ctrl.Start()
            Else
                ' Reached when neither the FTDI device list nor the configuration gave a serial
                ' number.
                Throw New Exception("Cannot find an RG900 Reader to connect to.")
            End If

        Catch ex As Exception
            Throw New Exception("Unable to startup RFID Reader", ex)
        End Try


    End Sub

    '=========================================================================================================
    '  Shuts Down the RFID Reader Control
    '=========================================================================================================
    ' - Disables the auto-scan and shuts down the RFID Reader
    Public Sub ShutdownReader()

        Try
            'turn off autoscan
            Disable_RFIDAutoScan()

            'Shutdown RFID Reader Control if already running
            If mRG900Ctrl IsNot Nothing Then
                ' go ahead and unhook the events before going down
                RemoveHandler mRG900Ctrl.RFIDTagsRead, AddressOf Me_TagRead
                ' The handlers are removed before shutdown, so events raised while shutting down
                ' no longer reach this class.
                RemoveHandler mRG900Ctrl.StatusChange, AddressOf Me_StatusChange
                RemoveHandler mRG900Ctrl.ConnectionStatusChanged, AddressOf Me_ConnectionStatusChanged
                RemoveHandler mRG900Ctrl.WriteDataResponse, AddressOf Me_WriteDataResponse
                RemoveHandler mRG900Ctrl.RFIDProcessTimeout, AddressOf Me_RFIDProcessTimeout
                RemoveHandler mRG900Ctrl.ReaderInformationChange, AddressOf Me_ReaderInformationChange

                mRG900Ctrl.ShutdownWithWait(200)
                mRG900Ctrl = Nothing
            End If

        Catch ex As Exception
            Throw New Exception("Unable to Shutdown RFID Reader", ex)
        End Try

    End Sub


    '=========================================================================================================
    '  Sets the RFID Reader RX Power
    '=========================================================================================================
    ' - Sets the RF Power level
    Public Sub SetReaderPower(ByVal TxPower As Double)

        Try
            ' The power is applied by a full restart: shut down, save the new value, then start
            ' again so Startup reads it into TxPower. If the restart fails, the new value is
            ' already saved.
            ShutdownReader()
            App.Configuration.RG900_TxPower_dBm = TxPower
            App.Configuration.Write()
            Startup_RFIDReader()
        Catch ex As Exception
            Throw New Exception("Unable to change reader power level.", ex)
        End Try

    End Sub


    '=========================================================================================================
    '  Starts the RFID Reader Control Write Tag
    '=========================================================================================================
    ' - Disables the auto-scan and starts writing the tag
    Public Sub StartWriteTag(ByVal TimeOut_ms As Integer, ByVal TagDataToWrite As String)

        Try
            Dim tagData As RenleTro.RFID.EPCglobal.TDS.EPCEncoding = Nothing

            tagData = TryParseHex(TagDataToWrite)

            ' Any running scan is stopped first, and IsAutoScanning reads False afterwards.
            Disable_RFIDAutoScan()

            ' TryParseHex gives Nothing for blank or unparsable hex. The call then throws, and the
            ' error is rethrown wrapped below.
            crApexWriteTagData = tagData
            mRG900Ctrl.StartWriteTag(TimeOut_ms, tagData.GetFullData)


        Catch ex As Exception
            Throw New Exception("Unable to Startup RFID Reader Write Tag", ex)
        End Try

    End Sub


    '=========================================================================================================
    '  Starts the RFID Reader Control Write Tag
    '=========================================================================================================
    ' - Disables the auto-scan and starts writing the tag
    Public Sub StartWriteTag(ByVal TimeOut_ms As Integer, ByVal FullData() As UShort)

        Try
            Disable_RFIDAutoScan()
            crApexWriteTagData = TDS.EPCEncodingFactory.Create(FullData(0), FullData.Skip(1).ToArray)
            mRG900Ctrl.StartWriteTag(TimeOut_ms, FullData)
        Catch ex As Exception
            Throw New Exception("Unable to Startup RFID Reader Write Tag", ex)
        End Try

    End Sub


    '=========================================================================================================
    '  Starts the RFID Reader Control Write Tag
    '=========================================================================================================
    ' - Starts writing the specified tag
    Public Sub StartWriteTag(ByVal TimeOut_ms As Integer, ByVal Tag As Alvinix128)

        Try
            If Tag IsNot Nothing Then

                ' This encoding is kept as the expected value that the read-back after a
                ' successful write is compared with.
                crApexWriteTagData = TDS.EPCEncodingFactory.Create(128, Tag.ProtocolControl, Tag.GetEPCData())
                mRG900Ctrl.StartWriteTag(TimeOut_ms, Tag.GetFullData())
            Else
                RaiseEvent WriteDataResponse(Me, False, Nothing, "Unable to decode or locate the specified tag.")
            End If


        Catch ex As Exception
            Throw New Exception("Unable to Startup RFID Reader Write Tag", ex)
        End Try

    End Sub


    '=========================================================================================================
    '  Starts the RFID Reader Control Write Tag
    '=========================================================================================================
    ' -
    Public Sub StartWriteTag(ByVal TimeOut_ms As Integer, ByVal TagType As String, ByVal Item_Type As String, ByVal Reference_Nbr As String, ByVal Line_Nbr As String, ByVal Sequence_Nbr As String)

        Try
            Dim TagToWrite As New Alvinix128(Alvinix128.FilterValues.SingleItem, TagType, Item_Type, Reference_Nbr, Line_Nbr, Sequence_Nbr)

            If TagToWrite IsNot Nothing Then
                crApexWriteTagData = TDS.EPCEncodingFactory.Create(128, TagToWrite.ProtocolControl, TagToWrite.GetEPCData())
                mRG900Ctrl.StartWriteTag(TimeOut_ms, TagToWrite.GetFullData())
            Else
                RaiseEvent WriteDataResponse(Me, False, Nothing, "Unable to decode or locate the specified tag.")
            End If

        Catch ex As Exception
            Throw New Exception("Unable to Startup RFID Reader Write Tag", ex)
        End Try

    End Sub


    '=========================================================================================================
    '  Starts the RFID Reader Control Write Tag
    '=========================================================================================================
    ' - 
    Public Sub StartWriteTag(ByVal TimeOut_ms As Integer, ByVal TagType As String, ByVal SerialNbr As String)

        Try
            Dim TagToWrite As New Alvinix128(Alvinix128.FilterValues.SingleItem, TagType, SerialNbr)

            If TagToWrite IsNot Nothing Then
                crApexWriteTagData = TDS.EPCEncodingFactory.Create(128, TagToWrite.ProtocolControl, TagToWrite.GetEPCData())
                mRG900Ctrl.StartWriteTag(TimeOut_ms, TagToWrite.GetFullData())
            Else
                RaiseEvent WriteDataResponse(Me, False, Nothing, "Unable to decode or locate the specified tag.")
            End If

        Catch ex As Exception
            Throw New Exception("Unable to Startup RFID Reader Write Tag", ex)
        End Try

    End Sub


    '=========================================================================================================
    '  Starts the RFID Reader Control Write ASCII String
    '=========================================================================================================
    ' - Write the specified string into the first 16 characters of the TID
    Public Sub StartWriteAsciiTag(ByVal Timeout_ms As Integer, ByVal AsciiString As String)

        Try
            Dim RawData = AsciiStringTo_UShortArray(AsciiString)

            If RawData IsNot Nothing Then
                mRG900Ctrl.StartWriteTag(Timeout_ms, RawData)
            Else
                RaiseEvent WriteDataResponse(Me, False, Nothing, "Unable to decode the specified ASCII string into the proper data format.")
            End If

        Catch ex As Exception
            Throw New Exception("Unable to Startup RFID Reader Write ASCII String", ex)
        End Try

    End Sub

    '=========================================================================================================
    '  Get and Set the Serial Number of the Reader
    '=========================================================================================================
    ' - Get the Reader Serial Number from FTDI device information
    Private Sub Get_RFIDReaderSerialNumber()

        Try
            ' Get the FTDI Device List
            Dim devs As List(Of DeviceInfo) = Nothing
            Dim ftStatus As StatusCode = StatusCode.OK

            ' The serial number from the device list takes precedence over the configured one in
            ' Startup_RFIDReader.
            If (RenleTro.FTDI.FTDIUSBPort.GetDeviceList(devs, ftStatus)) Then  ' get all the devices attached

                ' Look through the attached devices and get the RG900 Serial Number from FTDI device list
                For Each dev As DeviceInfo In devs

                    If dev.ID = MercuryComm.FTDIUSB_PID Then 'See .h file for FT2232C chip: #define PID_RG900 0x403A629

                        ' With several matching devices attached, the last one in the list wins.
                        crApexSerialNbrString = dev.SerialNumber

                        '- Get/Set SerialNumber when creating an RFID Reader Control
                        If App.Configuration.RG900_SerialNumber.Trim() = String.Empty Then
                            ' The configuration is written only when it is blank, so a saved
                            ' serial number is never replaced here.
                            App.Configuration.RG900_SerialNumber = crApexSerialNbrString
                            App.Configuration.Write()
                        End If

                    End If

                Next
            End If

        Catch ex As Exception
            Throw New Exception("Unable to get RFID Reader Serial Number", ex)
        End Try

    End Sub


    '=========================================================================================================
    '  ASCII to 16-Bit Word Array
    '=========================================================================================================
    ' - Set an array of 16-bit words (to write) from ASCII string
    Private Function AsciiStringTo_UShortArray(ByVal text As String) As UShort()

        Dim crApexArray As UShort() = Nothing

        Try
            ' A blank or all-space string returns Nothing. The caller then raises a failed
            ' WriteDataResponse instead of writing.
            If String.IsNullOrEmpty(text.Trim) Then
                Exit Function
            End If

            Dim AsciiStr As String = text.Trim()
            Dim AsciiStrLen As Integer = AsciiStr.Length()

            ' bytes to write: 8 x 16-bit words = 16 x Bytes in a single WriteAscii
            Dim wordsToWrite As Integer = 8
            Dim iTID_dataLen As UInteger = wordsToWrite        ' Length of TID in words
            Dim PID As UShort = &H4000                          ' 0b0100000000000000
            Dim OID As UShort = &H5FC0                          ' 0b0101111111000000
            Dim pData As String = String.Empty
            Dim paddedText As String = String.Empty

            ' ------------------------------------------------------------------------------------------
            ' The string to send needs to be filled out in a 16-char string:
            '       pData = UTF8 data passed in
            ' ------------------------------------------------------------------------------------------
            If AsciiStrLen > 16 Then           '  If string is longer than 16 chars - use only the first chars
                pData = AsciiStr.Substring(0, wordsToWrite * 2)
            Else
                pData = text.Trim()
            End If

            '" " is the default padding character already.
            paddedText = pData.PadLeft(wordsToWrite * 2, " "c)        '  16-char string

            ' - Get UTF8 to pass in to a byte reader textBytes
            Dim textBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(paddedText)
            ' The text is padded on the left with spaces to 16 characters. For example, "AB"
            ' becomes 14 spaces followed by "AB". Characters outside ASCII take more than one
            ' UTF-8 byte, and only the first 16 bytes are read below.
            Dim wordReader As New ByteReader(textBytes)
            ' Eight 16-bit words use exactly the first 16 bytes of the buffer.
            Dim dataArray As UShort() = wordReader.ReadUInt16Array(wordsToWrite)

            ' 8 words x 16 bits = a 128-bit encoding. Its full data, including the PID header
            ' word, is what gets written.
            crApexWriteTagData = TDS.EPCEncodingFactory.Create(wordsToWrite * 16, PID, dataArray)
            crApexArray = crApexWriteTagData.GetFullData()

        Catch ex As Exception
            Throw New Exception("Unable to convert ASCII string into 16-bit word array", ex)
        End Try

        Return crApexArray

    End Function

    '=========================================================================================================
    '  TryParse EPC Encoding Hex
    '=========================================================================================================
    ' - Parses a string of Hex characters into an EPC encoding
    Private Function TryParseHex(ByVal hex As String) As TDS.EPCEncoding

        Dim ret_data As TDS.EPCEncoding = Nothing

        Try
            If String.IsNullOrEmpty(hex.Trim) Then
                Exit Function
            End If

            ' On a failed parse, ret_data stays Nothing. Exceptions are swallowed too, so callers
            ' only ever see Nothing for bad input.
            TDS.EPCEncodingFactory.TryParseHex(hex, ret_data)

        Catch ex As Exception
            ret_data = Nothing
        End Try

        Return ret_data

    End Function


    '=========================================================================================================
    '  Enables the RFID Reader Control Scan
    '=========================================================================================================
    ' - Enables auto scan function
    Public Sub Enable_RFIDAutoScan()

        ' A continuous read is only started on a control that is connected and idle.
        If mRG900Ctrl IsNot Nothing AndAlso mRG900Ctrl.IsConnected AndAlso mRG900Ctrl.IsIdle Then
            mRG900Ctrl.StartReadTag(-1)
        End If

        ' Set even when no read was started. IsAutoScanning therefore reports that a scan was
        ' asked for, not that the reader is reading.
        crApexIsAutoScanning = True

    End Sub

    '=========================================================================================================
    '  Disables the RFID Reader Control Scan
    '=========================================================================================================
    ' - Disables auto scan function
    Public Sub Disable_RFIDAutoScan()

        ' The state checked here is the last one reported through Me_StatusChange, not one queried
        ' from the reader.
        If mRG900Ctrl IsNot Nothing AndAlso mRG900Ctrl.IsConnected AndAlso crApexRG900State = MXeControl.CtrlState.ReadingTag Then
            mRG900Ctrl.StopReadTag()
        End If

        ' Cleared even when no stop was sent, for example when there is no control or it is not
        ' connected.
        crApexIsAutoScanning = False

    End Sub

    '=========================================================================================================
    '  Me_TagRead
    '=========================================================================================================
    ' - Handles the RFID tags detected by the RFID reader
    Private Sub Me_TagRead(ByVal ctrl As MXeControl, ByVal rfidTags As List(Of RenleTro.RFID.ThingMagic.C1G2.RFIDTag))

        Try
            Add_RFIDTag_Tolist(rfidTags)


        Catch ex As Exception
            Throw New Exception("Unable to open port.", ex)
        End Try

    End Sub


    '----------------------------------------------------------------------------
    '
    Private Sub Add_RFIDTag_Tolist(ByVal rfidtags As List(Of RenleTro.RFID.ThingMagic.C1G2.RFIDTag))

        If wait_AutoScan_UntilIdleAndStop = False Then

            ' An empty batch raises no TagRead, so subscribers keep the last list they were given.
            If rfidTags.Count > 0 Then

                ' Each batch gets a new list, so a list already handed to TagRead subscribers is
                ' not changed by later reads.
                crApexFoundTagList = New List(Of String)
                crApexFoundTagList.Clear()  '  Clear the list before scanning

                For Each aTag In rfidTags
                    crApexFoundTagList.Add(aTag.FullEPCHexString)
                Next

                RaiseEvent TagRead(crApexFoundTagList)
            End If

        Else
            'Done writing and now verifying with a single read
            Try
                If rfidTags.Count = 0 Then
                    ' The write check needs exactly one tag in range. With zero or with several, it
                    ' throws out of the event handler and sends no WriteDataResponse; the read is
                    ' stopped all the same.
                    Throw New Exception("No tag found.")
                ElseIf rfidTags.Count > 1 Then
                    Throw New Exception("Found more than one tag in range.")
                Else
                    ' rfidTags.Count = 1 - found only one tag in range
                    Dim readTag As RenleTro.RFID.ThingMagic.C1G2.RFIDTag = rfidTags(0)
                    ' The match must be exact against the full hex string of the encoding saved by the
                    ' last write. The protocol control bits count as well as the EPC.
                    If readTag.FullEPCHexString = crApexWriteTagData.GetHexStringFull Then
                        RaiseEvent WriteDataResponse(Me, True, crApexWriteTagData.GetEPCData, "")
                    Else
                        RaiseEvent WriteDataResponse(Me, False, crApexWriteTagData.GetEPCData, "Found different TID.")
                        Throw New Exception("EPC on the detected tag does not match expected TID.")
                    End If

                End If
            Finally
                ' Hold on there big boy, before we do this again - stop auto read first.
                mRG900Ctrl.StopReadTag()
                ' The flag is cleared only after StopReadTag, whether the check passed or threw, so
                ' later batches go back to normal TagRead reporting.
                wait_AutoScan_UntilIdleAndStop = False
            End Try

        End If


    End Sub



    '=========================================================================================================
    '  Me_StatusChange
    '=========================================================================================================
    ' - Raise an event with a message string indicating the current state of the RFID reader
    Private Sub Me_StatusChange(ByVal ctrl As MXeControl, ByVal state As MXeControl.CtrlState)

        Try
            crApexRG900State = state
            ' The stored state is updated before the event, so handlers that read ReaderState see
            ' the new value.
            RaiseEvent StateChange(Me, ReaderState)

        Catch ex As Exception
            Throw New Exception("Unable to change status state.", ex)
        End Try

    End Sub


    '=========================================================================================================
    '  Me_ConnectionStatusChanged
    '=========================================================================================================
    ' - Change the connection status
    Private Sub Me_ConnectionStatusChanged(ByVal isConnected As Boolean)

        Try
            ' This cache is only a snapshot. The isConnected property overwrites it from the
            ' control each time it is read.
            crApexIsConnected = isConnected
            RaiseEvent ConnectionStatusChanged(isConnected)

        Catch ex As Exception
            Throw New Exception("unable to change connection status.", ex)
        End Try

    End Sub

    '=========================================================================================================
    '  Me_WriteDataResponse
    '=========================================================================================================
    ' - Process write tag data status
    Private Sub Me_WriteDataResponse(ByVal ctrl As MXeControl, ByVal wasSuccessful As Boolean, ByVal newData() As UShort, ByVal errorMessage As String)

        Try
            ' Subscribers get the reader's own write result first. After a successful write, a
            ' second WriteDataResponse follows from the read-back check.
            RaiseEvent WriteDataResponse(Me, wasSuccessful, newData, errorMessage)
            If wasSuccessful Then
                ' This flag must be set before StartReadTag(1000) is called. That way the batch
                ' this read returns goes to the check branch of Add_RFIDTag_Tolist and not to
                ' TagRead.
                wait_AutoScan_UntilIdleAndStop = True
                mRG900Ctrl.StartReadTag(1000)
            End If

        Catch ex As Exception
            Throw New Exception("Unable to change connection status.", ex)
        End Try

    End Sub

    Private Sub Me_RFIDProcessTimeout(ByVal ctrl As MXeControl)
        ProcessTimeOut()
    End Sub

    Private Sub Me_ReaderInformationChange(ByVal ctrl As MXeControl, ByVal ReaderInfo As ReaderInformation)
        On_ReaderInformationChange(Me, ReaderInfo)
    End Sub

    '=========================================================================================================
    '  ProcessTimeOut
    '=========================================================================================================
    ' - Process Time-out
    Private Sub ProcessTimeOut()

        Try
            RaiseEvent RFIDProcessTimeout(Me)
            ' RFIDProcessTimeout is raised first, so subscribers learn of the timeout even when
            ' the write check then throws. The flag is cleared first, so later batches go back to
            ' TagRead reporting.
            Dim WasWaiting As Boolean = wait_AutoScan_UntilIdleAndStop
            wait_AutoScan_UntilIdleAndStop = False
            If WasWaiting Then
                Throw New Exception("No tag found.")
            End If
        Catch ex As Exception
            Throw New Exception("Signal Time-out errors.", ex)
        End Try

    End Sub


    '=========================================================================================================
    '  On_ReaderInformationChange
    '=========================================================================================================
    ' - Process Reader Information 
    Private Sub On_ReaderInformationChange(ByVal sender As RG900_API, ByVal ReaderInfo As ReaderInformation)

        Try
            RaiseEvent ReaderInformationChange(Me, ReaderInfo)

        Catch ex As Exception
            Throw New Exception("Signal Time-out errors.", ex)
        End Try

    End Sub


    '=========================================================================================================
    '  On_ReaderChipIdChange
    '=========================================================================================================
    ' - Processes Chip ID
    Private Sub On_ReaderChipIdChange(ByVal sender As RG900_API, ByVal ChipID As UInteger)

        Try
            RaiseEvent ReaderChipIdChange(Me, ChipID)

        Catch ex As Exception
            Throw New Exception("Signal ChipId change errors.", ex)
        End Try

    End Sub

End Class
End Namespace
