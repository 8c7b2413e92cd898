Imports RenleTro.RFID.EPCglobal.LLRP
Imports RenleTro.Stubs

''' <summary>
''' Covers LLRP encoding and parsing round trips, how the frame reader recovers from a handler that
''' throws, and LLRPComm driving an LlrpReader over loopback.
''' </summary>
Public Class LlrpTests

    Private Const ReaderAddress As String = "127.0.0.1"
    ''' <summary>
    ''' This is the only EPC the LlrpReader is given. It is 24 hex digits (96 bits), and the ROSpec
    ''' test expects exactly this string back in its EPC96 report.
    ''' </summary>
    Private Const EpcFileText As String = "3074257BF7194E4000001A85"

    ''' <summary>
    ''' The ROSpec uses ID 1 and many parameter kinds: boundary triggers, an AI spec with antenna
    ''' configuration, a loop spec and a report spec. The round-trip test therefore exercises each
    ''' of their encoders and parsers, and the ROSpec test runs the same spec, where ID 1 is what
    ''' Enable, Start, Stop, Disable and Delete refer to.
    ''' </summary>
    Private Shared Function FullROSpec() As ROSpec
        Dim Spec As New ROSpec(1, 0, ROSpecState.Disabled)
        Dim Start As New ROSpecStartTrigger(ROSpecStartTriggerType.Periodic)
        Start.SubParameters.Add(New PeriodicTriggerValue(0, 1000))
        Spec.SubParameters.Add(New ROBoundarySpec(Start, New ROSpecStopTrigger(ROSpecStopTriggerType.Duration, 500)))
        ' The AI spec covers antenna IDs 1 and 2.
        Dim AI As New AISpec(New List(Of UShort) From {1, 2})
        AI.SubParameters.Add(New AISpecStopTrigger(AISpecStopTriggerType.Null, 0))
        Dim Inventory As New InventoryParameterSpec(1, AirProtocols.EPCGlobalClass1Gen2)
        Dim Antenna As New AntennaConfiguration(1)
        Antenna.AirProtocolInventoryCommandSettings.Add(New C1G2InventoryCommand(False))
        Inventory.SubParameters.Add(Antenna)
        AI.SubParameters.Add(Inventory)
        Spec.SubParameters.Add(AI)
        Spec.SubParameters.Add(New LoopSpec(3))
        Dim Report As New ROReportSpec(ROReportTriggerType.Upon_N_Tags_Or_End_Of_ROSpec, 1)
        Report.SubParameters.Add(New TagReportContentSelector With {.EnableAntennaID = True})
        Spec.SubParameters.Add(Report)
        Return Spec
    End Function

    ''' <summary>
    ''' AccessSpec 7 holds one operation of each C1G2 kind (read, write, kill, lock, block erase,
    ''' block write), numbered 1 to 6, so every one of them goes through the encode and parse round
    ''' trip.
    ''' </summary>
    Private Shared Function C1G2AccessSpec() As AccessSpec
        Dim Spec As New AccessSpec(7, 0, AirProtocols.EPCGlobalClass1Gen2, AccessSpecState.Disabled, 1)
        Spec.SubParameters.Add(New AccessSpecStopTrigger(AccessSpecStopTriggerType.Operation_Count, 1))
        Dim Command As New AccessCommand()
        Dim Target As New C1G2TagSpec()
        Target.SubParameters.Add(New C1G2TargetTag(C1G2MemoryBank.EPC, True, 32, 12, {&HFF, &HF0}, 12, {&H30, &H70}))
        Command.SubParameters.Add(Target)
        Command.SubParameters.Add(New C1G2Read(1, 0, C1G2MemoryBank.TID, 0, 6))
        Command.SubParameters.Add(New C1G2Write(2, 0, C1G2MemoryBank.User, 0, New List(Of UShort) From {&H1234}))
        Command.SubParameters.Add(New C1G2Kill(3, &H11223344UI))
        Dim Lock As New C1G2Lock(4, 0)
        Lock.SubParameters.Add(New C1G2LockPayload(C1G2LockPrivilege.Perma_Lock, C1G2LockDataField.EPC_Memory))
        Command.SubParameters.Add(Lock)
        Command.SubParameters.Add(New C1G2BlockErase(5, 0, C1G2MemoryBank.User, 0, 2))
        Command.SubParameters.Add(New C1G2BlockWrite(6, 0, C1G2MemoryBank.User, 0, 2, New List(Of UShort) From {&HABCD, &HEF01}))
        Spec.SubParameters.Add(Command)
        Spec.SubParameters.Add(New AccessReportSpec(AccessReportTriggerType.End_Of_AccessSpec))
        Return Spec
    End Function

    <Fact>
    Public Sub MessagesEncodeParseBackAndReEncodeByteIdentical()
        ' The DirectCast on the second element makes Message the element type of the array
        ' literal, because ADD_ROSPEC and ADD_ACCESSSPEC have no common type of their own.
        For Each Msg As Message In {New ADD_ROSPEC(5, FullROSpec()), DirectCast(New ADD_ACCESSSPEC(6, C1G2AccessSpec()), Message)}
            Dim Bytes As Byte() = Msg.Encode()
            ' The Length a message reports must match the byte count that Encode actually
            ' produces.
            Assert.Equal(CLng(Msg.Length), Bytes.LongLength)
            ' Parse picks the message class from the type field in the bytes, so comparing the
            ' types checks that dispatch.
            Dim Back As Message = MessageFactory.Parse(Bytes)
            Assert.Equal(Msg.GetType(), Back.GetType())
            ' Re-encoding to identical bytes and producing identical XML together show that
            ' parsing dropped no field.
            Assert.Equal(Bytes, Back.Encode())
            Assert.Equal(Msg.GetXml(), Back.GetXml())
        Next
        ' A message of type 900 holding a parameter of type 1000, neither known here, keeps its type.
        Dim Unknown As Byte() = {&H7, &H84, 0, 0, 0, &HE, 0, 0, 0, 5, &H3, &HE8, 0, 4}
        ' Skip(10) removes the 10-byte LLRP message header (version and type, length, message ID),
        ' which leaves the bare parameter bytes.
        Dim UnknownParam As Byte() = Unknown.Skip(10).ToArray()
        ' Identical bytes after re-encoding show that unknown message and parameter types are kept
        ' rather than dropped or refused.
        Assert.Equal(Unknown, MessageFactory.Parse(Unknown).Encode())
        Assert.Equal(UnknownParam, ParameterFactory.ParseOne(UnknownParam).Encode())
    End Sub

    <Fact>
    Public Sub MiscSetsBit31AndTakesOnlyTheTypesAsked()
        Dim Value As UInteger = 0
        ' SetBit changes Value through ByRef. Bit 31 is the top bit of a UInteger, so setting it
        ' gives &H80000000 and clearing it returns the value to 0.
        Misc.SetBit(Value, 31, True)
        Assert.Equal(&H80000000UI, Value)
        Misc.SetBit(Value, 31, False)
        Assert.Equal(0UI, Value)
        Dim Subs As New List(Of Parameter) From {New RFReceiver(), New RFTransmitter()}
        ' When only RFReceiver is asked for, the RFTransmitter in the list is passed over and
        ' exactly one result comes back.
        Assert.IsType(Of RFReceiver)(Misc.AddParameters(Subs, 0, 0, Integer.MaxValue, GetType(RFReceiver)).Single())
    End Sub

    ''' <summary>
    ''' Hands the chunks queued to its reader, one a read.
    ''' </summary>
    Private Class ChunkStream : Inherits RenleTro.Communications.ByteStreamIO
        ''' <summary>
        ''' The test fills this queue before Connect, and Receive takes one chunk from it per call.
        ''' </summary>
        Public ReadOnly Chunks As New Queue(Of Byte())
        Protected Overrides Function Open() As Boolean
            Return True
        End Function
        Protected Overrides Sub Close()
        End Sub
        ''' <summary>
        ''' Because each read returns exactly one queued chunk, the test decides where frame
        ''' boundaries fall across reads.
        ''' </summary>
        Protected Overrides Function Receive(ByVal Buffer As Byte()) As Integer
            ' When the queue is empty, the method sleeps 10 ms and returns 0 bytes, so the receive
            ' loop polls slowly instead of spinning.
            If Chunks.Count = 0 Then System.Threading.Thread.Sleep(10) : Return 0
            Dim Chunk As Byte() = Chunks.Dequeue()
            ' CopyTo throws if Buffer is shorter than the chunk. The chunks used here are a few
            ' short frames.
            Chunk.CopyTo(Buffer, 0)
            Return Chunk.Length
        End Function
        ''' <summary>
        ''' Sent data is thrown away, because only the receive path is under test.
        ''' </summary>
        Public Overrides Function Send(ByVal Data As Byte(), ByVal Count As Integer) As Boolean
            Return True
        End Function
    End Class

    <Fact>
    Public Sub ProtocolKeepsTheFramesAfterOneWhoseHandlerThrew()
        ' KEEPALIVE 1 comes split over two reads, with KEEPALIVE 2 behind it; its handler throws.
        Dim First As Byte() = New KEEPALIVE(1).Encode()
        Dim Stream As New ChunkStream()
        ' This read delivers only the first 4 bytes, which is part of a header, so the protocol
        ' has to keep them and wait for the rest.
        Stream.Chunks.Enqueue(First.Take(4).ToArray())
        ' This one read finishes KEEPALIVE 1 and also carries all of KEEPALIVE 2, so it completes
        ' one frame while holding a second.
        Stream.Chunks.Enqueue(First.Skip(4).Concat(New KEEPALIVE(2).Encode()).ToArray())
        Stream.Chunks.Enqueue(New KEEPALIVE(3).Encode())
        Dim Link As New Protocol(), Ids As New List(Of UInteger)
        AddHandler Link.OnMsgReceived,
            Sub(Msg)
                Ids.Add(Msg.MessageID)
                ' The throw on ID 1 checks that an exception in a handler does not lose frames 2
                ' and 3.
                If Msg.MessageID = 1UI Then Throw New InvalidOperationException()
            End Sub
        Link.Connect(Stream)
        ' The wait is capped at 4 s. If fewer than three messages arrive, the Equal below fails
        ' instead of the test hanging.
        System.Threading.SpinWait.SpinUntil(Function() Ids.Count >= 3, 4000)
        Link.Disconnect()
        ' Order is checked as well as count: messages must be delivered in the order they arrived.
        Assert.Equal({1UI, 2UI, 3UI}, Ids)
    End Sub

    <Fact>
    Public Sub SpecReaderEventNotificationParses()
        ' A fixed byte layout tests the parser against input that does not come from the project's
        ' own encoder.
        Dim Bytes As Byte() = {&H4, &H3F, 0, 0, 0, &H20, 0, 0, 0, 0, 0, &HF6, 0, &H16, 0, &H80, 0, &HC,
                               0, 0, 0, 0, 0, &HF, &H42, &H40, 1, 0, 0, 6, 0, 0}
        Dim Ntf As READER_EVENT_NOTIFICATION = DirectCast(MessageFactory.Parse(Bytes), READER_EVENT_NOTIFICATION)
        ' The Timestamp property holds a general timestamp type, so it is cast to UTCTimestamp to
        ' read Microseconds.
        Assert.Equal(1000000UL, DirectCast(Ntf.ReaderEventNotificationData.Timestamp, UTCTimestamp).Microseconds)
        ' Single requires the event data to hold exactly one sub-parameter.
        Dim Attempt As ConnectionAttemptEvent = DirectCast(Ntf.ReaderEventNotificationData.SubParameters.Single(), ConnectionAttemptEvent)
        Assert.Equal(ConnectionAttemptStatusType.Success, Attempt.Status)
    End Sub

    <Fact>
    Public Sub XmlOfResponseAndReaderEventIsWellFormedWithStatus()
        Dim Rsp As New ADD_ROSPEC_RESPONSE(9)
        ' The non-ASCII character must survive encoding, parsing and XML output without change.
        Rsp.LLRPStatus = New LLRPStatus With {.StatusCode = StatusCode.M_FieldError, .ErrorDescription = "café"}
        ' The response is encoded and parsed before the XML is taken, so the XML comes from the
        ' parsed message. XDocument.Parse throws on malformed XML.
        Dim Xml As XDocument = XDocument.Parse(MessageFactory.Parse(Rsp.Encode()).GetXml())
        Assert.Equal("9", Xml.Root.Attribute("MessageID").Value)
        ' The XML shows the status code's enum name, not its number.
        Assert.Equal("M_FieldError", Xml.Root.Element("LLRPStatus").Element("StatusCode").Value)
        Assert.Equal("café", Xml.Root.Element("LLRPStatus").Element("ErrorDescription").Value)
        Dim Ntf As New READER_EVENT_NOTIFICATION(1)
        Ntf.ReaderEventNotificationData = New ReaderEventNotificationData With {.Timestamp = New UTCTimestamp()}
        Ntf.ReaderEventNotificationData.SubParameters.Add(New ConnectionAttemptEvent With {.Status = ConnectionAttemptStatusType.Another_Connection_Attempted})
        Xml = XDocument.Parse(Ntf.GetXml())
        Assert.Equal("Another_Connection_Attempted", Xml.Root.Descendants("ConnectionAttemptEvent").Single().Element("Status").Value)
    End Sub

    ''' <summary>
    ''' Starts the stand-in reader on a free loopback port with the EPC file, and connects to it.
    ''' </summary>
    Private Shared Function ConnectToStandIn() As LLRPComm
        ' The file is deleted before Start is called, so the reader has to take the EPCs when it
        ' is constructed.
        Dim EpcFile As String = IO.Path.GetTempFileName()
        IO.File.WriteAllText(EpcFile, EpcFileText & vbLf)
        ' Port 0 asks for any free port, and Reader.Port reports the port that was actually taken.
        Dim Reader As New LlrpReader(0, EpcFile)
        IO.File.Delete(EpcFile)
        Reader.Start()
        Dim Comm As New LLRPComm()
        Assert.True(Comm.ConnectAndWait(ReaderAddress, Reader.Port))
        Return Comm
    End Function

    <Fact>
    Public Sub LLRPCommRunsAROSpecAgainstTheStandIn()
        Dim Comm As LLRPComm = ConnectToStandIn()
        ' This lets the test thread block until the first report arrives.
        Dim Reported As New System.Threading.ManualResetEvent(False)
        Dim Epcs As New List(Of String)
        AddHandler Comm.OnRoAccessReportReceived,
            Sub(Sender, Report)
                ' Each TagReportData must carry exactly one EPC96.
                Epcs.AddRange(Report.TagReportData.Select(Function(Tag) Tag.SubParameters.OfType(Of EPC96)().Single().EPCAsHexString))
                Reported.Set()
            End Sub
        ' The ROSpec has to be added, enabled and started in that order. It is then stopped,
        ' disabled and deleted in reverse, always by ID 1.
        Assert.True(Comm.AddROSpec(FullROSpec()))
        Assert.True(Comm.EnableROSpec(1))
        Assert.True(Comm.StartROSpec(1))
        Assert.True(Reported.WaitOne(4000))
        ' The report must contain the file's EPC exactly once.
        Assert.Equal({EpcFileText}, Epcs)
        Assert.True(Comm.StopROSpec(1))
        Assert.True(Comm.DisableROSpec(1))
        Assert.True(Comm.DeleteROSpec(1))
        Comm.Disconnect()
    End Sub

    <Fact>
    Public Sub KeepalivesAreAcknowledgedWithTheirID()
        Dim Comm As LLRPComm = ConnectToStandIn()
        ' The stand-in sends the second KEEPALIVE only once the first is acknowledged with its ID.
        Dim Twice As New System.Threading.CountdownEvent(2)
        ' The guard matters because Signal on an event that is already set throws, and more
        ' keepalives can arrive after the second.
        AddHandler Comm.OnKeepAlive, Sub(Sender) If Not Twice.IsSet Then Twice.Signal()
        ' This asks the reader for a periodic keepalive every 100 ms.
        Assert.True(Comm.SetReaderConfig(False, New KeepaliveSpec(KeepaliveTriggerType.Periodic, 100)))
        Assert.True(Twice.Wait(4000))
        Comm.Disconnect()
    End Sub

    <Fact>
    Public Sub ErrorMessageReplyGivesFalseWithItsStatus()
        Dim Comm As LLRPComm = ConnectToStandIn()
        Dim Rsp As GET_SUPPORTED_VERSION_RESPONSE = Nothing
        Dim ErrRsp As ERROR_MESSAGE = Nothing
        ' The reader answers with an ERROR_MESSAGE rather than the response type, so SendMessage
        ' returns False and fills ErrRsp.
        Assert.False(Comm.SendMessage(New GET_SUPPORTED_VERSION(0), Rsp, ErrRsp))
        Assert.Equal(StatusCode.M_UnsupportedVersion, ErrRsp.LLRPStatus.StatusCode)
        Comm.Disconnect()
    End Sub

End Class
