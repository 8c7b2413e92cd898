Imports RenleTro.FTDI
Imports RenleTro.RFID.ThingMagic
Imports RenleTro.RFID.ThingMagic.C1G2

''' <summary>
''' MercuryComm as MXeControl drives it, on an FTDIUSBConnection to the RG900 stand-in. The
''' stand-in is one device for the whole process, so the classes that use it share a collection.
''' </summary>
<Collection("RG900")>
Public Class MercuryTests

    ''' <summary>
    ''' Each constant is one line of the tag file, made of space-separated hex words.
    ''' ReadsTheTagWithItsTID shows the first nine words coming back as the EPC and the last six as
    ''' the TID.
    ''' </summary>
    Private Const ALVINIX_TAG As String = "4108 4000 0000 0061 3431 3733 3035 3031 3032 E280 1160 2000 1234 5678 9ABC"
    Private Const SGTIN_TAG As String = "3000 3074 257B F719 4E40 0000 1A85 E280 1160 2000 0000 0000 0002"

    ''' <summary>
    ''' Puts the tags in the field, then connects as MXeControl.InitReaderBySerialNumber does: the
    ''' RG900 found by its FTDI ID, each baud rate in turn, then the link moved to 115200.
    ''' </summary>
    Private Shared Function Connect(ParamArray Tags As String()) As MercuryComm
        ' A fresh GUID file name keeps each call from overwriting another call's tag file.
        Dim TagFile As String = IO.Path.Combine(IO.Path.GetTempPath, Guid.NewGuid.ToString & ".txt")
        IO.File.WriteAllLines(TagFile, Tags)
        ' The device finds its tags through RG900_TAGS, which is set for this process before the
        ' device is opened.
        Environment.SetEnvironmentVariable("RG900_TAGS", TagFile)
        Dim Devices As List(Of FTDI.FTDI.DeviceInfo) = Nothing
        Dim Status As FTDI.FTDI.StatusCode
        Assert.True(FTDIUSBPort.GetDeviceList(Devices, Status))
        ' Last takes the last listed device with this ID and throws if none matches.
        Dim SerialNumber As String = Devices.Last(Function(Device) Device.ID = &H403A629UI).SerialNumber
        Dim Comm As New MercuryComm
        Try
            ' 9600 is tried first, then 115200.
            For Each BaudRate As Integer In {9600, 115200}
                Comm.Connect(New FTDIUSBConnection(SerialNumber, BaudRate, FTDI.FTDI.Data_Bits.BITS_8, FTDI.FTDI.Parity.None, FTDI.FTDI.Stop_Bits.STOP_BIT_1))
                ' Connect does not throw when nothing answers, so IsConnected decides whether this
                ' baud rate worked.
                If Comm.IsConnected Then
                    ' A link opened at 9600 is moved to 115200, so every test talks to the device
                    ' at the same rate.
                    If BaudRate <> 115200 Then Assert.True(Comm.SetBaudRate(115200))
                    Return Comm
                End If
            Next
        Finally
            ' The Finally block deletes the tag file whether a connection was made or not.
            IO.File.Delete(TagFile)
        End Try
        ' This line is reached only when neither baud rate got an answer.
        Throw New Exception("The RG900 did not answer at any baud rate.")
    End Function

    ''' <summary>
    ''' MXeControl.ReadTagDataWithTID: the search with an embedded read of 6 TID words, then the
    ''' buffer fetched until it is empty.
    ''' </summary>
    Private Shared Function ReadTags(Comm As MercuryComm) As List(Of RFIDTag)
        Dim TagsRead As New List(Of RFIDTag)
        Dim TagList As List(Of RFIDTag) = Nothing
        Dim TagsFound As Byte
        Dim TagsLeft As Integer
        ' Clearing the buffer first means it holds only the tags from this search.
        Comm.ClearTagBuffer()
        ' The embedded read covers TID words 0 to 5, and each search is given 500 as its timeout.
        Assert.True(Comm.ReadTagMultipleWithData(AntennaSelection.CONFIGURED_ANTENNA, MemoryBank.TID, 0, 6, 500, TagsFound))
        If TagsFound > 0 Then
            ' One fetch may not empty the buffer, so fetching repeats until GetNumberTagsInBuffer
            ' reports zero tags left.
            Do
                Assert.True(Comm.GetTagsInBuffer(MetaDataFlags.RSSI Or MetaDataFlags.TagData, TagList))
                TagsRead.AddRange(TagList)
                Assert.True(Comm.GetNumberTagsInBuffer(TagsLeft))
            Loop While TagsLeft > 0
        End If
        Return TagsRead
    End Function

    ''' <summary>
    ''' The plain search before a write or a kill: the count found, and the tags in the buffer.
    ''' </summary>
    Private Shared Function Search(Comm As MercuryComm, ByRef TagList As List(Of RFIDTag)) As Byte
        Dim TagsFound As Byte
        Comm.ClearTagBuffer()
        Assert.True(Comm.ReadTagMultiple(500, TagsFound))
        ' NONE asks for no metadata, so only the EPCs are fetched.
        Assert.True(Comm.GetTagsInBuffer(MetaDataFlags.NONE, TagList))
        Return TagsFound
    End Function

    <Fact>
    Public Sub ConnectsAndIdentifiesTheReader()
        Using Comm As MercuryComm = Connect()
            ' These are the identity values the device reports about itself.
            Assert.Equal("09.03.02.00", Comm.BootLoaderVersion)
            Assert.Equal(New Date(2009, 3, 15), Comm.ReaderInfo.ApplicationFWDate)
            Assert.Equal("M5E-0001", Comm.ReaderSerialNumber)
            Assert.True(Comm.IsValidOperatingRegion(RegionCodes.NA))
        End Using
    End Sub

    <Fact>
    Public Sub ConfiguresTheReaderAsMXeControlDoes()
        Using Comm As MercuryComm = Connect()
            Assert.True(Comm.SetCurrentTagProtocol(5))
            Assert.True(Comm.SetCurrentRegion(RegionCodes.NA))
            Assert.True(Comm.SetReaderConfiguration(ReaderConfigCode.RSSI_In_dBm, 1))
            Assert.True(Comm.SetWriteTxPower(0))
            Assert.True(Comm.SetSingleTagAntennaPort(Antennas.Antenna1, Antennas.Antenna1))
            Assert.True(Comm.SetProtocolConfiguration(ProtocolValue.Gen2, 1, CByte(1), CByte(Target.B)))
            Dim Temperature As Byte
            Assert.True(Comm.GetCurrentTemperature(Temperature))
        End Using
    End Sub

    <Fact>
    Public Sub ReadsTheTagWithItsTID()
        Using Comm As MercuryComm = Connect(ALVINIX_TAG)
            Dim Tag As RFIDTag = ReadTags(Comm).Single
            ' The first nine words of the tag line come back as FullEPC.
            Assert.Equal(New UShort() {&H4108, &H4000, 0, &H61, &H3431, &H3733, &H3035, &H3031, &H3032}, Tag.FullEPC)
            ' The last six words come back as TagData, because the search read 6 TID words
            ' starting at word 0.
            Assert.Equal(New UShort() {&HE280, &H1160, &H2000, &H1234, &H5678, &H9ABC}, Tag.TagData)
            ' RSSI is filled in because the fetch asked for it with the RSSI flag.
            Assert.Equal(CSByte(-56), Tag.RSSI)
            Dim First As RFIDTag = Nothing
            ' A single-tag read must find the same tag, with a matching EPC and EPC CRC.
            Assert.True(Comm.ReadTagSingle(First, 500))
            Assert.Equal(Tag.EPCHexString, First.EPCHexString)
            Assert.Equal(Tag.EPCCRC, First.EPCCRC)
        End Using
    End Sub

    <Fact>
    Public Sub WritesTheEPCBank()
        Using Comm As MercuryComm = Connect(ALVINIX_TAG)
            Dim TagList As List(Of RFIDTag) = Nothing
            Assert.Equal(1, Search(Comm, TagList))
            ' Seven words are written into the EPC bank starting at word 0.
            Dim NewEPC As UShort() = {&H3000, &H3074, &H257B, &HF719, &H4E40, 0, &H1A85}
            Assert.True(Comm.C1G2WriteMemoryBank(1, MemoryBank.EPC, 0, NewEPC))
            ' The new EPC is confirmed by a fresh search, not taken from the write's result.
            Assert.Equal(NewEPC, ReadTags(Comm).Single.FullEPC)
            ' The EPC bank's write-lock bit: the next write is refused.
            Assert.True(Comm.C1G2LockTag(0, &H20, &H20, New SelectFilter(SelectContents.Disabled, False, False, 0, 0, {}), 500))
            Assert.False(Comm.C1G2WriteMemoryBank(1, MemoryBank.EPC, 0, NewEPC))
            ' The refused write leaves its status in LastStatusCode.
            Assert.Equal(&H424, Comm.LastStatusCode)
        End Using
    End Sub

    <Fact>
    Public Sub KillsTheTagWithItsKillPassword()
        Using Comm As MercuryComm = Connect(ALVINIX_TAG)
            Dim TagList As List(Of RFIDTag) = Nothing
            Assert.Equal(1, Search(Comm, TagList))
            Dim EPC As Byte() = TagList.Single.FullEPCBytes
            ' The filter length is the EPC's byte count times 8, in bits. For an 18-byte EPC that
            ' is 18 × 8 = 144.
            Dim KillFilter As New SelectFilter(SelectContents.EPC, False, False, 16, CUShort(EPC.Length * 8), EPC)
            ' Killing fails while the tag does not yet hold this kill password.
            Assert.False(Comm.C1G2KillTag(&HDEADC0DEUI, KillFilter))
            Assert.Equal(&H40C, Comm.LastStatusCode)
            ' The password goes into the Reserved bank at word 0 as two words, high word first,
            ' which matches the UInteger passed to C1G2KillTag.
            Assert.True(Comm.C1G2WriteMemoryBank(0, MemoryBank.Reserved, 0, KillFilter, {&HDEAD, &HC0DE}, 500))
            Assert.True(Comm.C1G2KillTag(&HDEADC0DEUI, KillFilter))
            ' Once killed, the tag no longer answers a search.
            Assert.Empty(ReadTags(Comm))
        End Using
    End Sub

    <Fact>
    Public Sub ReadsTwoTagsOrNone()
        Dim TagList As List(Of RFIDTag) = Nothing
        Using Comm As MercuryComm = Connect(ALVINIX_TAG, SGTIN_TAG)
            ' Both the count returned by the search and the buffer contents must show two tags.
            Assert.Equal(2, Search(Comm, TagList))
            Assert.Equal(2, TagList.Count)
            Assert.Equal(2, ReadTags(Comm).Count)
        End Using
        ' With no arguments, Connect writes an empty tag file, so the field is empty.
        Using Comm As MercuryComm = Connect()
            Assert.Equal(0, Search(Comm, TagList))
        End Using
    End Sub

    <Fact>
    Public Sub KeepsThePowerAndHopTableItIsGiven()
        Using Comm As MercuryComm = Connect()
            Dim Power As UShort
            Dim HopTable As UInteger() = Nothing
            ' Power is given in hundredths of a dBm, so 2150 stands for 21.5 dBm.
            Assert.True(Comm.SetReadTxPower(2150))
            Assert.True(Comm.GetReadTxPower(Power))
            Assert.Equal(2150US, Power)
            ' The hop table must come back in the order it was given, not sorted.
            Assert.True(Comm.SetFrequencyHopTable({915250UI, 902750UI}))
            Assert.True(Comm.GetFrequencyHopTable(HopTable))
            Assert.Equal(New UInteger() {915250, 902750}, HopTable)
            ' New UInteger(62) has 63 entries, and the method refuses that many with
            ' ArgumentOutOfRangeException.
            Assert.Throws(Of ArgumentOutOfRangeException)(Function() Comm.SetFrequencyHopTable(New UInteger(62) {}))
        End Using
    End Sub

    <Fact>
    Public Sub ErasesWritesAndReadsAFlashSectorInTheBootloader()
        Using Comm As MercuryComm = Connect()
            Dim Size As UInteger? = Nothing
            Dim Words As UShort() = Nothing
            ' The flash commands below are issued only after the bootloader has been started.
            Assert.True(Comm.StartBootloader())
            Assert.True(Comm.GetSectorSize(FlashMemorySector.UserMemory, Size))
            Assert.True(Comm.EraseFlashSector(0, FlashMemorySector.UserMemory))
            ' Two bytes are written 4 bytes before the end of the user memory sector that was just
            ' erased.
            Assert.True(Comm.WriteFlashSector(0, Size.Value - 4UI, FlashMemorySector.UserMemory, {&H12, &H34}))
            Assert.True(Comm.ReadFlash(FlashMemorySector.UserMemory, Size.Value - 4UI, 2, Words))
            ' The bytes &H12 and &H34 read back as the word &H1234. The next word still reads
            ' &HFFFF, the erased value.
            Assert.Equal(New UShort() {&H1234, &HFFFF}, Words)
            ' The cast sector value 1 is refused with ArgumentException.
            Assert.Throws(Of ArgumentException)(Function() Comm.WriteFlashSector(0, 0, CType(1, FlashMemorySector), {0}))
        End Using
    End Sub

    <Fact>
    Public Sub FramesCarryTheMercuryCRCAndABadCRCIsRejected()
        ' The expected arrays fix the whole frame for four opcodes that carry no data, including
        ' the two CRC bytes at the end.
        Assert.Equal(New Byte() {&HFF, 0, 3, &H1D, &HC}, New MercuryCmdFrame(CommandOpcode.GetBootLoaderVersion).ToBytes)
        Assert.Equal(New Byte() {&HFF, 0, &HC, &H1D, 3}, New MercuryCmdFrame(CommandOpcode.GetCurrentProgram).ToBytes)
        Assert.Equal(New Byte() {&HFF, 0, &H2A, &H1D, &H25}, New MercuryCmdFrame(CommandOpcode.ClearTagBuffer).ToBytes)
        Assert.Equal(New Byte() {&HFF, 0, &H72, &H1D, &H7D}, New MercuryCmdFrame(CommandOpcode.GetCurrentTemperature).ToBytes)
        Dim Reply As Byte() = New MercuryRspFrame(CommandOpcode.GetCurrentProgram, MercuryComm.StatusCode.Success, {&H12}).ToBytes
        Assert.Equal(New Byte() {&H12}, MercuryRspFrame.TryCreate(Reply).Data)
        ' Flipping the lowest bit of the last byte breaks the CRC, so TryCreate returns Nothing
        ' instead of throwing.
        Reply(Reply.Length - 1) = Reply(Reply.Length - 1) Xor CByte(1)
        Assert.Null(MercuryRspFrame.TryCreate(Reply))
    End Sub

End Class
