' Wraps a byte-stream connection, either Ethernet or serial, so that encoded Message frames can be
' sent and received bytes become Message events. Connect hooks RxCallback to the connector's
' DataRx event and opens the connector if it is not already open. ConnectEthernet and
' ConnectSerial first call Disconnect, then build a connector and pass it to Connect. Received
' bytes are added to mRxBuffer and parsed one frame at a time. Each complete frame is raised
' through OnMsgReceived, and any incomplete tail stays buffered for the next callback. TxCommand
' needs a prior Connect, because until then the connector is Nothing and sending fails with False.
Option Strict On : Option Explicit On : Option Infer Off
Imports System.IO.Ports
Imports RenleTro.Communications
Imports RenleTro.Logger
Imports RenleTro.Utility

Namespace RFID.EPCglobal.LLRP
Public Class Protocol

    Public Delegate Sub OnMsgReceivedDelegate( _
        ByVal RxFrame As Message)

    Public Event OnMsgReceived As OnMsgReceivedDelegate


    Private mConnectorIO As ByteStreamIO
    ''' <summary>
    ''' Holds bytes from earlier callbacks that did not yet form a whole frame.
    ''' </summary>
    Private mRxBuffer As Byte() = {}

    Public Sub New()
    End Sub

    Public ReadOnly Property IsConnected As Boolean
        Get
            If mConnectorIO Is Nothing Then
            Else : Return mConnectorIO.IsConnected
            End If

            Return False
        End Get
    End Property

    Public Sub Connect(ByVal Connector As ByteStreamIO)

        ' The buffer is cleared so a new link never starts with a partial frame left by the
        ' previous one.
        mRxBuffer = {}

        mConnectorIO = Connector
        AddHandler mConnectorIO.DataRx, AddressOf Me.RxCallback

        ' An already open connector is reused as it is, and a closed one is opened here.
        If Connector.IsConnected Then
        Else : Connector.Connect()
        End If
    End Sub

    Public Sub ConnectEthernet( _
        ByVal IPAddress As String, _
        Optional ByVal Port As Integer = LLRPComm.DefaultPort)

        Me.Disconnect()
        Dim Ethernet As New EthernetConnection(IPAddress, Port)
        Me.Connect(Ethernet)
    End Sub

    Public Sub ConnectSerial( _
        ByVal ComPort As String, _
        Optional ByVal BaudRate As Integer = 57600, _
        Optional ByVal Parity As Parity = System.IO.Ports.Parity.None, _
        Optional ByVal DataBits As Integer = 8, _
        Optional ByVal StopBits As StopBits = System.IO.Ports.StopBits.One)

        Me.Disconnect()
        Dim Serial As New SerialConnection(ComPort, BaudRate, Parity, DataBits, StopBits)
        Me.Connect(Serial)
    End Sub

    Public Sub Disconnect()

        If mConnectorIO Is Nothing Then
        ElseIf mConnectorIO.IsConnected Then
            RemoveHandler mConnectorIO.DataRx, AddressOf Me.RxCallback
            mConnectorIO.Disconnect()
        End If
    End Sub

    Public Function TxCommand(ByVal Frame As Message) As Boolean

        Try
            TraceFrame("Tx-Command", Frame)

            Dim EncodedData As Byte() = Frame.Encode()
            ' Any exception is caught below, including the null reference raised when no connector
            ' was set, so every failure returns False.
            Return mConnectorIO.Send(EncodedData, EncodedData.Length)
        Catch ex As Exception
        End Try

        Return False
    End Function

    Private Sub RxCallback( _
        ByVal Connector As ByteStreamIO, ByVal Data As Byte(), ByVal Count As Integer)

        ' The leftover bytes come first, followed by only the first Count bytes of Data.
        Dim rdr As New BinaryReader(ArrayEx.Concat(mRxBuffer, mRxBuffer.Length, Data, Count))
        Try
            Dim pos As Long = 0
            While Not rdr.EndOfData
                ' The frame's start offset is saved so a failed parse can rewind and keep the
                ' incomplete frame's bytes.
                pos = rdr.Position

                Dim RxFrame As Message = Nothing
                Try
                    RxFrame = MessageFactory.Parse(rdr)
                Catch ex As Exception
                    rdr.Position = pos
                End Try
                If RxFrame Is Nothing Then Exit While

                TraceFrame("Rx-Command", RxFrame)
                ' Handlers run inside this loop. An exception from one falls to the outer handler,
                ' and the remaining frames wait for the next call.
                RaiseEvent OnMsgReceived(RxFrame)
            End While

            ' The unparsed tail becomes the new buffer. For example, 30 bytes holding one 20-byte
            ' frame leave 10 bytes for the next call.
            mRxBuffer = rdr.ReadByteArray(CUInt(rdr.BytesRemaining))

        Catch ex As Exception

            ' The frames already raised are dropped, and the bytes after them are kept.
            mRxBuffer = rdr.ReadByteArray(CUInt(rdr.BytesRemaining))
            AppLogger.LogMsg(LogLevel.Critical, "Exception: {0}", ex)
        End Try
    End Sub

    Private Shared Sub TraceFrame(
        ByVal Context As String,
        ByVal Frame As Message)
    End Sub
End Class
End Namespace
