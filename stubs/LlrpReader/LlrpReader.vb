' STAND-IN: an LLRP reader (a device not to be had here). It is no reader: it listens on 127.0.0.1,
' confirms each connection, answers each request with its response and M_Success (ERROR_MESSAGE for
' GET_SUPPORTED_VERSION and for messages it does not know), and reports the EPC-96 values of a text
' file (one hex EPC a line) as tags seen after START_ROSPEC and GET_REPORT. A periodic KeepaliveSpec
' in SET_READER_CONFIG makes it send a KEEPALIVE each period, the next only once the last is acknowledged.
' Run: LlrpReader.exe [port, default 5084] [EPC file]
Imports System.Net
Imports System.Net.Sockets
Imports RenleTro.RFID.EPCglobal.LLRP

Namespace Stubs
''' <summary>
''' The stand-in LLRP reader. It serves one client at a time, with the project's own message
''' classes.
''' </summary>
Public Class LlrpReader

    Private ReadOnly mListener As TcpListener
    Private ReadOnly mEpcs As New List(Of Byte())
    Private mKeepalive As System.Threading.Timer
    Private mKeepaliveInterval As Integer
    Private mKeepaliveID As UInt32 = 1000

    ''' <summary>
    ''' Port 0 takes a free port; EpcFile Nothing reports no tags.
    ''' </summary>
    Public Sub New(ByVal Port As Integer, ByVal EpcFile As String)
        mListener = New TcpListener(IPAddress.Loopback, Port)
        If EpcFile Is Nothing Then Return
        For Each Line As String In IO.File.ReadAllLines(EpcFile).Select(Function(L) L.Trim()).Where(Function(L) L <> "")
            mEpcs.Add(Enumerable.Range(0, Line.Length \ 2).Select(Function(i) Convert.ToByte(Line.Substring(2 * i, 2), 16)).ToArray())
        Next
    End Sub

    ''' <summary>
    ''' The port it listens on, once started.
    ''' </summary>
    Public ReadOnly Property Port As Integer
        Get
            Return DirectCast(mListener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    ''' <summary>
    ''' Starts listening and serves clients on a background thread.
    ''' </summary>
    Public Sub Start()
        mListener.Start()
        Dim Server As New System.Threading.Thread(AddressOf Serve)
        Server.IsBackground = True
        Server.Start()
    End Sub

    Public Shared Sub Main(ByVal Args As String())
        Dim Reader As New LlrpReader(If(Args.Length > 0, CInt(Args(0)), LLRPComm.DefaultPort), If(Args.Length > 1, Args(1), Nothing))
        Reader.Start()
        Console.WriteLine("LLRP reader stand-in listening on 127.0.0.1:{0}, {1} tag(s)", Reader.Port, Reader.mEpcs.Count)
        System.Threading.Thread.Sleep(System.Threading.Timeout.Infinite)
    End Sub

    Private Sub Serve()
        Do
            Using Client As TcpClient = mListener.AcceptTcpClient()
                Try
                    Dim Stream As NetworkStream = Client.GetStream()
                    Dim Connected As New READER_EVENT_NOTIFICATION(0)
                    Connected.ReaderEventNotificationData = New ReaderEventNotificationData()
                    Connected.ReaderEventNotificationData.Timestamp = New UTCTimestamp With {.Microseconds = CULng((DateTime.UtcNow - New DateTime(1970, 1, 1)).Ticks \ 10)}
                    Connected.ReaderEventNotificationData.SubParameters.Add(New ConnectionAttemptEvent With {.Status = ConnectionAttemptStatusType.Success})
                    Send(Stream, Connected)
                    Dim Request As Message = ReadMessage(Stream)
                    While Request IsNot Nothing AndAlso Answer(Stream, Request)
                        Request = ReadMessage(Stream)
                    End While
                Catch ex As Exception
                    Console.WriteLine("Connection ended: {0}", ex.Message)
                End Try
                If mKeepalive IsNot Nothing Then mKeepalive.Dispose()
                mKeepalive = Nothing
            End Using
        Loop
    End Sub

    ''' <summary>
    ''' Sends the reply a request asks for, and the tag report after START_ROSPEC and GET_REPORT.
    ''' False once the connection is to close.
    ''' </summary>
    Private Function Answer(ByVal Stream As NetworkStream, ByVal Request As Message) As Boolean
        Console.WriteLine("Rx {0}", Request)
        Select Case Request.Type
            Case 64, 60 ' ENABLE_EVENTS_AND_REPORTS, GET_REPORT: no reply
            Case 72 ' KEEPALIVE_ACK: no reply; the acknowledged KEEPALIVE lets the next one go
                If Request.MessageID = mKeepaliveID AndAlso mKeepalive IsNot Nothing Then mKeepalive.Change(mKeepaliveInterval, System.Threading.Timeout.Infinite)
            Case 46 ' GET_SUPPORTED_VERSION: an LLRP 1.0.1 reader knows no other version
                Send(Stream, ErrorMessage(Request.MessageID, StatusCode.M_UnsupportedVersion))
            Case Else
                ' Each request X is answered by the class X_RESPONSE.
                Dim ReplyType As Type = GetType(Message).Assembly.GetType(GetType(Message).Namespace & "." & MessageFactory.LookupTypeName(Request.Type) & "_RESPONSE")
                If ReplyType Is Nothing Then
                    Send(Stream, ErrorMessage(Request.MessageID, StatusCode.M_UnsupportedMessage))
                Else
                    Dim Reply As Object = Activator.CreateInstance(ReplyType, Request.MessageID)
                    Reply.LLRPStatus = New LLRPStatus With {.StatusCode = StatusCode.M_Success}
                    Send(Stream, Reply)
                End If
                If Request.Type = 3 Then StartKeepalive(Stream, DirectCast(Request, SET_READER_CONFIG))
        End Select
        If Request.Type = 22 OrElse Request.Type = 60 Then ' START_ROSPEC, GET_REPORT
            Dim Report As New RO_ACCESS_REPORT(0)
            For Each Epc As Byte() In mEpcs
                Dim Tag As New TagReportData()
                Tag.SubParameters.Add(New EPC96 With {.EPC = Epc})
                Tag.SubParameters.Add(New AntennaID With {.ID = 1})
                Report.TagReportData.Add(Tag)
            Next
            Send(Stream, Report)
        End If
        Return Request.Type <> 14 ' CLOSE_CONNECTION
    End Function

    ''' <summary>
    ''' Sends KEEPALIVEs at the interval of a periodic KeepaliveSpec; another spec stops them.
    ''' </summary>
    Private Sub StartKeepalive(ByVal Stream As NetworkStream, ByVal Config As SET_READER_CONFIG)
        Dim Spec As KeepaliveSpec = Config.SubParameters.OfType(Of KeepaliveSpec)().FirstOrDefault()
        If Spec Is Nothing Then Return
        If mKeepalive IsNot Nothing Then mKeepalive.Dispose()
        mKeepalive = Nothing
        If Spec.KeepaliveTriggerType <> KeepaliveTriggerType.Periodic Then Return
        mKeepaliveInterval = CInt(Spec.TimeInterval)
        mKeepalive = New System.Threading.Timer(
            Sub()
                mKeepaliveID += 1UI
                Send(Stream, New KEEPALIVE(mKeepaliveID))
            End Sub, Nothing, mKeepaliveInterval, System.Threading.Timeout.Infinite)
    End Sub

    Private Shared Function ErrorMessage(ByVal MessageID As UInt32, ByVal Code As StatusCode) As ERROR_MESSAGE
        Dim Reply As New ERROR_MESSAGE(MessageID)
        Reply.LLRPStatus = New LLRPStatus With {.StatusCode = Code}
        Return Reply
    End Function

    Private Shared Sub Send(ByVal Stream As NetworkStream, ByVal Msg As Message)
        Console.WriteLine("Tx {0}", Msg)
        Dim Data As Byte() = Msg.Encode()
        SyncLock Stream
            Stream.Write(Data, 0, Data.Length)
        End SyncLock
    End Sub

    ''' <summary>
    ''' One whole message (10-byte header, then Length - 10 bytes); Nothing when the client has gone.
    ''' </summary>
    Private Shared Function ReadMessage(ByVal Stream As NetworkStream) As Message
        Dim Header As Byte() = ReadBytes(Stream, CInt(Message.HeaderSize))
        If Header Is Nothing Then Return Nothing
        Dim HeaderReader As New BinaryReader(Header)
        HeaderReader.ReadUInt16()
        Dim Body As Byte() = ReadBytes(Stream, CInt(HeaderReader.ReadUInt32() - Message.HeaderSize))
        If Body Is Nothing Then Return Nothing
        Return MessageFactory.Parse(Utility.ArrayEx.Concat(Header, Body))
    End Function

    Private Shared Function ReadBytes(ByVal Stream As NetworkStream, ByVal Count As Integer) As Byte()
        Dim Data(Count - 1) As Byte
        Dim Done As Integer = 0
        While Done < Count
            Dim Got As Integer = Stream.Read(Data, Done, Count - Done)
            If Got = 0 Then Return Nothing
            Done += Got
        End While
        Return Data
    End Function

End Class
End Namespace
