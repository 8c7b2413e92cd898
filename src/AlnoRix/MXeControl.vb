' Runs a worker loop that owns one RFID reader connection, connects it, configures it, and then
' serves read, write and kill requests. Public Start/Stop methods only push CtrlEvent items onto
' mEventQueue. ThreadMain drains that queue through ProcessEvent. ProcessEvent sets or resets the
' kill, write and poll wait handles that ThreadMain's WaitAny then acts on. Each outcome goes back
' onto the queue as a new event, which raises the public events. A one-shot timer posts
' ProcessTimeout, and an idle wait that times out checks the reader's temperature to detect a lost
' connection, which leads to a reconnect.
Imports RenleTro
Imports RenleTro.Logger
Imports RenleTro.RFID
Imports RenleTro.Utility
Imports RenleTro.RFID.ThingMagic


Namespace Global.AlnoRix
''' <summary>
''' Reader I/O is done only inside ThreadMain and the methods it calls. Most public methods only
''' enqueue events or set fields that are sent to the reader at the next configuration.
''' </summary>
Public Class MXeControl
    Inherits RenleTro.Threading.ThreadManager


#Region "Events"

    Public Delegate Sub ConnectionStatusChangedDelegate(ByVal IsConnected As Boolean)
    Public Delegate Sub RFIDTagsReadDelegate(ByVal sender As MXeControl, ByVal TagList As List(Of RenleTro.RFID.ThingMagic.C1G2.RFIDTag))
    Public Delegate Sub StatusChangeDelegate(ByVal sender As MXeControl, ByVal Status As CtrlState)
    Public Delegate Sub WriteDataResponseDelegate(ByVal sender As MXeControl, ByVal Status As Boolean, ByVal DataWritten() As UShort, ByVal FailedMsg As String)
    Public Delegate Sub KillTagResponseDelegate(ByVal sender As MXeControl, ByVal TagKilled() As UShort, ByVal Status As Boolean, ByVal FailedMsg As String)
    Public Delegate Sub RFIDProcessTimeoutDelegate(ByVal sender As MXeControl)
    Public Delegate Sub ReaderInformationChangeDelegate(ByVal sender As MXeControl, ByVal ReaderInfo As ReaderInformation)

    ''' <summary>
    ''' Every RaiseEvent in this class runs inside ThreadMain or a method it calls, so handlers run
    ''' on that thread and hold up the loop until they return. A handler that calls a
    ''' Stop...WithWait method waits on its own thread and gets False after the timeout.
    ''' </summary>
    Public Event ConnectionStatusChanged As ConnectionStatusChangedDelegate
    Public Event RFIDTagsRead As RFIDTagsReadDelegate
    Public Event StatusChange As StatusChangeDelegate
    Public Event WriteDataResponse As WriteDataResponseDelegate
    Public Event KillTagResponse As KillTagResponseDelegate
    Public Event RFIDProcessTimeout As RFIDProcessTimeoutDelegate
    Public Event ReaderInformationChange As ReaderInformationChangeDelegate

#End Region

#Region "Declarations"

    Protected Const MIN_WAKEUP_INTERVAL_MS As Integer = 10000
    Protected Const MAX_WAKEUP_INTERVAL_MS As Integer = 60000
    Protected Const DEFAULT_WAKEUP_INTERVAL_MS As Integer = 60000
    ''' <summary>
    ''' Timeout for the WaitAny in ThreadMain. When nothing is signalled for this long, the
    ''' temperature query runs as a connection check.
    ''' </summary>
    Protected mWakeupInterval As Integer

    ''' <summary>
    ''' Used for ReadTag() with no argument, for every poll cycle of a continuous read, for the
    ''' single inventory before a write or kill, and as the timeout of the kill-password write.
    ''' </summary>
    Private Const DEFAULT_READ_TIMEOUT As Integer = 500
    Protected mMercuryComm As MercuryComm
    Protected mComPort As String
    Protected mSerialNumber As String
    Protected mAntenna As Antennas
    Protected mTempDegreesC As Byte
    Protected mTxPower_dBm As Double
    Protected Const KILL_PASSWORD As UInt32 = &HDEADC0DEUI
    ''' <summary>
    ''' The same 32-bit value as KILL_PASSWORD, split into two 16-bit words with the high word
    ''' first, as written to the reserved bank before the kill.
    ''' </summary>
    Protected Shared ReadOnly KILL_PASSWORD_ARRAY() As UShort = {&HDEAD, &HC0DE}
    Protected mGen2StartingQ As Byte
    Protected mGen2Session As C1G2.Session
    Protected mGen2Target As C1G2.Target
    ''' <summary>
    ''' Set by ProcessEvent from a WriteTagStart/ReWriteTagStart payload and read by the write step
    ''' in ThreadMain on the same thread.
    ''' </summary>
    Protected mTagDataToWrite() As UShort
    Protected mTagRewrite As Boolean
    ''' <summary>
    ''' EPC hex string that KillTag compares exactly, as a string, against the single tag found in
    ''' the field.
    ''' </summary>
    Protected mTagToKill As String
    ''' <summary>
    ''' The only channel from callers and from the timer into the worker loop. Worker steps also
    ''' enqueue their own results here, so follow-up work runs in order on the worker thread.
    ''' </summary>
    Protected mEventQueue As Utility.BlockingQueue(Of CtrlEvent)
    Protected mCurrentState As CtrlState
    ''' <summary>
    ''' Written only by the worker thread and read by IsIdle from any thread. It tracks the end of a
    ''' read, write or kill separately from mCurrentState.
    ''' </summary>
    Protected mIsIdle As Boolean
    ''' <summary>
    ''' One-shot timer, armed with Change(mProcessTimeOut_ms, -1) at each start and disarmed with
    ''' Change(-1, -1) at each stop. When it fires, it only enqueues ProcessTimeout.
    ''' </summary>
    Protected mProcessTimeOutTimer As System.Threading.Timer
    ''' <summary>
    ''' Set on the caller's thread by each Start method just before the start event is enqueued.
    ''' ProcessEvent reads it when it arms the timer, so the latest start call sets the timeout.
    ''' </summary>
    Protected mProcessTimeOut_ms As Integer
    Protected mKillTagEvent As System.Threading.ManualResetEvent
    ''' <summary>
    ''' Manual-reset, so while set it stays signalled and each pass of ThreadMain performs another
    ''' TID read. A continuous read therefore runs until ReadTagStop or ProcessTimeout resets it.
    ''' </summary>
    Protected mPollReaderEvent As System.Threading.ManualResetEvent
    ''' <summary>
    ''' Auto-reset: each Set releases one waiter in a Stop...WithWait call. A Set left from a stop
    ''' that no one waited for satisfies the next wait at once.
    ''' </summary>
    Protected mReadTagStopped As System.Threading.AutoResetEvent
    Protected mKillTagStopped As System.Threading.AutoResetEvent
    Protected mWriteTagEvent As System.Threading.ManualResetEvent
    Protected mWriteTagStopped As System.Threading.AutoResetEvent
    Protected Const ThreadSleep As Integer = 250
    ''' <summary>
    ''' Tried in list order when connecting, so a reader still at its power-up rate is found on the
    ''' first attempt.
    ''' </summary>
    Protected BaudRateList As List(Of Integer)

    Public Enum CtrlState
        [Idle]
        [Initializing]
        [ReadingTag]
        [WritingTag]
        [Gen2Inventory]
        [Gen2AutoInventory]
        [GetReaderStatus]
        [Gen2WriteEPC]
        [KillingTag]
        [Stopped]
        [Faulted]
    End Enum

    Public Enum CtrlEventId
        [ReadTagStart]
        [ReadTagStop]
        [ReadTag]
        [ReadTagWithTID]
        [TagRead]
        [WriteTagStart]
        [WriteTagStop]
        [ReWriteTagStart]
        [ReWriteTagStop]
        [TagWritten]
        [TagWriteFailed]
        [KillTagStart]
        [KillTagStop]
        [TagKilled]
        [TagKillFailed]
        [ProcessTimeout]
        [GetReaderStatus]
    End Enum

    ''' <summary>
    ''' Data carries the payload for the event: a UShort timeout for ReadTag, a UShort() for write
    ''' starts, TagWritten and TagKilled, and a String for KillTagStart and the two failure events.
    ''' </summary>
    Public Class CtrlEvent
        Public EventId As CtrlEventId
        Public Data As Object
        Public Sub New(ByVal EventId As CtrlEventId)
            Me.New(EventId, Nothing)
        End Sub
        Public Sub New(ByVal EventId As CtrlEventId, ByVal Data As Object)
            Me.EventId = EventId
            Me.Data = Data
        End Sub


        ''' <summary>
        ''' For example, a ReadTag event with Data 500 gives "ReadTag 500". An event with no payload
        ''' gives only the id name.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim result As String = EventId.ToString()
            If Data IsNot Nothing Then
                result &= " " & Data.ToString()
            End If
            Return result
        End Function
    End Class

    ''' <summary>
    ''' Holds one tag sighting: the decoded EPC and antenna/RSSI metadata, plus optional TID words
    ''' and Gen2 access results filled in by other code.
    ''' </summary>
    Public Class TagActivity
        Public EPCTag As RenleTro.RFID.EPCglobal.TDS.EPCEncoding
        Public Antenna As Integer
        Public RSSI As SByte
        Public SerializedTID As List(Of UShort)
        Public ReadCount As Integer
        Public Frequency As UInteger
        Public TimeStamp As UInteger
        Public Phase As UShort
        Public ProtocolID As Byte
        Public TagDataLength As UShort
        Public TagData() As UShort
        Public GPIO As Byte

        Public Gen2TagAccessStatus As C1G2.AccessStatus
        Public Gen2AccessDataError As C1G2.ErrorCodes
        Public Gen2WriteResult As C1G2.WriteResult
        Public Gen2Handle As UShort


        Public Sub New(ByVal Tag As RenleTro.RFID.EPCglobal.TDS.EPCMemory, ByVal Ant As Integer, ByVal RSSI As SByte)
            ' The EPC memory is decoded once here through the factory. ToString later shows
            ' nothing if this leaves EPCTag as Nothing.
            EPCTag = RenleTro.RFID.EPCglobal.TDS.EPCEncodingFactory.Create(Tag)
            Me.Antenna = Ant
            Me.RSSI = RSSI
        End Sub

        Public Sub New(ByVal Tag As RenleTro.RFID.EPCglobal.TDS.EPCMemory, ByVal Ant As Integer, ByVal RSSI As SByte, ByVal SerializedTID As List(Of UShort))
            Me.new(Tag, Ant, RSSI)
            ' AddRange copies the words into a new list, so later changes to the caller's list do
            ' not affect this tag. A Nothing TID leaves SerializedTID as Nothing.
            If SerializedTID IsNot Nothing Then
                Me.SerializedTID = New List(Of UShort)
                Me.SerializedTID.AddRange(SerializedTID)
            End If
        End Sub

        Public ReadOnly Property SerializedTIDString As String
            Get
                ' Returns Nothing rather than an empty string when there is no TID, so callers can
                ' tell "no TID" apart from a formatted value.
                If SerializedTID Is Nothing OrElse SerializedTID.Count = 0 Then Return Nothing
                ' Each word becomes four uppercase hex digits separated by spaces. For example,
                ' words {1, 10} give "0001 000A".
                Return Utility.ArrayEx.AsString(SerializedTID.ToArray, "X4", " ")
            End Get
        End Property

        ''' <summary>
        ''' Gives "EPC ANT=n RSSI=n", adding " TID=[...]" when a TID list exists. It returns "" when
        ''' there is no EPC or when formatting throws, so it never raises.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim result As String = ""
            Try
                If EPCTag IsNot Nothing Then
                    result = String.Format("{0} ANT={1} RSSI={2}", _
                                           EPCTag.ToString, _
                                           Antenna, _
                                           RSSI)
                    If SerializedTID IsNot Nothing Then
                        result &= " TID=[" & Utility.ArrayEx.AsString(SerializedTID.ToArray, "X4", " ") & "]"
                    End If
                Else
                    result = ""
                End If
            Catch ex As Exception
                result = ""
            End Try
            Return result
        End Function


    End Class

#End Region


    Public Sub New()
        mEventQueue = New Utility.BlockingQueue(Of CtrlEvent)
        mKillTagEvent = New System.Threading.ManualResetEvent(False)
        mWriteTagEvent = New System.Threading.ManualResetEvent(False)
        mPollReaderEvent = New System.Threading.ManualResetEvent(False)
        mReadTagStopped = New System.Threading.AutoResetEvent(False)
        mKillTagStopped = New System.Threading.AutoResetEvent(False)
        mWriteTagStopped = New System.Threading.AutoResetEvent(False)
        ' Created disarmed (Infinite due time and period). Only ProcessEvent's start cases arm it.
        mProcessTimeOutTimer = New System.Threading.Timer(AddressOf ProcessTimeOutElapsed, Nothing, System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)
        ' 9600 is the module's power-up rate; 115200 is the rate it is moved to once connected.
        BaudRateList = New List(Of Integer) From {9600, 115200}
        ' The interval is fixed at the default here and nothing in this class changes it.
        mWakeupInterval = DEFAULT_WAKEUP_INTERVAL_MS
    End Sub

#Region "Properties"

    ''' <summary>
    ''' Setting a port clears the serial number and the other way round, so the last one set chooses
    ''' how InitializeReader connects. The change applies only when the worker next connects.
    ''' </summary>
    Public Property ComPort() As String
        Get
            Return mComPort
        End Get
        Set(ByVal value As String)
            mComPort = value
            mSerialNumber = Nothing
        End Set
    End Property

    Public Property SerialNumber() As String
        Get
            Return mSerialNumber
        End Get
        Set(ByVal value As String)
            mSerialNumber = value
            mComPort = Nothing
        End Set
    End Property

    Public ReadOnly Property IsConnected() As Boolean
        Get
            ' Short-circuits on Nothing, so it is False before the first connect attempt and after
            ' a failed one.
            Return (mMercuryComm IsNot Nothing) AndAlso mMercuryComm.IsConnected
        End Get
    End Property

    Public ReadOnly Property IsIdle() As Boolean
        Get
            Return mIsIdle
        End Get
    End Property

    Public Property TxPower() As Double
        Get
            Return mTxPower_dBm
        End Get
        Set(ByVal value As Double)
            ' The stored power reaches the reader only at the next SetReaderConfiguration, which
            ' holds it to the reader's limits.
            mTxPower_dBm = value
        End Set
    End Property

    ''' <summary>
    ''' The value is sent for both arguments of SetSingleTagAntennaPort at the next
    ''' SetReaderConfiguration. That runs on connect and at every read, write or kill start.
    ''' </summary>
    Public Property Antenna() As Antennas
        Get
            Return mAntenna
        End Get
        Set(ByVal value As Antennas)
            mAntenna = value
        End Set
    End Property

    ''' <summary>
    ''' Cast to Byte and sent to the reader at the next SetReaderConfiguration, the same as
    ''' Gen2Target.
    ''' </summary>
    Public Property Gen2Session() As C1G2.Session
        Get
            Return mGen2Session
        End Get
        Set(ByVal value As C1G2.Session)
            mGen2Session = value
        End Set
    End Property

    Public Property Gen2Target() As C1G2.Target
        Get
            Return mGen2Target
        End Get
        Set(ByVal value As C1G2.Target)
            mGen2Target = value
        End Set
    End Property

    Public Property Gen2StartingQ() As Byte
        Get
            Return mGen2StartingQ
        End Get
        Set(ByVal value As Byte)
            ' Byte cannot be negative, so only values above 15 are refused. A refused value is
            ' ignored silently and the previous Q is kept.
            If value >= 0 AndAlso value <= 15 Then
                mGen2StartingQ = value
            End If
        End Set
    End Property

    Public Overrides ReadOnly Property Name() As String
        Get
            Return ("MXeControl")
        End Get
    End Property

    Public ReadOnly Property Id() As String
        Get
            If mMercuryComm Is Nothing Then Return Nothing
            Return mMercuryComm.ReaderSerialNumber
        End Get
    End Property

    Public ReadOnly Property ActivationKey() As String

        Get
            ' VB string concatenation treats Nothing as empty. With serial "ABC" and no reader
            ' yet, this gives "ABC-".
            Return SerialNumber & "-" & Id
        End Get
    End Property

    Public ReadOnly Property MaxTxPower_dBm() As Double
        Get
            ' Nothing converts to 0.0 for a Double result, so with no reader object both limits
            ' read as 0. Clamping against them would then set the power to 0.
            If mMercuryComm Is Nothing Then Return Nothing
            Return mMercuryComm.MaxTxPower_dBm
        End Get
    End Property

    Public ReadOnly Property MinTxPower_dBm() As Double
        Get
            If mMercuryComm Is Nothing Then Return Nothing
            Return mMercuryComm.MinTxPower_dBm
        End Get
    End Property

#End Region


#Region "Public Methods"

    ''' <summary>
    ''' Goes through the same ProcessEvent case as StartReadTag: a continuous poll of TID reads that
    ''' stops at StopReadTag or when the timeout elapses.
    ''' </summary>
    Public Sub StartReadWithTID(ByVal Timeout_ms As Integer)
        mProcessTimeOut_ms = Timeout_ms
        mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.ReadTagWithTID))
    End Sub

    Public Sub ReadTag()
        ReadTag(DEFAULT_READ_TIMEOUT)
    End Sub

    ''' <summary>
    ''' Queues a single TID read with its own timeout. It does not arm the process timer and does
    ''' not change the state or idle flag.
    ''' </summary>
    Public Sub ReadTag(ByVal Timeout_ms As UInt16)
        mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.ReadTag, Timeout_ms))
    End Sub

    Public Sub StartReadTag(ByVal TimeOut_ms As Integer)
        mProcessTimeOut_ms = TimeOut_ms
        mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.ReadTagStart))
    End Sub

    ''' <summary>
    ''' Blocks the caller until the worker has processed the stop and set mReadTagStopped, or until
    ''' Timeout_ms passes, in which case it logs and returns False.
    ''' </summary>
    Public Function StopReadTagWithWait(Optional ByVal Timeout_ms As Integer = 1500) As Boolean
        Dim result As Boolean = False
        StopReadTag()
        If mReadTagStopped.WaitOne(Timeout_ms, False) Then
            result = True
        Else
            AppLogger.LogMsgUncond(LogLevel.Error, "StopReadTagWithWait() - Failed")
        End If
        Return result
    End Function

    Public Sub StopReadTag()
        mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.ReadTagStop))
    End Sub

    ''' <summary>
    ''' The array is only referenced, not copied, so the caller must not change it until the write
    ''' has been done.
    ''' </summary>
    Public Sub StartWriteTag(ByVal TimeOut_ms As Integer, ByVal TagData() As UInt16)
        mProcessTimeOut_ms = TimeOut_ms
        mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.WriteTagStart, TagData))
    End Sub

    Public Sub StartReWriteTag(ByVal TimeOut_ms As Integer, ByVal TagData() As UInt16)
        mProcessTimeOut_ms = TimeOut_ms
        mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.ReWriteTagStart, TagData))
    End Sub

    ''' <summary>
    ''' Also succeeds when the write ended by itself, because TagWritten and TagWriteFailed both
    ''' queue a WriteTagStop that sets mWriteTagStopped.
    ''' </summary>
    Public Function StopWriteTagWithWait(Optional ByVal Timeout_ms As Integer = 1500) As Boolean
        Dim result As Boolean = False
        StopWriteTag()
        If mWriteTagStopped.WaitOne(Timeout_ms, False) Then
            result = True
        Else
            AppLogger.LogMsgUncond(LogLevel.Error, "StopWriteTagWithWait() - Failed")
        End If
        Return result
    End Function

    Public Sub StopWriteTag()
        mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.WriteTagStop))
    End Sub

    ''' <summary>
    ''' TagToKill must match the tag's FullEPCHexString exactly, including letter case, or the kill
    ''' is refused.
    ''' </summary>
    Public Sub StartKillTag(ByVal TimeOut_ms As Integer, ByVal TagToKill As String)
        mProcessTimeOut_ms = TimeOut_ms
        mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.KillTagStart, TagToKill))
    End Sub

    Public Function StopKillTagWithWait(Optional ByVal Timeout_ms As Integer = 1500) As Boolean
        Dim result As Boolean = False
        StopKillTag()
        If mKillTagStopped.WaitOne(Timeout_ms, False) Then
            result = True
        Else
            AppLogger.LogMsgUncond(LogLevel.Error, "StopKillTagWithWait() - Failed")
        End If
        Return result
    End Function

    Public Sub StopKillTag()
        mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.KillTagStop))
    End Sub


#End Region

    Protected Overrides Sub ThreadMain()
        ' WaitAny returns the lowest index among signalled handles. So shutdown beats queued
        ' events, queued events beat kill and write, and polling runs only when nothing else is
        ' pending.
        Dim WaitHandles() As System.Threading.WaitHandle = {Me.ShutdownEvent, mEventQueue.WaitDequeue, _
                                                    mKillTagEvent, mWriteTagEvent, _
                                                    mPollReaderEvent}

        Dim ShutdownTriggered As Boolean = False
        Dim WaitEntry As Integer = -1

        Do
            Try
                ' This 100 ms wait also paces the loop. During a continuous read there is about
                ' 100 ms between poll reads.
                If Me.ShutdownEvent.WaitOne(100, False) Then
                    ShutdownTriggered = True
                    mPollReaderEvent.Reset()    'if event is set on shutdown then hang at WaitAny in idle loop.
                Else
                    ' While disconnected, each pass tries to connect again. InitializeReader
                    ' sleeps after a failure, so retries happen about once a second.
                    If Not IsConnected Then
                        InitializeReader()
                    Else
                        ' ProcessEvent can enqueue more events, such as the stop that follows a
                        ' result. Re-checking IsEmpty lets those run in the same drain before
                        ' waiting.
                        Do Until mEventQueue.IsEmpty
                            ProcessEvent(mEventQueue.Dequeue)
                        Loop
                        ' The wait only reports which handle fired. The kill, write and poll
                        ' handles are reset in ProcessEvent, except the write handle, which is
                        ' reset below.
                        WaitEntry = System.Threading.WaitHandle.WaitAny(WaitHandles, mWakeupInterval, False)
                        Select Case WaitEntry

                            Case 0  'Shutdown
                            Case 1  'Queue message
                            ' The kill handle is not reset here. The TagKilled/TagKillFailed
                            ' result queues KillTagStop, which resets it in the next drain, so the
                            ' kill is tried once.
                            Case 2  'KillTagEvent
                                Dim FailedMsg As String = Nothing
                                Dim tagKilled() As UShort = Nothing
                                If KillTag(mTagToKill, tagKilled, FailedMsg) Then
                                    mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.TagKilled, tagKilled))
                                Else
                                    mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.TagKillFailed, FailedMsg))
                                End If

                            Case 3  'WriteTagEvent
                                Dim tagDataWritten() As UShort = Nothing
                                Dim FailedMsg As String = Nothing
                                If WriteTagData(mTagDataToWrite, tagDataWritten, FailedMsg) Then
                                    mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.TagWritten, tagDataWritten))
                                Else
                                    mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.TagWriteFailed, FailedMsg))
                                End If
                                mWriteTagEvent.Reset()  'one shot event

                            ' The poll handle stays set, so this read repeats on each pass until a
                            ' stop or timeout resets it. The 6 is the number of TID words read.
                            Case 4  'PollReaderEvent
                                ReadTagDataWithTID(6, DEFAULT_READ_TIMEOUT)

                            ' A failed temperature query counts as a lost reader. After
                            ' disconnecting, IsConnected is False on the next pass, which starts a
                            ' reconnect.
                            Case System.Threading.WaitHandle.WaitTimeout 'Listener timeout
                                If Not mMercuryComm.GetCurrentTemperature(mTempDegreesC) Then
                                    SetState(CtrlState.Faulted)
                                    DisconnectReader()
                                End If
                        End Select
                    End If
                End If
            Catch ex As Exception
                ' The loop keeps running after an exception. If the connection is still up, the
                ' next pass goes on serving events.
                SetState(CtrlState.Faulted)
                AppLogger.LogMsg(LogLevel.Critical, _
                                 "MXeControl.ThreadMain() - Unhandled exception:{0}", _
                                 ex.Message)
            End Try
        Loop Until ShutdownTriggered
        ' Runs only after shutdown was seen, and leaves the state at Stopped as the final status
        ' reported.
        DisconnectReader()
        SetState(CtrlState.Stopped)

    End Sub

    Private Sub ProcessEvent(CurrentEvent As CtrlEvent)
        Select Case CurrentEvent.EventId
            Case CtrlEventId.ReadTagStart, CtrlEventId.ReadTagWithTID
                ' The configuration is sent before polling is enabled, so the first poll read uses
                ' the current power, antenna and Gen2 settings.
                SetReaderConfiguration()
                mPollReaderEvent.Set()
                mIsIdle = False
                SetState(CtrlState.ReadingTag)
                mProcessTimeOutTimer.Change(mProcessTimeOut_ms, -1)
            Case CtrlEventId.ReadTag
                ' DirectCast works because ReadTag(UInt16) boxed a UInt16, which is the same type
                ' as UShort. Any other payload type would throw here.
                ReadTagDataWithTID(6, DirectCast(CurrentEvent.Data, UShort))
            Case CtrlEventId.ReadTagStop
                ' The timer is disarmed first so a pending timeout cannot queue ProcessTimeout
                ' after the read has been stopped.
                mProcessTimeOutTimer.Change(-1, -1)
                mPollReaderEvent.Reset()
                SetState(CtrlState.Idle)
                mIsIdle = True
                mReadTagStopped.Set()
            Case CtrlEventId.WriteTagStart, CtrlEventId.ReWriteTagStart
                ' ReWriteTagStart is handled the same way as WriteTagStart. The only difference is
                ' recorded in mTagRewrite.
                mTagDataToWrite = CType(CurrentEvent.Data, UShort())
                mTagRewrite = CurrentEvent.EventId = CtrlEventId.ReWriteTagStart
                mIsIdle = False
                ' Raised directly instead of through SetState, so mCurrentState keeps its previous
                ' value during a write.
                RaiseEvent StatusChange(Me, CtrlState.WritingTag)
                SetReaderConfiguration()
                mWriteTagEvent.Set()
                mProcessTimeOutTimer.Change(mProcessTimeOut_ms, -1)
            Case CtrlEventId.TagWritten
                ' Queues WriteTagStop before telling listeners of the result. The stop runs in the
                ' same drain loop right after this handler returns.
                StopWriteTag()
                RaiseEvent WriteDataResponse(Me, True, TryCast(CurrentEvent.Data, UShort()), Nothing)
            Case CtrlEventId.TagWriteFailed
                StopWriteTag()
                Dim FailedMsg As String = TryCast(CurrentEvent.Data, String)
                RaiseEvent WriteDataResponse(Me, False, Nothing, FailedMsg)
            ' No public method queues ReWriteTagStop. Both stop ids share this cleanup.
            Case CtrlEventId.WriteTagStop, CtrlEventId.ReWriteTagStop
                mProcessTimeOutTimer.Change(-1, -1)
                mWriteTagEvent.Reset()
                ' A zero-timeout WaitOne only tests the handle. If a continuous read is still
                ' polling, the status goes back to ReadingTag and mIsIdle stays False.
                If Not mPollReaderEvent.WaitOne(0, False) Then
                    mIsIdle = True
                    RaiseEvent StatusChange(Me, CtrlState.Idle)
                Else
                    RaiseEvent StatusChange(Me, CtrlState.ReadingTag)
                End If
                mWriteTagStopped.Set()
            Case CtrlEventId.KillTagStart
                mTagToKill = DirectCast(CurrentEvent.Data, String)
                mIsIdle = False
                SetState(CtrlState.KillingTag)
                SetReaderConfiguration()
                mKillTagEvent.Set()
                mProcessTimeOutTimer.Change(mProcessTimeOut_ms, -1)
            Case CtrlEventId.TagKilled
                StopKillTag()
                RaiseEvent KillTagResponse(Me, TryCast(CurrentEvent.Data, UShort()), True, Nothing)
            Case CtrlEventId.TagKillFailed
                StopKillTag()
                ' Data is always the failure message here. KillTag sets FailedMsg on every False
                ' return.
                RaiseEvent KillTagResponse(Me, Nothing, False, CurrentEvent.Data.ToString)
            Case CtrlEventId.KillTagStop
                mProcessTimeOutTimer.Change(-1, -1)
                mKillTagEvent.Reset()
                If Not mPollReaderEvent.WaitOne(0, False) Then
                    mIsIdle = True
                    SetState(CtrlState.Idle)
                Else
                    SetState(CtrlState.ReadingTag)
                End If
                mKillTagStopped.Set()
            ' Ends a continuous read and marks the controller idle. It does not disarm the timer,
            ' because the timer has already fired once and does not repeat.
            Case CtrlEventId.ProcessTimeout
                mIsIdle = True
                mPollReaderEvent.Reset()
                SetState(CtrlState.Idle)
                RaiseEvent RFIDProcessTimeout(Me)
            Case Else
        End Select

    End Sub

    ''' <summary>
    ''' Set state of controller
    ''' </summary>
    Protected Sub SetState(ByVal NewState As CtrlState)
        ' Raises StatusChange only on a real change. For example, Faulted followed by Faulted
        ' raises nothing, and mCurrentState is still written every time.
        If mCurrentState <> NewState Then
            RaiseEvent StatusChange(Me, NewState)
        End If
        mCurrentState = NewState
    End Sub

    ''' <summary>
    ''' Connects and configures the reader. Success leaves the controller Idle. Failure leaves it
    ''' Faulted or disconnected, so ThreadMain tries again on a later pass.
    ''' </summary>
    Private Sub InitializeReader()
        Dim connectError As String = Nothing
        Dim BaudRate As Integer = 9600
        SetState(CtrlState.Initializing)
        ' A serial number takes precedence over a COM port. The property setters normally leave
        ' only one of them set.
        If Not String.IsNullOrEmpty(mSerialNumber) Then
            connectError = InitReaderBySerialNumber(mSerialNumber, BaudRate)
        ElseIf Not String.IsNullOrEmpty(mComPort) Then
            connectError = InitReaderByComPort(mComPort, BaudRate)
        Else
            connectError = "No serial number or COM port specified."
        End If
        If Not String.IsNullOrEmpty(connectError) Then
            SetState(CtrlState.Faulted)
            ' Slows the reconnect loop in ThreadMain after a failed connect.
            System.Threading.Thread.Sleep(1000)
            Return
        Else
            ' BaudRate was set by the Init call to the rate that answered. A reader found at 9600
            ' is moved to 115200 before it is configured.
            If BaudRate <> 115200 Then
                mMercuryComm.SetBaudRate(115200)
            End If
            If InitReader() Then
                RaiseEvent ConnectionStatusChanged(True)
                RaiseEvent ReaderInformationChange(Me, mMercuryComm.ReaderInfo)
                mIsIdle = True
                SetState(CtrlState.Idle)
            Else
                ' A configuration failure drops the connection, so the next pass reconnects and
                ' runs the full setup again.
                DisconnectReader()
            End If
        End If

    End Sub

    Private Function InitReaderByComPort(ByVal ComPort As String, ByRef BaudRate As Integer) As String
        If mMercuryComm Is Nothing Then
            mMercuryComm = New MercuryComm
        Else
            ' Any existing reader object is disconnected and replaced, so each attempt starts from
            ' a new MercuryComm.
            mMercuryComm.Disconnect() : mMercuryComm = New MercuryComm
        End If
        If Not String.IsNullOrEmpty(ComPort) Then
            ' Stops at the first rate that connects. If none does, BaudRate keeps the caller's
            ' value and the connection state reports the failure.
            For Each BaudRateToTry As Integer In BaudRateList
                mMercuryComm.Connect(ComPort, BaudRateToTry)
                If mMercuryComm.IsConnected Then
                    BaudRate = BaudRateToTry
                    Exit For
                End If
            Next
        End If

        ' Raised on both success and failure. InitializeReader raises it again with True only
        ' after the reader has also been configured.
        RaiseEvent ConnectionStatusChanged(mMercuryComm.IsConnected)

        If Not mMercuryComm.IsConnected Then
            Return "Connection Failed"
        Else
            Return Nothing
        End If

    End Function

    Private Function InitReaderBySerialNumber(ByVal SerialNumber As String, _
                                              ByRef BaudRate As Integer) As String

        If mMercuryComm Is Nothing Then
            mMercuryComm = New MercuryComm
        Else
            mMercuryComm.Disconnect() : mMercuryComm = New MercuryComm
        End If

        If Not String.IsNullOrEmpty(SerialNumber) Then
            For Each BaudRateToTry As Integer In BaudRateList
                ' A new FTDI USB connection, opened by device serial number with 8 data bits, no
                ' parity and 1 stop bit, is made for each baud rate tried.
                Dim FTDIConnection As New FTDI.FTDIUSBConnection(SerialNumber, BaudRateToTry, FTDI.FTDI.Data_Bits.BITS_8, FTDI.FTDI.Parity.None, FTDI.FTDI.Stop_Bits.STOP_BIT_1)
                mMercuryComm.Connect(FTDIConnection)
                If mMercuryComm.IsConnected Then
                    BaudRate = BaudRateToTry
                    Exit For
                End If
            Next
        End If

        RaiseEvent ConnectionStatusChanged(mMercuryComm.IsConnected)

        If Not mMercuryComm.IsConnected Then
            Return "Connection Failed"
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Always raises ConnectionStatusChanged(False), even when there was nothing to disconnect. The
    ''' return value is always 0.
    ''' </summary>
    Private Function DisconnectReader() As Integer
        If mMercuryComm IsNot Nothing AndAlso mMercuryComm.IsConnected Then
            mMercuryComm.Disconnect()
        End If
        RaiseEvent ConnectionStatusChanged(False)
        Return 0
    End Function

    Private Function InitReader() As Boolean
        Dim result As Boolean = False

        Dim CurrentRegion As RegionCodes = RegionCodes.NA


        ' The region the reader reports is used as is. The call's result is not checked, so the NA
        ' default is kept if it reports nothing.
        mMercuryComm.GetValidRegion(CurrentRegion)
        ' Each step runs only if every earlier step succeeded, so the first failure ends setup and
        ' InitReader returns False.
        result = mMercuryComm.SetCurrentTagProtocol(ApplicationProtocol.Gen2)
        If result Then
            result = mMercuryComm.SetCurrentRegion(CurrentRegion)
        End If

        If result Then
            result = mMercuryComm.SetReaderConfiguration(RFID.ThingMagic.ReaderConfigCode.Extended_EPC, 1)
        End If

        If result Then
            result = mMercuryComm.SetReaderConfiguration(ReaderConfigCode.RSSI_In_dBm, 1)
        End If

        If result Then
            ' The final step sends the user-set power, antenna and Gen2 settings, the same as
            ' before each operation.
            result = SetReaderConfiguration()
        End If
        Return result
    End Function

    ''' <summary>
    ''' Called on connect and at each read, write or kill start, so property changes reach the
    ''' reader at those points. The clamp changes mTxPower_dBm itself, so TxPower then reads back
    ''' the clamped value.
    ''' </summary>
    Private Function SetReaderConfiguration() As Boolean
        Dim result As Boolean = False

        ' The reader's limits are known once it exists. Power goes to the reader as dBm times 100,
        ' e.g. 27.5 dBm -> 2750.
        If mTxPower_dBm < MinTxPower_dBm Then
            mTxPower_dBm = MinTxPower_dBm
        ElseIf mTxPower_dBm > MaxTxPower_dBm Then
            mTxPower_dBm = MaxTxPower_dBm
        End If
        result = mMercuryComm.SetWriteTxPower(CUShort(mTxPower_dBm * 100))
        If result Then
            result = mMercuryComm.SetReadTxPower(CUShort(mTxPower_dBm * 100))
        End If

        If result Then
            ' Steps run in order and stop at the first failure. In that case the settings after it
            ' are not sent, and the False result is ignored by the ProcessEvent callers.
            result = mMercuryComm.SetSingleTagAntennaPort(mAntenna, mAntenna)
        End If

        If result Then
            result = mMercuryComm.SetProtocolConfiguration(ProtocolValue.Gen2, _
                                                           0, _
                                                           Nothing, _
                                                           CByte(mGen2Session))

        End If

        If result Then
            result = mMercuryComm.SetProtocolConfiguration(ProtocolValue.Gen2, _
                                                           18, _
                                                           CByte(0), _
                                                           Nothing)
        End If

        If result Then
            result = mMercuryComm.SetProtocolConfiguration(ProtocolValue.Gen2, _
                                                           1, _
                                                           CByte(1), _
                                                           CByte(mGen2Target))
        End If

        If result Then
            result = mMercuryComm.SetProtocolConfiguration(ProtocolValue.Gen2, _
                                                           2, _
                                                           Nothing, _
                                                           CByte(1))
        End If

        Return result
    End Function

    ''' <summary>
    ''' Inventories tags without reading extra memory and raises RFIDTagsRead with every buffered
    ''' tag. No TID check is made.
    ''' </summary>
    Private Sub ReadTagData(Optional ByVal Timeout As UInt16 = DEFAULT_READ_TIMEOUT)

        Dim MyTagList As New List(Of C1G2.RFIDTag)
        Dim TagsRead As New List(Of C1G2.RFIDTag)
        Dim TagsFound As Byte
        Dim rc As Boolean = False
        Dim loopCount As Integer = 0
        Try
            rc = mMercuryComm.ClearTagBuffer
            rc = mMercuryComm.ReadTagMultiple(Timeout, TagsFound)
            If rc AndAlso TagsFound > 0 Then
                ' GetTagsInBuffer may return only part of the buffer. The loop keeps fetching
                ' until the reader reports no tags left and collects each batch.
                Do
                    rc = mMercuryComm.GetTagsInBuffer(MetaDataFlags.NONE, MyTagList)
                    rc = mMercuryComm.GetNumberTagsInBuffer(loopCount)
                    TagsRead.AddRange(MyTagList)

                Loop While loopCount > 0
            End If

            ' rc holds only the last call's result. A failed call is treated as a fault unless the
            ' reader's last status is Success.
            If Not rc AndAlso mMercuryComm.LastStatusCode <> MercuryComm.StatusCode.Success Then
                SetState(CtrlState.Faulted)
            End If
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Critical, _
                             "MXeControl.ReadTagData(): Exception occured while reading tag. Exception type: {0}", _
                             ex.Message)
            SetState(CtrlState.Faulted)
        End Try

        ' Raised even after a fault or exception, so listeners always get a list, possibly empty.
        RaiseEvent RFIDTagsRead(Me, TagsRead)
    End Sub

    Private Sub ReadTagDataWithTID(ByVal WordCount As Byte, ByVal Timeout As UInt16)
        Dim MyTagList As New List(Of C1G2.RFIDTag)
        Dim TagsRead As New List(Of C1G2.RFIDTag)
        Dim TagsFound As Byte = 0
        Dim rc As Boolean = False
        Dim loopCount As Integer = 0

        Try
            rc = mMercuryComm.ClearTagBuffer
            ' Reads WordCount words from the start of the TID bank on the configured antenna along
            ' with each tag found, so each tag's TagData holds its TID words.
            rc = mMercuryComm.ReadTagMultipleWithData(AntennaSelection.CONFIGURED_ANTENNA, C1G2.MemoryBank.TID, 0, WordCount, Timeout, TagsFound)
            If rc AndAlso TagsFound > 0 Then
                Do
                    rc = mMercuryComm.GetTagsInBuffer(MetaDataFlags.RSSI Or MetaDataFlags.TagData, MyTagList)
                    For Each tag As C1G2.RFIDTag In MyTagList
                        ' Tags whose TID data fails serialized-TID verification are dropped. Only
                        ' verified tags reach RFIDTagsRead.
                        If RenleTro.RFID.EPCglobal.TDS.Functions.VerifySerializedTID(tag.TagData) Then
                            TagsRead.Add(tag)
                        End If
                    Next
                    rc = mMercuryComm.GetNumberTagsInBuffer(loopCount)

                Loop While loopCount > 0
            End If

            ' Besides Success, ReadTagNoTagsFound is also not treated as a fault here.
            If Not rc AndAlso mMercuryComm.LastStatusCode <> MercuryComm.StatusCode.Success AndAlso mMercuryComm.LastStatusCode <> MercuryComm.StatusCode.ReadTagNoTagsFound Then
                SetState(CtrlState.Faulted)
            End If
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Critical, "MXeControl.ReadTagDataWithTID(): Exception occured while reading tag. Exception type: {0}", ex.Message)
            SetState(CtrlState.Faulted)
        End Try

        RaiseEvent RFIDTagsRead(Me, TagsRead)
    End Sub


    ''' <summary>
    ''' Writes NewTagData to the EPC bank of the one tag in the field. It returns False with
    ''' FailedMsg set when there is not exactly one tag or any reader call fails.
    ''' </summary>
    Private Function WriteTagData(ByVal NewTagData() As UInt16, _
                  ByRef TagDataWritten() As UInt16, _
                  ByRef FailedMsg As String) As Boolean
        Dim TagsFound As Byte = 0
        Dim TagList As List(Of C1G2.RFIDTag) = Nothing

        Try
            ' NewTagData.Length throws on Nothing. The Catch then reports a generic exception
            ' message.
            ReDim TagDataWritten(NewTagData.Length - 1)
            FailedMsg = Nothing
            mMercuryComm.ClearTagBuffer()
            ' Two checks of the tag count are made: the count from the inventory, then the count
            ' actually in the buffer. Both must be exactly one before anything is written.
            If Not mMercuryComm.ReadTagMultiple(DEFAULT_READ_TIMEOUT, TagsFound) Then
                FailedMsg = "WriteTag() Failed: ReadTagMultiple() failure."
                Return False
            End If

            If TagsFound = 0 Then
                FailedMsg = "WriteTag() Failed: No tag in field of view"
                Return False
            End If

            If TagsFound > 1 Then
                FailedMsg = "WriteTag() Failed: Too many tags in field of view"
                Return False
            End If

            If Not mMercuryComm.GetTagsInBuffer(MetaDataFlags.NONE, TagList) Then
                FailedMsg = "WriteTag() Failed: GetTagsInBuffer() failure."
                Return False
            End If

            If TagList Is Nothing OrElse TagList.Count = 0 Then
                FailedMsg = "WriteTag() Failed: Expecting one tag in buffer - no tag in buffer"
                Return False
            End If
            If TagList.Count > 1 Then
                FailedMsg = "WriteTag() Failed: Expecting one tag in buffer - too many tag in buffer"
                Return False
            End If

            ' The data is copied into the output array, so the caller gets back exactly the words
            ' that were written.
            For i As Integer = 0 To NewTagData.Length - 1
                TagDataWritten(i) = NewTagData(i)
            Next

            If Not mMercuryComm.C1G2WriteMemoryBank(1, _
                                                    C1G2.MemoryBank.EPC, _
                                                    0, _
                                                    TagDataWritten) Then
                FailedMsg = "WriteTag() Failed: C1G2WriteMemoryBank()"
                Return False
            Else
                Return True
            End If

        Catch ex As Exception
            FailedMsg = "WriteTag() Failed: Exception occurred."
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Kills the tag only when exactly one tag is seen and its EPC matches TagToKill. TagKilled
    ''' gets the tag's full EPC only on success and stays Nothing on every failure.
    ''' </summary>
    Private Function KillTag(ByVal TagToKill As String, ByRef TagKilled() As UInt16, ByRef FailedMsg As String) As Boolean
        Dim TagsFound As Byte = 0
        Dim TagList As List(Of C1G2.RFIDTag) = Nothing

        Try
            TagKilled = Nothing
            FailedMsg = Nothing
            mMercuryComm.ClearTagBuffer()
            If Not mMercuryComm.ReadTagMultiple(DEFAULT_READ_TIMEOUT, TagsFound) Then
                FailedMsg = "KillTag() Failed: ReadTagMultiple() failure."
                Return False
            End If

            If TagsFound = 0 Then
                FailedMsg = "KillTag() Failed: No tag in field of view"
                Return False
            End If

            If TagsFound > 1 Then
                FailedMsg = "KillTag() Failed: Too many tags in field of view"
                Return False
            End If

            If Not mMercuryComm.GetTagsInBuffer(MetaDataFlags.NONE, TagList) Then
                FailedMsg = "KillTag() Failed: GetTagsInBuffer() failure."
                Return False
            End If

            If TagList Is Nothing OrElse TagList.Count = 0 Then
                FailedMsg = "KillTag() Failed: Expecting one tag in buffer - no tag in buffer"
                Return False
            End If
            If TagList.Count > 1 Then
                FailedMsg = "KillTag() Failed: Expecting one tag in buffer - too many tag in buffer"
                Return False
            End If

            'make sure tag is the same as tag to remove
            Dim killFilter As SelectFilter = Nothing
            Dim foundTag As C1G2.RFIDTag = TagList.Item(0)
            ' The exact string comparison guards against killing a different tag that happens to
            ' be the only one in the field.
            If foundTag.FullEPCHexString <> TagToKill Then
                FailedMsg = "KillTag() Failed: Expecting Tag not in buffer"
                Return False
            End If

            ' The filter selects by the found tag's full EPC. Its bit length is the byte count
            ' times 8, so a 12-byte EPC gives 96 bits.
            killFilter = New SelectFilter(SelectContents.EPC, False, False, 16, CUShort(foundTag.FullEPCBytes.Length * 8), foundTag.FullEPCBytes)

            'set kill password to &HDEADC0DE
            If Not mMercuryComm.C1G2WriteMemoryBank(0, C1G2.MemoryBank.Reserved, 0, killFilter, KILL_PASSWORD_ARRAY, DEFAULT_READ_TIMEOUT) Then
                ' In EPC Gen2, the reserved bank starts with the kill password. The write must
                ' succeed so the kill below can use the same password.
                FailedMsg = "KillTag failed: C1G2WriteMemoryBank(Reserved Bank): " & mMercuryComm.LastStatusCode
                Return False
            End If

            'kill the tag
            If Not mMercuryComm.C1G2KillTag(KILL_PASSWORD, killFilter) Then
                ' The kill uses the same filter, so only the tag just checked is addressed.
                FailedMsg = "KillTag failed: C1G2KillTag(): " & mMercuryComm.LastStatusCode
                Return False
            End If

            TagKilled = foundTag.FullEPC
            Return True

        Catch ex As Exception
            FailedMsg = "KillTag() Failed: Exception occurred."
            Return False
        End Try

    End Function

    Private Sub ReadFirmwareVersion()
        ' On success the reader info has been refreshed, and listeners get it through
        ' ReaderInformationChange.
        If Not mMercuryComm.GetBootLoaderVersion Then
            SetState(CtrlState.Faulted)
        Else
            RaiseEvent ReaderInformationChange(Me, mMercuryComm.ReaderInfo)
        End If
    End Sub

    ''' <summary>
    ''' Runs on a timer thread. It only enqueues, so every state change from a timeout still happens
    ''' on the worker thread.
    ''' </summary>
    Private Sub ProcessTimeOutElapsed(ByVal Data As Object)
        mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.ProcessTimeout))
    End Sub

#Region "Shared Methods"

    ''' <summary>
    ''' Probes a port with a separate, short-lived connection. The controller's own reader and state
    ''' are left alone, and any exception counts as no reader.
    ''' </summary>
    Public Shared Function DetectReader(ByVal ComPort As String) As Boolean
        Dim rv As Boolean = False

        Dim testReader As New MercuryComm
        Try
            ' Uses the Connect overload that takes only the port, so no rate from BaudRateList is
            ' tried.
            testReader.Connect(ComPort)
            rv = testReader.IsConnected
            testReader.Disconnect()
            testReader = Nothing
        Catch ex As Exception
            rv = False
        End Try
        Return rv
    End Function

#End Region

End Class

End Namespace
