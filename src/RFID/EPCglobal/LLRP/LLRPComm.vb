Imports System.Threading
Imports RenleTro.Communications
Imports RenleTro.Logger
Imports RenleTro.Utility
Imports System.Net
Imports System.IO.Ports

Namespace RFID.EPCglobal.LLRP
''' <summary>
''' Wraps a Protocol connection to an LLRP reader: commands go out through mProtocol.TxCommand, and
''' each incoming message arrives through OnIncomingMessage, which queues replies for the waiting
''' caller and turns notifications into the events declared below.
''' </summary>
Public Class LLRPComm
    ''' <summary>
    ''' 5084 is the IANA-registered LLRP port, used by the Connect and ConnectAndWait overloads that
    ''' take no port.
    ''' </summary>
    Public Const DefaultPort As Integer = 5084
    ''' <summary>
    ''' Milliseconds SendMessageEstablishedMID waits for a reply after each command; when nothing
    ''' arrives in that time, the command reports failure.
    ''' </summary>
    Public Const CommandResponseTimeout As Integer = 4000
    Public Delegate Sub ConnectionStatusChangedDelegate(sender As LLRPComm, IsConnected As Boolean)
    Public Delegate Sub OnKeepAliveDelegate(sender As LLRPComm)
    Public Delegate Sub OnReaderEventNotificationDelegate(sender As LLRPComm, ReaderEventNtfData As ReaderEventNotificationData)
    Public Delegate Sub OnRoAccessReportReceivedDelegate(sender As LLRPComm, ROAccessReport As RO_ACCESS_REPORT)
    Public Event ConnectionStatusChanged As ConnectionStatusChangedDelegate
    Public Event OnRoAccessReportReceived As OnRoAccessReportReceivedDelegate
    Public Event OnReaderEventNotification As OnReaderEventNotificationDelegate
    Public Event OnKeepAlive As OnKeepAliveDelegate


    Protected mProtocol As Protocol = New Protocol
    ''' <summary>
    ''' Starts as a failure value so that a wait which times out, or a close event, never leaves a
    ''' stale Success behind; only a ConnectionAttemptEvent from the reader sets it to anything
    ''' else.
    ''' </summary>
    Protected mConnectionStatus As ConnectionAttemptStatusType = ConnectionAttemptStatusType.Failed_Reason_Other_Than_A_Connection_Already_Exists

    Private m_IPAddress As String
    Public Property IPAddress() As String
        Get
            Return m_IPAddress
        End Get
        Set(ByVal value As String)
            If Not IsConnected Then
                Dim addr As System.Net.IPAddress = Nothing
                If System.Net.IPAddress.TryParse(value, addr) Then
                    m_IPAddress = value
                End If
            End If
        End Set
    End Property

    Public ReadOnly Property IsConnected() As Boolean
        Get
            If mProtocol Is Nothing Then Return False
            Return mProtocol.IsConnected
        End Get
    End Property

    ''' <summary>
    ''' How long the *AndWait methods wait for the reader's ConnectionAttemptEvent after the link
    ''' opens.
    ''' </summary>
    Const WaitForConnectionStatusEventMS As Integer = 3000
    ''' <summary>
    ''' Holds every incoming message that is not a notification, in arrival order; RxResponse takes
    ''' them out one at a time, so replies are paired with commands by order as well as by ID.
    ''' </summary>
    Dim mCommands As New BlockingQueue(Of Message)(5)
    ''' <summary>
    ''' Set only by ProcessReaderEventNtf on a ConnectionAttemptEvent, and reset by whichever wait
    ''' consumes it, so each connect attempt waits for a fresh signal.
    ''' </summary>
    Private mConnectionStatusEvent As ManualResetEvent
    ''' <summary>
    ''' Next message ID to hand out; GetNewMessageId returns it and then advances it.
    ''' </summary>
    Dim mCurrentMsgID As UInt32

    Public ReadOnly Property LastLLRPStatus() As LLRPStatus
        Get
            Return mLastLLRPStatus
        End Get
    End Property

    ''' <summary>
    ''' Updated only by AddROSpec; the other command methods leave it unchanged.
    ''' </summary>
    Private mLastLLRPStatus As LLRPStatus
    Private mLastError As ERROR_MESSAGE

    ''' <summary>
    ''' The handler is attached to the Protocol instance created here, which replaces the one from
    ''' the field initializer, so incoming messages reach this object only through this
    ''' subscription.
    ''' </summary>
    Public Sub New()
        mProtocol = New Protocol
        AddHandler mProtocol.OnMsgReceived, AddressOf OnIncomingMessage
        mCurrentMsgID = 0
        mConnectionStatusEvent = New ManualResetEvent(False)
    End Sub

    ''' <summary>
    ''' The pause after a successful connect runs before any command can be sent; a connection that
    ''' fails returns at once with no pause.
    ''' </summary>
    Public Sub Connect(ByteStreamObject As ByteStreamIO)
        mProtocol.Connect(ByteStreamObject)

        If mProtocol.IsConnected = True Then
            Thread.Sleep(100)
        End If
    End Sub
    ''' <summary>
    ''' Opens the serial link as 8 data bits, no parity and one stop bit, then pauses one second
    ''' when it is up.
    ''' </summary>
    Public Sub ConnectSerial(PortName As String, BaudRate As Integer)
        mProtocol.ConnectSerial(PortName, BaudRate, Parity.None, 8, StopBits.One)
        If mProtocol.IsConnected = True Then
            Thread.Sleep(1000)
        End If
    End Sub

    Public Sub Connect(IPAddress As String)
        Connect(IPAddress, DefaultPort)
    End Sub
    Public Sub Connect(IPAddress As String, Port As Integer)
        mProtocol.ConnectEthernet(IPAddress, Port)

        If mProtocol.IsConnected = True Then
            Thread.Sleep(100)
        End If
    End Sub

    ''' <summary>
    ''' The status is forced to failure before connecting, so a result of True needs a
    ''' ConnectionAttemptEvent with Success to arrive within 3000 ms; a timeout or any exception
    ''' gives False.
    ''' </summary>
    Public Function ConnectSerialAndWait(PortName As String, BaudRate As Integer) As Boolean
        Try
            Me.mConnectionStatus = ConnectionAttemptStatusType.Failed_Reason_Other_Than_A_Connection_Already_Exists
            ConnectSerial(PortName, BaudRate)
            Dim isConnected As Boolean = False
            If mConnectionStatusEvent.WaitOne(WaitForConnectionStatusEventMS, False) Then
                mConnectionStatusEvent.Reset()
                isConnected = (mConnectionStatus = ConnectionAttemptStatusType.Success)
            End If
            Return isConnected
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Critical, "ConnectSerialAndWait", ex)
            Return False
        End Try
    End Function

    Public Function ConnectAndWait(IPAddress As String) As Boolean
        Return ConnectAndWait(IPAddress, DefaultPort)
    End Function
    ''' <summary>
    ''' The reply reads mConnectionStatus after WaitForSocketConnectionStatus returns, because that
    ''' field is what ProcessReaderEventNtf fills in before signalling the event.
    ''' </summary>
    Public Function ConnectAndWait(IPAddress As String, Port As Integer) As Boolean
        Try
            Me.mConnectionStatus = ConnectionAttemptStatusType.Failed_Reason_Other_Than_A_Connection_Already_Exists
            Connect(IPAddress, Port)


            If WaitForSocketConnectionStatus(mConnectionStatus) Then
                Return (mConnectionStatus = ConnectionAttemptStatusType.Success)
            Else
                Return False
            End If
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Critical, "ConnectAndWait", ex)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' CLOSE_CONNECTION goes out first while the link is still open, and can take up to
    ''' CommandResponseTimeout; any failure there is ignored, and the link is then closed and
    ''' ConnectionStatusChanged(False) raised whatever the reader answered.
    ''' </summary>
    Public Sub Disconnect()
        Try
            Try
                CloseConnection()
            Catch ex As Exception
                'what can we do?
            End Try

            mProtocol.Disconnect()
            RaiseEvent ConnectionStatusChanged(Me, False)
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Returns True only when the event was signalled within the wait time, and resets it so the
    ''' next attempt starts unsignalled.
    ''' </summary>
    Public Function WaitForSocketConnectionStatus(ByRef Status As ConnectionAttemptStatusType) As Boolean
        If mConnectionStatusEvent.WaitOne(WaitForConnectionStatusEventMS, False) Then
            mConnectionStatusEvent.Reset()
            Return True
        Else

            Return False
        End If
    End Function
    ''' <summary>
    ''' Because Ack is typed as Message, any reply carrying the matching ID counts as success,
    ''' including an ERROR_MESSAGE.
    ''' </summary>
    Public Function CloseConnection() As Boolean
        Dim Cmd As New CLOSE_CONNECTION(0)
        Dim Ack As Message = Nothing

        Return SendMessage(Cmd, Ack)
    End Function
    ''' <summary>
    ''' Both outputs are zeroed first, so they are 0 whenever the method returns False.
    ''' </summary>
    Public Function GetSupportedVersion(ByRef CurrentVersion As UInt16, ByRef SupportedVersion As UInt16) As Boolean
        CurrentVersion = 0
        SupportedVersion = 0

        Dim cmd As New GET_SUPPORTED_VERSION(0)
        Dim rsp As GET_SUPPORTED_VERSION_RESPONSE = Nothing
        Dim errRsp As ERROR_MESSAGE = Nothing
        If Not Me.SendMessage(cmd, rsp, errRsp) Then


            ' A reader that rejects GET_SUPPORTED_VERSION with M_UnsupportedVersion is taken to
            ' speak only version 1, so both outputs become 1 and the call succeeds.
            If errRsp IsNot Nothing AndAlso errRsp.LLRPStatus.StatusCode = StatusCode.M_UnsupportedVersion Then
                CurrentVersion = 1
                SupportedVersion = CurrentVersion
                Return True
            End If
        Else

            If rsp.LLRPStatus.StatusCode = StatusCode.M_Success Then
                CurrentVersion = rsp.CurrentVersion

                SupportedVersion = rsp.SupportedVersion

                Return True
            End If
        End If




        Return False
    End Function

    ''' <summary>
    ''' On success the list is a new copy of the response's SubParameters; on any failure
    ''' Capabilities stays Nothing.
    ''' </summary>
    Public Function GetReaderCapabilities(RequestedData As GetReaderCapabilitiesRequestedData, ByRef Capabilities As List(Of Parameter)) As Boolean
        Capabilities = Nothing
        Dim cmd As New GET_READER_CAPABILITIES(0, RequestedData)
        Dim rsp As GET_READER_CAPABILITIES_RESPONSE = Nothing
        Dim errRsp As ERROR_MESSAGE = Nothing
        If Me.SendMessage(cmd, rsp, errRsp) Then
            If rsp.LLRPStatus.StatusCode = StatusCode.M_Success Then
                Capabilities = New List(Of Parameter)(rsp.SubParameters)
                Return True
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Under LLRP, zero for AntennaId, GPIPortNum or GPOPortNum asks for every antenna or port,
    ''' which is what the defaults request.
    ''' </summary>
    Public Function GetReaderConfig(RequestedData As GetReaderConfigRequestedData, ByRef Config As List(Of Parameter), Optional ByVal AntennaId As UShort = 0, Optional ByVal GPIPortNum As UShort = 0, Optional ByVal GPOPortNum As UShort = 0) As Boolean
        Dim cmd As New GET_READER_CONFIG(0, AntennaId, RequestedData, GPIPortNum, GPOPortNum)
        Dim rsp As GET_READER_CONFIG_RESPONSE = Nothing
        Config = Nothing
        Dim retVal As Boolean = False
        If Me.SendMessage(cmd, rsp) Then
            If rsp.LLRPStatus.StatusCode = StatusCode.M_Success Then
                Config = New List(Of Parameter)(rsp.SubParameters)
                retVal = True
            End If
        End If

        Return retVal
    End Function

    ''' <summary>
    ''' No reply is awaited here; True only means the command was transmitted, and any report that
    ''' comes back arrives as a message through OnIncomingMessage.
    ''' </summary>
    Public Function GetReport() As Boolean
        Dim GetReportCmd As New GET_REPORT(0)

        Return SendMessageNoReply(GetReportCmd)

    End Function

    Public Function ResetToFactoryDefaults() As Boolean
        ' SET_READER_CONFIG with the reset flag set and no sub-parameters, so the reader only
        ' restores its defaults.
        Dim cmd As New SET_READER_CONFIG(0, True)
        Dim rsp As SET_READER_CONFIG_RESPONSE = Nothing
        Dim retVal As Boolean = False
        If Me.SendMessage(cmd, rsp) Then
            retVal = (rsp.LLRPStatus.StatusCode = StatusCode.M_Success)
        End If

        Return retVal
    End Function
    Public Function DeleteROSpec(ROSpecId As UInteger) As Boolean
        Dim cmd As New DELETE_ROSPEC(0, ROSpecId)
        Dim rsp As DELETE_ROSPEC_RESPONSE = Nothing
        Dim retVal As Boolean = False
        If Me.SendMessage(cmd, rsp) Then
            retVal = (rsp.LLRPStatus.StatusCode = StatusCode.M_Success)
        End If

        Return retVal
    End Function
    Public Function DeleteAccessSpec(AccessSpecId As UInteger) As Boolean
        Dim cmd As New DELETE_ACCESSSPEC(0, AccessSpecId)
        Dim rsp As DELETE_ACCESSSPEC_RESPONSE = Nothing
        Dim retVal As Boolean = False
        If Me.SendMessage(cmd, rsp) Then
            retVal = (rsp.LLRPStatus.StatusCode = StatusCode.M_Success)
        End If

        Return retVal
    End Function
    Public Function SetReaderConfig(ResetToFactoryDefault As Boolean, ConfigParam As Parameter) As Boolean
        ' Wraps the single parameter in a one-item list and uses the list overload.
        Return SetReaderConfig(ResetToFactoryDefault, New List(Of Parameter)({ConfigParam}))
    End Function
    Public Function SetReaderConfig(ResetToFactoryDefault As Boolean, Config As List(Of Parameter)) As Boolean
        Dim cmd As New SET_READER_CONFIG(0, ResetToFactoryDefault)
        Dim rsp As SET_READER_CONFIG_RESPONSE = Nothing
        ' The parameters go into the message in list order after the reset flag, so a reset and
        ' new settings travel in one command.
        cmd.SubParameters.AddRange(Config)
        Dim retVal As Boolean = False
        If Me.SendMessage(cmd, rsp) Then
            retVal = (rsp.LLRPStatus.StatusCode = StatusCode.M_Success)
        End If

        Return retVal
    End Function
    ''' <summary>
    ''' Sent with SendMessageEstablished, so no ID is taken from the counter and no reply is
    ''' awaited; True only means the bytes went out.
    ''' </summary>
    Public Function EnableEventsAndReports() As Boolean
        Dim cmd As New ENABLE_EVENTS_AND_REPORTS(0)

        Return SendMessageEstablished(cmd)
    End Function

#Region "ROSPEC Message Support"
    ''' <summary>
    ''' AddROSpec tries to Add a rospec to the reader and parses
    ''' the status of the response in LastLLRPStatus
    ''' </summary>
    ''' <param name="ROSpec"></param>
    ''' <returns>Boolean success or failure of the response</returns>
    ''' <remarks></remarks>
    Public Function AddROSpec(ROSpec As ROSpec) As Boolean
        Dim cmd As New ADD_ROSPEC(0, ROSpec)
        Dim rsp As ADD_ROSPEC_RESPONSE = Nothing
        Dim errRsp As ERROR_MESSAGE = Nothing
        Dim retVal As Boolean = False
        'failure here indicates a communication problem
        If Me.SendMessage(cmd, rsp, errRsp) Then
            'success indicates a reader level error
            mLastLLRPStatus = rsp.LLRPStatus
            ' A reply that did arrive stores its status, so a caller can read the reader's reason
            ' for a refusal even when the result is False.
            retVal = (rsp.LLRPStatus.StatusCode = StatusCode.M_Success)
        ElseIf errRsp IsNot Nothing Then
            'deal with errors
            mLastError = errRsp
            ' An ERROR_MESSAGE reply also feeds LastLLRPStatus, so callers read the status the
            ' same way in both cases.
            mLastLLRPStatus = mLastError.LLRPStatus
        End If

        Return retVal
    End Function

    Public Function EnableROSpec(ROSpecId As UInteger) As Boolean
        Dim cmd As New ENABLE_ROSPEC(0, ROSpecId)
        Dim rsp As ENABLE_ROSPEC_RESPONSE = Nothing
        Dim retVal As Boolean = False
        If Me.SendMessage(cmd, rsp) Then
            retVal = (rsp.LLRPStatus.StatusCode = StatusCode.M_Success)
        End If

        Return retVal
    End Function
    Public Function DisableROSpec(ROSpecId As UInteger) As Boolean
        Dim cmd As New DISABLE_ROSPEC(0, ROSpecId)
        Dim rsp As DISABLE_ROSPEC_RESPONSE = Nothing
        Dim retVal As Boolean = False
        If Me.SendMessage(cmd, rsp) Then
            retVal = (rsp.LLRPStatus.StatusCode = StatusCode.M_Success)
        End If

        Return retVal
    End Function
    Public Function StartROSpec(ROSpecId As UInteger) As Boolean
        Dim cmd As New START_ROSPEC(0, ROSpecId)
        Dim rsp As START_ROSPEC_RESPONSE = Nothing
        Dim retVal As Boolean = False
        If Me.SendMessage(cmd, rsp) Then
            retVal = (rsp.LLRPStatus.StatusCode = StatusCode.M_Success)
        End If

        Return retVal
    End Function
    Public Function StopROSpec(ROSpecId As UInteger) As Boolean
        Dim cmd As New STOP_ROSPEC(0, ROSpecId)
        Dim rsp As STOP_ROSPEC_RESPONSE = Nothing
        Dim retVal As Boolean = False
        If Me.SendMessage(cmd, rsp) Then
            retVal = (rsp.LLRPStatus.StatusCode = StatusCode.M_Success)
        End If

        Return retVal
    End Function
#End Region

#Region "AccessSpec Message Support"
    Public Function AddAccessSpec(AccessSpec As AccessSpec) As Boolean
        Dim cmd As New ADD_ACCESSSPEC(0, AccessSpec)
        Dim rsp As ADD_ACCESSSPEC_RESPONSE = Nothing
        Dim retVal As Boolean = False
        If Me.SendMessage(cmd, rsp) Then
            retVal = (rsp.LLRPStatus.StatusCode = StatusCode.M_Success)
        End If

        Return retVal
    End Function

    Public Function EnableAccessSpec(AccessSpecId As UInteger) As Boolean
        Dim cmd As New ENABLE_ACCESSSPEC(0, AccessSpecId)
        Dim rsp As ENABLE_ACCESSSPEC_RESPONSE = Nothing
        Dim retVal As Boolean = False
        If Me.SendMessage(cmd, rsp) Then
            retVal = (rsp.LLRPStatus.StatusCode = StatusCode.M_Success)
        End If

        Return retVal
    End Function
    Public Function DisableAccessSpec(AccessSpecId As UInteger) As Boolean
        Dim cmd As New DISABLE_ACCESSSPEC(1, AccessSpecId)
        Dim rsp As DISABLE_ACCESSSPEC_RESPONSE = Nothing
        Dim retVal As Boolean = False

        If Me.SendMessage(cmd, rsp) Then

            retVal = (rsp.LLRPStatus.StatusCode = StatusCode.M_Success)
        End If

        Return retVal
    End Function

#End Region


    ''' <summary>
    ''' Typed layer over the untyped SendMessage: an ERROR_MESSAGE reply goes to ErrRsp and gives
    ''' False, and a reply of any type other than T leaves Rsp as Nothing and also gives False.
    ''' </summary>
    Public Function SendMessage(Of T As Message)(Cmd As Message, ByRef Rsp As T, Optional ByRef ErrRsp As ERROR_MESSAGE = Nothing) As Boolean
        Rsp = Nothing
        ErrRsp = Nothing
        Dim MessageObj As Message = Nothing
        If Not SendMessage(Cmd, MessageObj) Then
            Return False
        End If

        If MessageObj.Type = ERROR_MESSAGE._Type Then   'error returned in the Rsp variable
            ErrRsp = TryCast(MessageObj, ERROR_MESSAGE)
            Return False
        End If

        Rsp = TryCast(MessageObj, T)

        Return Rsp IsNot Nothing
    End Function
    ''' <summary>
    ''' Sends a Message to the associated LLRP Read and optionally 
    ''' waits for a single associated reply if the rsp parameter
    ''' is assigned a Nothing value
    ''' </summary>
    ''' <param name="Cmd">Message to be sent</param>
    ''' <param name="Rsp">LLRP Message Response</param>
    ''' <returns>Boolean Success</returns>
    ''' <remarks>Returns True if the command was sent and no response was received/expected or
    ''' the message was successfully sent and the response was recieved. False is returned if there is 
    ''' any error other than an ERROR_MESSAGE</remarks>
    Public Function SendMessage(Cmd As Message, ByRef Rsp As Message) As Boolean

        ' Every call gets a fresh ID here, whatever ID the message was built with, so the reply
        ' can be matched against it.
        Cmd.MessageID = GetNewMessageId()
        Rsp = Nothing
        Return SendMessageEstablishedMID(Cmd, Rsp)
    End Function

    Public Function SendMessageNoReply(ByVal Cmd As Message) As Boolean
        Cmd.MessageID = GetNewMessageId()

        Return SendMessageEstablished(Cmd)
    End Function
    ''' <summary>
    ''' Returns the current counter and then advances it: the first call returns 0 and leaves 1; at
    ''' UInt32.MaxValue it returns MaxValue and wraps the counter to 0 instead of overflowing.
    ''' </summary>
    Private Function GetNewMessageId() As UInt32
        Dim retVal As UInt32 = mCurrentMsgID
        If mCurrentMsgID >= UInt32.MaxValue Then
            mCurrentMsgID = 0
        Else
            mCurrentMsgID += 1
        End If
        Return retVal
    End Function

    Private Function SendMessageEstablishedMID(Cmd As Message, ByRef Rsp As Message) As Boolean
        If Not IsConnected Then
        End If

        Dim Retval As Boolean = False
        Rsp = Nothing
        Try
            If SendMessageEstablished(Cmd) Then
                'get the response
                RxRsp(Rsp, CommandResponseTimeout)
                ' Only the first queued message is checked; if its ID differs from the command's,
                ' that message is already dequeued and dropped, and the call returns False.
                If Rsp IsNot Nothing AndAlso Rsp.MessageID = Cmd.MessageID Then
                    Return True
                End If
            Else
                AppLogger.LogMsg(LogLevel.Error, "Command send failed for command {0}", Cmd.MessageID)
            End If
        Catch ex As Exception
            'could not send command
            AppLogger.LogMsg(LogLevel.Critical, "SendMessageEstablishedMID", ex)
        End Try

        Return Retval
    End Function

    ''' <summary>
    ''' Any exception from the transmit is swallowed and reported only as False.
    ''' </summary>
    Private Function SendMessageEstablished(Cmd As Message) As Boolean
        Dim Retval = False
        Try
            If mProtocol.TxCommand(Cmd) Then
                Retval = True
            Else
                'could not send command
            End If
        Catch ex As Exception
            'could not send command

        End Try

        Return Retval
    End Function


    ''' <summary>
    ''' Waits a set time for a response from the LLRP Device and returns the response if one is available as rsp
    ''' </summary>
    ''' <param name="Rsp"></param>
    ''' <param name="Timeout"></param>
    ''' <returns></returns>
    ''' <remarks>returns true if a response was recieved.</remarks>
    Protected Function RxRsp(ByRef Rsp As Message, Optional ByVal Timeout As Integer = -1) As Boolean
        Dim RetVal = False
        Rsp = Nothing
        Try
            'wait for the response

            Rsp = RxResponse(Timeout)
            RetVal = (Rsp IsNot Nothing)
            If Rsp Is Nothing Then
                AppLogger.LogMsg(LogLevel.Error, "No response for command received")
            End If


        Catch ex As Exception
            'something went wrong
            AppLogger.LogMsg(LogLevel.Information, "RxResponse failed: {0}", ex.Message)
        End Try
        Return RetVal
    End Function

    ''' <summary>
    ''' Dequeues the oldest queued reply, waiting up to Timeout for one; returns Nothing when none
    ''' arrives in that time.
    ''' </summary>
    Public Function RxResponse(Optional Timeout As Integer = -1) As Message
        Dim Cmd As Message = Nothing

        If mCommands.TryDequeue(Cmd, Timeout) Then
            Return Cmd
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Notifications are handled inline and never reach mCommands, so a command waiting in
    ''' RxResponse only ever sees replies.
    ''' </summary>
    Private Sub OnIncomingMessage(Msg As Message)
        If Msg.IsNotification Then
            'process the notification automatically
            ProcessNtf(Msg)
        Else
            'add message to the incoming message buffer
            mCommands.Enqueue(Msg)
        End If
    End Sub
    Protected Sub ProcessNtf(NtfFrame As Message)
        Try
            Select Case NtfFrame.Type
                Case MessageType.RO_ACCESS_REPORT
                    RaiseEvent OnRoAccessReportReceived(Me, DirectCast(NtfFrame, RO_ACCESS_REPORT))
                Case MessageType.READER_EVENT_NOTIFICATION
                    ' Handlers run before ProcessReaderEventNtf, so an exception from a handler
                    ' drops into the Catch and the connection-status update for that notification
                    ' is skipped.
                    RaiseEvent OnReaderEventNotification(Me, DirectCast(NtfFrame, READER_EVENT_NOTIFICATION).ReaderEventNotificationData)
                    ProcessReaderEventNtf(DirectCast(NtfFrame, READER_EVENT_NOTIFICATION))
                Case MessageType.KEEPALIVE
                    RaiseEvent OnKeepAlive(Me)
                    ' The KEEPALIVE_ACK is built with the keepalive's own message ID and sent
                    ' without waiting, because LLRP expects no reply to the acknowledgement.
                    SendMessageEstablished(New KEEPALIVE_ACK(NtfFrame.MessageID))
            End Select
        Catch ex As Exception

        End Try

    End Sub
    Private Sub ProcessReaderEventNtf(Notification As READER_EVENT_NOTIFICATION)
        For Each Param In Notification.ReaderEventNotificationData.SubParameters
            Select Case Param.Type
                Case ParameterType.ConnectionAttemptEvent
                    ' Status is stored before the event is set, so a connect method that wakes up
                    ' always reads this attempt's result.
                    mConnectionStatus = DirectCast(Param, ConnectionAttemptEvent).Status
                    mConnectionStatusEvent.Set()
                    RaiseEvent ConnectionStatusChanged(Me, mConnectionStatus = ConnectionAttemptStatusType.Success)
                Case ParameterType.ConnectionCloseEvent
                    'signal disconnect
                    mConnectionStatus = ConnectionAttemptStatusType.Failed_Reason_Other_Than_A_Connection_Already_Exists
                    RaiseEvent ConnectionStatusChanged(Me, False)
                ' These event types are accepted and deliberately take no action here.
                Case ParameterType.ReaderExceptionEvent
                Case ParameterType.RFSurveyEvent
                Case ParameterType.AISpecEvent
                Case ParameterType.AntennaEvent
                Case ParameterType.ROSpecEvent
                Case ParameterType.ReportBufferLevelWarningEvent
                Case ParameterType.ReportBufferOverflowErrorEvent
            End Select
        Next
    End Sub
End Class
End Namespace
