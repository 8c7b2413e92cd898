' STAND-IN: the Mercury M5e-type module on the RG900's board, simulated for the FTDI driver
' stand-in (stubs/FTDI.vb). It reads command frames at its link rate (9600 baud 8N1 at power-up;
' bytes sent at another rate are lost) and answers each from its own state: the running program
' (bootloader or application), the link rate, the settings (each getter gives back what its setter
' was given, the power-up value until then), two flash sectors, the tag buffer with its read and
' write indices, the tags in the field with their EPC bank, TID, reserved bank and lock bits, and
' the RF on time. It never sends unsolicited bytes.
' Verify Image CRC checks the application sector: its last two bytes must hold
' the Mercury CRC (MercuryFrame.CalcCRC) of all the bytes before them, high byte first.
' The tags come from the file that RG900_TAGS names; stubs/rg900-tags.txt gives the line format.
Imports RenleTro.RFID.ThingMagic
Imports RenleTro.RFID.ThingMagic.C1G2
Imports RenleTro.Utility

Namespace FTDI
    Friend Class M5eModule

        ''' <summary>
        ''' One tag in the field.
        ''' </summary>
        Private Class Tag
            ''' <summary>Word 1 of the EPC bank (the PC) onward; the PC tells how many EPC words are read.</summary>
            Public EPCBank As List(Of UShort)
            Public TID As UShort()
            ''' <summary>Kill password (words 0-1), access password (words 2-3).</summary>
            Public Reserved As UShort() = New UShort(3) {}
            Public Dead As Boolean
            ''' <summary>
            ''' The lock bits in force, as in the Gen2 lock payload: from bit 9 down, a write-lock and a
            ''' permalock bit each for the kill password, access password, EPC, TID and User.
            ''' </summary>
            Public Locks As UShort

            ''' <summary>The write-lock bits that cover each bank; both passwords cover the reserved bank.</summary>
            Private Shared ReadOnly WRITE_LOCKS As UShort() = {&H280, &H20, &H8, &H2}

            Public Function PC() As UShort
                Return EPCBank(0)
            End Function

            Public Function EPC() As UShort()
                Return EPCBank.Skip(1).Take(PC() >> 11).ToArray
            End Function

            ''' <summary>The Gen2 CRC-16 of PC and EPC (polynomial 1021, start FFFF, inverted).</summary>
            Public Function CRC() As UShort
                Dim Value As Integer = &HFFFF
                For Each Word As UShort In {PC()}.Concat(EPC())
                    For Bit As Integer = 15 To 0 Step -1
                        Dim Carry As Integer = ((Value >> 15) Xor (Word >> Bit)) And 1
                        Value = ((Value << 1) And &HFFFF) Xor (Carry * &H1021)
                    Next
                Next
                Return Value Xor &HFFFF
            End Function

            Public Function Bank(Which As MemoryBank) As UShort()
                Select Case Which
                    Case MemoryBank.Reserved : Return Reserved
                    Case MemoryBank.EPC : Return {CRC(), PC()}.Concat(EPC()).ToArray
                    Case MemoryBank.TID : Return TID
                    Case Else : Return {}
                End Select
            End Function

            ''' <summary>Whether Length bits of the bank from bit Pointer on equal the mask.</summary>
            Public Function Matches(Which As MemoryBank, Pointer As UInteger, Length As Integer, Mask As Byte()) As Boolean
                Dim Words As UShort() = Bank(Which)
                If Pointer + Length > Words.Length * 16 Then Return False
                For i As Integer = 0 To Length - 1
                    Dim Bit As Integer = Pointer + i
                    If ((Words(Bit \ 16) >> (15 - Bit Mod 16)) And 1) <> ((Mask(i \ 8) >> (7 - i Mod 8)) And 1) Then Return False
                Next
                Return True
            End Function

            ''' <summary>
            ''' The reserved bank and the EPC bank from word 1 (the PC) on take writes, unless their
            ''' write-lock bit is set (the access password does not lift it).
            ''' </summary>
            Public Function Write(Which As MemoryBank, Pointer As UInteger, Words As UShort()) As MercuryComm.StatusCode
                If Which <= MemoryBank.User AndAlso (Locks And WRITE_LOCKS(Which)) <> 0 Then Return MEMORY_LOCKED
                If Which = MemoryBank.Reserved AndAlso Pointer + Words.Length <= 4 Then
                    Words.CopyTo(Reserved, Pointer)
                ElseIf Which = MemoryBank.EPC AndAlso Pointer >= 1 AndAlso Pointer + Words.Length <= 33 Then
                    For i As Integer = 0 To Words.Length - 1
                        If Pointer - 1 + i < EPCBank.Count Then EPCBank(Pointer - 1 + i) = Words(i) Else EPCBank.Add(Words(i))
                    Next
                Else
                    Return MercuryComm.StatusCode.InvalidAddress
                End If
                Return MercuryComm.StatusCode.Success
            End Function
        End Class

        ''' <summary>
        ''' One record of the tag buffer: the tag's EPC as read, and the data of an embedded read.
        ''' </summary>
        Private Class Record
            Public PC As UShort
            Public EPC As UShort()
            Public CRC As UShort
            Public Data As UShort()
        End Class

        ''' <summary>Bootloader version, hardware version, firmware date (YYYYMMDD), firmware version, protocols (Gen2).</summary>
        Private Shared ReadOnly VERSION_RECORD As UInteger() = {&H9030200UI, &H0UI, &H20090315UI, &H1030100UI, &H10UI}
        Private Const SERIAL_NUMBER As String = "M5E-0001"
        Private Const RSSI_DBM As SByte = -56
        Private Const TEMPERATURE_C As Byte = 31
        Private Const NOISE_FLOOR_DBM As SByte = -90
        Private Const MAX_POWER_CDBM As UShort = 3000
        Private Const SECTOR_SIZE As Integer = &H10000
        ''' <summary>Statuses MercuryComm has no name for.</summary>
        Private Const MEMORY_LOCKED As MercuryComm.StatusCode = CType(&H424, MercuryComm.StatusCode)
        Private Const INVALID_IMAGE_CRC As MercuryComm.StatusCode = CType(&H200, MercuryComm.StatusCode)

        Private mProgram As ProgramCodes = ProgramCodes.Bootloader_M5e
        Private mBaudRate As Integer = 9600
        Private ReadOnly mInput As New List(Of Byte)
        Private ReadOnly mField As New List(Of Tag)
        Private mFieldFile As String
        Private ReadOnly mBuffer As New List(Of Record)
        Private mReadIndex As Integer
        ''' <summary>The RF on time: the timeouts of the tag commands run.</summary>
        Private mRFOnTime_ms As Long

        ' Settings, at their power-up values. The hop table holds the NA channels in kHz.
        Private mAntennaPorts As Byte() = {1, 1}
        Private mSearchList As Byte() = {1, 1}
        Private mReadPower As UShort = MAX_POWER_CDBM
        Private mWritePower As UShort = MAX_POWER_CDBM
        Private mProtocol As UShort = ApplicationProtocol.Gen2
        Private mRegion As RegionCodes = RegionCodes.NA
        Private mHopTable As UInteger() = Enumerable.Range(0, 50).Select(Function(i) CUInt(902750 + 500 * i)).ToArray
        Private mHopTime_ms As UInteger = 400
        Private ReadOnly mOutputs As Boolean() = {False, False}
        Private mPowerMode As PowerMode = PowerMode.Full
        Private mUserMode As Byte
        ''' <summary>Reader configuration by key, protocol configuration by protocol and parameter; 0 when never set.</summary>
        Private ReadOnly mReaderConfig As New Dictionary(Of Byte, Byte)
        Private ReadOnly mProtocolConfig As New Dictionary(Of UShort, Byte)

        ''' <summary>The flash sectors; at power-up erased, the application one sealed with its CRC.</summary>
        Private ReadOnly mFlash As New Dictionary(Of FlashMemorySector, Byte()) From {
            {FlashMemorySector.Application, Sealed(Erased())}, {FlashMemorySector.UserMemory, Erased()}}

        ''' <summary>
        ''' Loads the tags from Path when it is another file than the one loaded; no path or no
        ''' file gives an empty field.
        ''' </summary>
        Public Sub LoadField(Path As String)
            If Path = mFieldFile Then Return
            mFieldFile = Path
            mField.Clear()
            If String.IsNullOrEmpty(Path) OrElse Not IO.File.Exists(Path) Then Return
            For Each Line As String In IO.File.ReadAllLines(Path)
                Dim Words As UShort() = Line.Split("#"c)(0).Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries) _
                                            .Select(Function(Word) Convert.ToUInt16(Word, 16)).ToArray
                If Words.Length = 0 Then Continue For
                Dim EPCWords As Integer = Words(0) >> 11
                mField.Add(New Tag With {.EPCBank = Words.Take(1 + EPCWords).ToList, .TID = Words.Skip(1 + EPCWords).ToArray})
            Next
        End Sub

        ''' <summary>
        ''' Takes the bytes the host sent at its line settings and returns the replies to the whole
        ''' frames among them. A frame with a bad CRC gets no reply.
        ''' </summary>
        Public Function Receive(Data As Byte(), BaudRate As Integer, LineIs8N1 As Boolean) As Byte()
            Dim Replies As New List(Of Byte)
            If BaudRate <> mBaudRate OrElse Not LineIs8N1 Then
                mInput.Clear()
                Return Replies.ToArray
            End If
            mInput.AddRange(Data)
            Do
                Dim Start As Integer = mInput.IndexOf(MercuryFrame.HEADER)
                mInput.RemoveRange(0, If(Start < 0, mInput.Count, Start))
                ' Header, length, opcode, data and CRC.
                If mInput.Count < 2 OrElse mInput.Count < mInput(1) + 5 Then Exit Do
                Dim Frame As Byte() = mInput.GetRange(0, mInput(1) + 5).ToArray
                mInput.RemoveRange(0, Frame.Length)
                Dim Reader As New ByteReader(ArrayEx.GetSubset(Frame, Frame.Length - 2, 2))
                If Reader.ReadUInt16 = MercuryFrame.CalcCRC(Frame, 1, Frame.Length - 3) Then
                    Replies.AddRange(Answer(Frame(2), ArrayEx.GetSubset(Frame, 3, Frame(1))).ToBytes)
                End If
            Loop
            Return Replies.ToArray
        End Function

        Private Function Answer(Opcode As CommandOpcode, Data As Byte()) As MercuryRspFrame
            Dim Reader As New ByteReader(Data)
            Dim Reply As New ByteWriter
            Dim Status As MercuryComm.StatusCode = MercuryComm.StatusCode.Success
            Try
                Select Case Opcode
                    Case CommandOpcode.GetCurrentProgram
                        Reply.Write(CByte(mProgram))
                    Case CommandOpcode.GetBootLoaderVersion
                        Reply.Write(VERSION_RECORD)
                    Case CommandOpcode.StartBootLoader
                        mProgram = ProgramCodes.Bootloader_M5e
                    Case CommandOpcode.BootFirmwareImage
                        mProgram = ProgramCodes.Application_M5e
                    Case CommandOpcode.SetBaudRate
                        ' The reply is already computed at the old rate; the next bytes come at the new one.
                        Dim Rate As Integer = Reader.ReadUInt32
                        If [Enum].IsDefined(GetType(BaudRateValue), Rate) Then mBaudRate = Rate Else Status = MercuryComm.StatusCode.InvalidParameterValue
                    Case Else
                        If mProgram = ProgramCodes.Application_M5e Then
                            Status = AnswerApplication(Opcode, Data, Reader, Reply)
                        Else
                            Status = AnswerBootloader(Opcode, Reader, Reply)
                        End If
                End Select
            Catch ex As IO.EndOfStreamException
                Status = MercuryComm.StatusCode.WrongNumberOfData
                Reply = New ByteWriter
            End Try
            Return New MercuryRspFrame(Opcode, Status, Reply.Data)
        End Function

        ''' <summary>
        ''' The flash commands of the bootloader. Addresses count bytes from the start of the sector;
        ''' the passwords are not checked.
        ''' </summary>
        Private Function AnswerBootloader(Opcode As CommandOpcode, Reader As ByteReader, Reply As ByteWriter) As MercuryComm.StatusCode
            Dim Address As UInteger
            Dim Sector As Byte()
            Select Case Opcode
                Case CommandOpcode.ReadFlash
                    Address = Reader.ReadUInt32
                    Sector = FlashSector(Reader.ReadByte)
                    Dim Count As Integer = Reader.ReadByte * 2
                    If Sector Is Nothing OrElse Count > 255 Then Return MercuryComm.StatusCode.InvalidParameterValue
                    If Address + Count > SECTOR_SIZE Then Return MercuryComm.StatusCode.InvalidAddress
                    Reply.Write(ArrayEx.GetSubset(Sector, Address, Count))
                Case CommandOpcode.EraseFlashSector
                    Reader.ReadUInt32() ' Password
                    Sector = FlashSector(Reader.ReadByte)
                    If Sector Is Nothing Then Return MercuryComm.StatusCode.InvalidParameterValue
                    Erased().CopyTo(Sector, 0)
                Case CommandOpcode.WriteFlash
                    Reader.ReadUInt32() ' Password
                    Address = Reader.ReadUInt32
                    Sector = FlashSector(Reader.ReadByte)
                    Dim Bytes As Byte() = Reader.ReadBytes(Reader.BytesRemaining)
                    If Sector Is Nothing Then Return MercuryComm.StatusCode.InvalidParameterValue
                    If Address + Bytes.Length > SECTOR_SIZE Then Return MercuryComm.StatusCode.InvalidAddress
                    Bytes.CopyTo(Sector, Address)
                Case CommandOpcode.GetSectorSize
                    If FlashSector(Reader.ReadByte) Is Nothing Then Return MercuryComm.StatusCode.InvalidParameterValue
                    Reply.Write(CUInt(SECTOR_SIZE))
                Case CommandOpcode.VerifyImageCRC
                    If Not ImageVerifies() Then Return INVALID_IMAGE_CRC
                Case Else
                    Return MercuryComm.StatusCode.InvalidOpcode
            End Select
            Return MercuryComm.StatusCode.Success
        End Function

        ''' <summary>The sector of that number, or Nothing when the module has none.</summary>
        Private Function FlashSector(Which As FlashMemorySector) As Byte()
            Return If(mFlash.ContainsKey(Which), mFlash(Which), Nothing)
        End Function

        ''' <summary>An erased sector: every byte FF.</summary>
        Private Shared Function Erased() As Byte()
            Return Enumerable.Repeat(CByte(&HFF), SECTOR_SIZE).ToArray
        End Function

        ''' <summary>The sector with the CRC of the bytes before its last two in those two.</summary>
        Private Shared Function Sealed(Sector As Byte()) As Byte()
            Dim CRC As UShort = MercuryFrame.CalcCRC(Sector, 0, SECTOR_SIZE - 2)
            Sector(SECTOR_SIZE - 2) = CByte(CRC >> 8)
            Sector(SECTOR_SIZE - 1) = CByte(CRC And &HFF)
            Return Sector
        End Function

        Private Function ImageVerifies() As Boolean
            Dim Image As Byte() = mFlash(FlashMemorySector.Application)
            Return Image(SECTOR_SIZE - 2) * 256 + Image(SECTOR_SIZE - 1) = MercuryFrame.CalcCRC(Image, 0, SECTOR_SIZE - 2)
        End Function

        ''' <summary>
        ''' The commands of the application program. Setters check their data; the module takes any
        ''' power up to its maximum, 0 included.
        ''' </summary>
        Private Function AnswerApplication(Opcode As CommandOpcode, Data As Byte(), Reader As ByteReader, Reply As ByteWriter) As MercuryComm.StatusCode
            Select Case Opcode
                Case CommandOpcode.GetAvailableRegions
                    Reply.Write(CByte(RegionCodes.NA))
                Case CommandOpcode.GetAvailableReadProtocols
                    Reply.Write(CUShort(ApplicationProtocol.Gen2))
                Case CommandOpcode.GetModuleInfo
                    ' Option and flags, then the hardware version, or with flag &H40 the serial number.
                    Dim Options As Byte = Reader.ReadByte
                    Dim Flags As Byte = Reader.ReadByte
                    If Flags <> 0 AndAlso Flags <> &H40 Then Return MercuryComm.StatusCode.InvalidParameterValue
                    Reply.Write(New Byte() {Options, Flags})
                    If Flags = 0 Then
                        Reply.Write(VERSION_RECORD(1))
                    Else
                        Reply.Write(New Byte() {0, SERIAL_NUMBER.Length})
                        Reply.Write(Text.Encoding.ASCII.GetBytes(SERIAL_NUMBER))
                    End If
                Case CommandOpcode.SetCurrentRegion
                    If Reader.ReadByte <> RegionCodes.NA Then Return MercuryComm.StatusCode.InvalidParameterValue
                    mRegion = RegionCodes.NA
                Case CommandOpcode.GetCurrentRegion
                    Reply.Write(CByte(mRegion))
                Case CommandOpcode.SetTagProtocol
                    If Reader.ReadUInt16 <> ApplicationProtocol.Gen2 Then Return MercuryComm.StatusCode.InvalidParameterValue
                    mProtocol = ApplicationProtocol.Gen2
                Case CommandOpcode.GetTagProtocol
                    Reply.Write(mProtocol)
                Case CommandOpcode.SetReadTxPower, CommandOpcode.SetWriteTxPower
                    Dim Power As UShort = Reader.ReadUInt16
                    If Power > MAX_POWER_CDBM Then Return MercuryComm.StatusCode.InvalidParameterValue
                    If Opcode = CommandOpcode.SetReadTxPower Then mReadPower = Power Else mWritePower = Power
                Case CommandOpcode.GetReadTxPower, CommandOpcode.GetWriteTxPower
                    ' Option 1 adds the maximum and the minimum power.
                    Dim Options As Byte = Reader.ReadByte
                    If Options > 1 Then Return MercuryComm.StatusCode.InvalidParameterValue
                    Reply.Write(Options)
                    Reply.Write(If(Opcode = CommandOpcode.GetReadTxPower, mReadPower, mWritePower))
                    If Options = 1 Then Reply.Write(New UShort() {MAX_POWER_CDBM, 0})
                Case CommandOpcode.SetAntennaPort
                    ' Option 0: the Tx and Rx port; option 2: the search list of Tx and Rx pairs.
                    Dim Options As Byte = Reader.ReadByte
                    Dim Ports As Byte() = Reader.ReadBytes(Reader.BytesRemaining)
                    If Options = 0 AndAlso Ports.Length = 2 Then
                        mAntennaPorts = Ports
                    ElseIf Options = 2 AndAlso Ports.Length > 0 AndAlso Ports.Length Mod 2 = 0 Then
                        mSearchList = Ports
                    Else
                        Return MercuryComm.StatusCode.InvalidParameterValue
                    End If
                Case CommandOpcode.GetAntennaPort
                    Reply.Write(mAntennaPorts)
                Case CommandOpcode.HopMultipleFrequency
                    ' A table of frequencies, or option 1 and the hop time.
                    If Data.Length = 5 AndAlso Data(0) = 1 Then
                        Reader.ReadByte()
                        mHopTime_ms = Reader.ReadUInt32
                    ElseIf Data.Length > 0 AndAlso Data.Length Mod 4 = 0 Then
                        mHopTable = Reader.ReadUInt32Array(Data.Length \ 4)
                    Else
                        Return MercuryComm.StatusCode.WrongNumberOfData
                    End If
                Case CommandOpcode.GetFrequencyHopTable
                    If Data.Length = 0 Then
                        Reply.Write(mHopTable)
                    ElseIf Reader.ReadByte = 1 Then
                        Reply.Write(CByte(1))
                        Reply.Write(mHopTime_ms)
                    Else
                        Return MercuryComm.StatusCode.InvalidParameterValue
                    End If
                Case CommandOpcode.SetUserGPOutputs
                    Dim Pin As Byte = Reader.ReadByte
                    If Pin < GPOutput.Output1 OrElse Pin > GPOutput.Output2 Then Return MercuryComm.StatusCode.InvalidParameterValue
                    mOutputs(Pin - 1) = Reader.ReadBoolean
                Case CommandOpcode.GetUserGPIOInputs
                    ' Both lines are outputs and read back as driven: their levels, or after option 1
                    ' the option, then pin, direction (1: output) and level of each line.
                    If Data.Length > 0 AndAlso Reader.ReadByte <> 1 Then Return MercuryComm.StatusCode.InvalidParameterValue
                    If Data.Length > 0 Then Reply.Write(CByte(1))
                    For Pin As Byte = 1 To 2
                        If Data.Length > 0 Then Reply.Write(New Byte() {Pin, 1})
                        Reply.Write(mOutputs(Pin - 1))
                    Next
                Case CommandOpcode.SetPowerMode
                    Dim Mode As PowerMode = Reader.ReadByte
                    If Not [Enum].IsDefined(GetType(PowerMode), Mode) Then Return MercuryComm.StatusCode.InvalidParameterValue
                    mPowerMode = Mode
                Case CommandOpcode.GetPowerMode
                    Reply.Write(CByte(mPowerMode))
                Case CommandOpcode.SetUserMode
                    mUserMode = Reader.ReadByte
                Case CommandOpcode.GetUserMode
                    Reply.Write(mUserMode)
                Case CommandOpcode.SetReaderConfiguration
                    Reader.ReadByte() ' Option
                    Dim Key As Byte = Reader.ReadByte
                    mReaderConfig(Key) = Reader.ReadByte
                Case CommandOpcode.GetReaderConfiguration
                    Reader.ReadByte() ' Option
                    Reply.Write(ConfigValue(mReaderConfig, Reader.ReadByte))
                Case CommandOpcode.SetProtocolConfiguration
                    ' Protocol and parameter, an option byte when four bytes came, then the value.
                    Dim Key As UShort = Reader.ReadUInt16
                    If Reader.BytesRemaining = 2 Then Reader.ReadByte()
                    mProtocolConfig(Key) = Reader.ReadByte
                Case CommandOpcode.GetProtocolConfiguration
                    Reply.Write(ConfigValue(mProtocolConfig, Reader.ReadUInt16))
                Case CommandOpcode.GetReaderStatistics
                    ' Option and flag, then the RF on time in whole seconds (at most 255), or the noise floor.
                    Dim Options As Byte = Reader.ReadByte
                    Dim Flag As StatisticsFlag = Reader.ReadByte
                    If Not [Enum].IsDefined(GetType(StatisticsFlag), Flag) Then Return MercuryComm.StatusCode.InvalidParameterValue
                    Reply.Write(New Byte() {Options, Flag})
                    Reply.Write(If(Flag = StatisticsFlag.RFOnTime, CByte(Math.Min(255, mRFOnTime_ms \ 1000)), CByte(NOISE_FLOOR_DBM And &HFF)))
                Case CommandOpcode.GetCurrentTemperature
                    Reply.Write(TEMPERATURE_C)
                Case CommandOpcode.ClearTagBuffer
                    mBuffer.Clear()
                    mReadIndex = 0
                Case CommandOpcode.ReadTagMultiple
                    Return Search(Data, Reader, Reply)
                Case CommandOpcode.GetTagBufferNumTags
                    If Data.Length = 0 Then
                        Reply.Write(CUShort(mReadIndex))
                        Reply.Write(CUShort(mBuffer.Count))
                    Else
                        Return FetchRecords(Reader, Reply)
                    End If
                Case CommandOpcode.ReadTagSingle
                    ' Antenna (Tx and Rx port), metadata flags and metadata, then the EPC and its CRC.
                    mRFOnTime_ms += Reader.ReadUInt16 ' Timeout
                    Dim Options As Byte = Reader.ReadByte
                    Dim Flags As MetaDataFlags = MetaDataFlags.NONE
                    If (Options And CommandFlags.MetaDataEnabled) <> 0 Then Flags = Reader.ReadUInt16
                    If (Flags And Not (MetaDataFlags.RSSI Or MetaDataFlags.TagData)) <> 0 Then Return MercuryComm.StatusCode.InvalidParameterValue
                    Dim Tags As List(Of Tag) = Selected(Options, Reader)
                    If Tags.Count = 0 Then Return MercuryComm.StatusCode.ReadTagNoTagsFound
                    Reply.Write(CByte(mAntennaPorts(0) << 4 Or mAntennaPorts(1)))
                    Reply.Write(CUShort(Flags))
                    WriteMetadata(Flags, {}, Reply)
                    Reply.Write(Tags(0).EPC)
                    Reply.Write(Tags(0).CRC)
                Case CommandOpcode.ReadTagData
                    ' The option, then the words.
                    mRFOnTime_ms += Reader.ReadUInt16 ' Timeout
                    Dim Options As Byte = Reader.ReadByte
                    Dim Bank As MemoryBank = Reader.ReadByte
                    Dim Pointer As UInteger = Reader.ReadUInt32
                    Dim Count As Integer = Reader.ReadByte
                    Dim Tags As List(Of Tag) = Selected(Options, Reader)
                    If Tags.Count = 0 Then Return MercuryComm.StatusCode.ReadTagNoTagsFound
                    Dim Words As UShort() = Tags(0).Bank(Bank)
                    If Pointer + Count > Words.Length OrElse Count > 127 Then Return MercuryComm.StatusCode.InvalidAddress
                    Reply.Write(Options)
                    Reply.Write(Words.Skip(Pointer).Take(Count).ToArray)
                Case CommandOpcode.WriteTagEPC
                    ' The new EPC words replace the EPC, and their count the PC's length field.
                    mRFOnTime_ms += Reader.ReadUInt16 ' Timeout
                    Reader.ReadUInt16() ' RFU
                    If Reader.BytesRemaining Mod 2 <> 0 OrElse Reader.BytesRemaining > 62 Then Return MercuryComm.StatusCode.WrongNumberOfData
                    Dim EPC As UShort() = Reader.ReadUInt16Array(Reader.BytesRemaining \ 2)
                    Dim Tags As List(Of Tag) = Selected(0, Reader)
                    If Tags.Count = 0 Then Return MercuryComm.StatusCode.ReadTagNoTagsFound
                    Dim PC As UShort = EPC.Length << 11 Or (Tags(0).PC And &H7FF)
                    Return Tags(0).Write(MemoryBank.EPC, 1, {PC}.Concat(EPC).ToArray)
                Case CommandOpcode.WriteTagData
                    mRFOnTime_ms += Reader.ReadUInt16 ' Timeout
                    Dim Options As Byte = Reader.ReadByte
                    Dim Pointer As UInteger = Reader.ReadUInt32
                    Dim Bank As MemoryBank = Reader.ReadByte
                    Reader.ReadUInt32() ' Access password: not checked
                    Dim Tags As List(Of Tag) = Selected(Options, Reader)
                    If Reader.BytesRemaining Mod 2 <> 0 Then Return MercuryComm.StatusCode.WrongNumberOfData
                    Dim Words As UShort() = Reader.ReadUInt16Array(Reader.BytesRemaining \ 2)
                    If Tags.Count = 0 Then Return MercuryComm.StatusCode.ReadTagNoTagsFound
                    Return Tags(0).Write(Bank, Pointer, Words)
                Case CommandOpcode.LockTag
                    ' The masked bits of the action replace the tag's lock bits.
                    mRFOnTime_ms += Reader.ReadUInt16 ' Timeout
                    Dim Options As Byte = Reader.ReadByte
                    Reader.ReadUInt32() ' Access password: not checked
                    Dim Mask As UShort = Reader.ReadUInt16
                    Dim Action As UShort = Reader.ReadUInt16
                    Dim Tags As List(Of Tag) = Selected(Options, Reader)
                    If Tags.Count = 0 Then Return MercuryComm.StatusCode.ReadTagNoTagsFound
                    Tags(0).Locks = (Tags(0).Locks And Not Mask) Or (Action And Mask)
                Case CommandOpcode.KillTag
                    mRFOnTime_ms += Reader.ReadUInt16 ' Timeout
                    Dim Options As Byte = Reader.ReadByte
                    Dim Password As UInteger = Reader.ReadUInt32
                    Reader.ReadByte() ' RFU
                    Dim Tags As List(Of Tag) = Selected(Options, Reader)
                    If Tags.Count = 0 Then Return MercuryComm.StatusCode.ReadTagNoTagsFound
                    If Password = 0 OrElse Password <> ((CUInt(Tags(0).Reserved(0)) << 16) Or Tags(0).Reserved(1)) Then Return MercuryComm.StatusCode.InvalidKillPassword
                    Tags(0).Dead = True
                Case Else
                    Return MercuryComm.StatusCode.InvalidOpcode
            End Select
            Return MercuryComm.StatusCode.Success
        End Function

        ''' <summary>The value kept for the key, or 0 when none is.</summary>
        Private Shared Function ConfigValue(Of TKey)(Values As Dictionary(Of TKey, Byte), Key As TKey) As Byte
            Dim Value As Byte = 0
            Values.TryGetValue(Key, Value)
            Return Value
        End Function

        ''' <summary>
        ''' Read Tag Multiple: the live tags the select addresses go to the buffer. The plain search
        ''' (flags, timeout) answers the count. With an option byte (option, flags, timeout) it answers
        ''' option, flags and count; a select (access password, then select data) may follow, or with
        ''' flag &amp;H04 an embedded Read Tag Data, whose words each record also gets.
        ''' </summary>
        Private Function Search(Data As Byte(), Reader As ByteReader, Reply As ByteWriter) As MercuryComm.StatusCode
            Dim Options As Byte = 0
            Dim Bank As MemoryBank
            Dim Pointer As UInteger
            Dim Count As Integer = 0
            If Data.Length <> 4 Then Options = Reader.ReadByte
            Dim Flags As UShort = Reader.ReadUInt16
            mRFOnTime_ms += Reader.ReadUInt16 ' Timeout
            Dim Embedded As Boolean = (Flags And CommandFlags.EmbeddedCommand) <> 0
            If Data.Length <> 4 AndAlso Not Embedded Then Reader.ReadUInt32() ' Access password
            Dim Tags As List(Of Tag) = Selected(Options, Reader)
            If Embedded Then
                Reader.ReadBytes(2) ' Embedded command count and length
                If Reader.ReadByte <> CommandOpcode.ReadTagData Then Return MercuryComm.StatusCode.InvalidParameterValue
                Reader.ReadBytes(3) ' Timeout and option
                Bank = Reader.ReadByte
                Pointer = Reader.ReadUInt32
                Count = Reader.ReadByte
            End If
            Dim Read As Integer = 0
            For Each T As Tag In Tags
                Dim Words As UShort() = T.Bank(Bank)
                Dim Entry As New Record With {.PC = T.PC, .EPC = T.EPC, .CRC = T.CRC, .Data = {}}
                If Count > 0 AndAlso Pointer + Count <= Words.Length Then
                    Entry.Data = Words.Skip(Pointer).Take(Count).ToArray
                    Read += 1
                End If
                mBuffer.Add(Entry)
            Next
            If Data.Length = 4 Then
                Reply.Write(CByte(Tags.Count))
            ElseIf Tags.Count > 0 Then
                Reply.Write(Options)
                Reply.Write(Flags)
                Reply.Write(CByte(Tags.Count))
                If Embedded Then
                    Reply.Write(New Byte() {1, CommandOpcode.ReadTagData})
                    Reply.Write(CUShort(Read))
                    Reply.Write(CUShort(Tags.Count - Read))
                End If
            End If
            Return If(Tags.Count = 0, MercuryComm.StatusCode.ReadTagNoTagsFound, MercuryComm.StatusCode.Success)
        End Function

        ''' <summary>
        ''' Get Tag Buffer with metadata flags (RSSI, TagData): the records from the read index on,
        ''' as many as fit in one reply. The read index moves past them.
        ''' </summary>
        Private Function FetchRecords(Reader As ByteReader, Reply As ByteWriter) As MercuryComm.StatusCode
            Dim Flags As MetaDataFlags = Reader.ReadUInt16
            Reader.ReadByte() ' Read option
            If (Flags And Not (MetaDataFlags.RSSI Or MetaDataFlags.TagData)) <> 0 Then Return MercuryComm.StatusCode.InvalidParameterValue
            Dim Records As New ByteWriter
            Dim Count As Integer = 0
            Do While mReadIndex < mBuffer.Count
                Dim Entry As Record = mBuffer(mReadIndex)
                Dim Writer As New ByteWriter
                WriteMetadata(Flags, Entry.Data, Writer)
                ' EPC bit count, PC and CRC included.
                Writer.Write(CUShort((Entry.EPC.Length + 2) * 16))
                Writer.Write(Entry.PC)
                Writer.Write(Entry.EPC)
                Writer.Write(Entry.CRC)
                If 4 + Records.Data.Length + Writer.Data.Length > 255 Then Exit Do
                Records.Write(Writer.Data)
                Count += 1
                mReadIndex += 1
            Loop
            Reply.Write(CUShort(Flags))
            Reply.Write(New Byte() {0, Count})
            Reply.Write(Records.Data)
            Return MercuryComm.StatusCode.Success
        End Function

        ''' <summary>The metadata of a tag read that the flags ask for: RSSI, then the data read with its bit count.</summary>
        Private Shared Sub WriteMetadata(Flags As MetaDataFlags, Data As UShort(), Writer As ByteWriter)
            If (Flags And MetaDataFlags.RSSI) <> 0 Then Writer.Write(CByte(RSSI_DBM And &HFF))
            If (Flags And MetaDataFlags.TagData) <> 0 Then
                Writer.Write(CUShort(Data.Length * 16))
                Writer.Write(Data)
            End If
        End Sub

        ''' <summary>
        ''' The live tags that the option byte, and the select data after it when it has any, address.
        ''' </summary>
        Private Function Selected(Options As Byte, Reader As ByteReader) As List(Of Tag)
            Dim Tags As List(Of Tag) = mField.FindAll(Function(T) Not T.Dead)
            Dim Contents As SelectContents = Options And 7
            If Contents = SelectContents.Disabled OrElse Contents = SelectContents.AccessPassword Then Return Tags
            Dim Bank As MemoryBank = If(Contents = SelectContents.EPC, MemoryBank.EPC, Contents)
            Dim Pointer As UInteger = Reader.ReadUInt32
            Dim Length As Integer = If((Options And SelectContents.ExtendedLength) <> 0, Reader.ReadUInt16, Reader.ReadByte)
            Dim Mask As Byte() = Reader.ReadBytes((Length + 7) \ 8)
            Dim Invert As Boolean = (Options And SelectContents.Invert) <> 0
            Return Tags.FindAll(Function(T) T.Matches(Bank, Pointer, Length, Mask) <> Invert)
        End Function

    End Class
End Namespace
