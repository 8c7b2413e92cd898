Imports System.IO.Ports
Imports RenleTro.Communications
Imports RenleTro.Utility

Namespace RFID.ThingMagic
    ''' <summary>
    ''' Carries Mercury frames over a byte stream (FTDI USB, serial port or TCP). The bytes the
    ''' stream raises are collected until they form one whole reply frame, which RxResponse returns.
    ''' </summary>
    Public Class MercuryProtocol
        Implements IDisposable

        Private mConnectorIO As ByteStreamIO
        Private ReadOnly mRxBuffer As New List(Of Byte)
        Private mDisposed As Boolean

        Public ReadOnly Property IsConnected As Boolean
            Get
                Return mConnectorIO IsNot Nothing AndAlso mConnectorIO.IsConnected
            End Get
        End Property

        ''' <summary>
        ''' Closes the stream held before, then opens this one unless it is open. A stream that
        ''' cannot open leaves IsConnected False.
        ''' </summary>
        Public Sub Connect(Stream As ByteStreamIO)
            If mDisposed Then Throw New ObjectDisposedException("MercuryProtocol")
            Disconnect()
            SyncLock mRxBuffer
                mRxBuffer.Clear()
            End SyncLock
            mConnectorIO = Stream
            ' The handler is attached before connecting, so no byte of a reply is missed.
            AddHandler mConnectorIO.DataRx, AddressOf RxCallback
            If Not Stream.IsConnected Then Stream.Connect()
        End Sub

        Public Sub ConnectSerial(PortName As String, BaudRate As Integer, Parity As Parity, DataBits As Integer, StopBits As StopBits)
            Connect(New SerialConnection(PortName, BaudRate, Parity, DataBits, StopBits))
        End Sub

        Public Sub ConnectEthernet(IPAddress As String, Port As Integer)
            Connect(New EthernetConnection(IPAddress, Port))
        End Sub

        ''' <summary>
        ''' Switches the local port only; MercuryComm has told the reader already.
        ''' </summary>
        Public Sub SetBaudRate(BaudRate As Integer)
            mConnectorIO.BaudRate = BaudRate
        End Sub

        ''' <summary>
        ''' Bytes left from an earlier exchange are dropped first, so the next reply read answers
        ''' this command.
        ''' </summary>
        Public Function TxCommand(Cmd As MercuryCmdFrame) As Boolean
            SyncLock mRxBuffer
                mRxBuffer.Clear()
            End SyncLock
            Dim Frame As Byte() = Cmd.ToBytes
            Return mConnectorIO.Send(Frame, Frame.Length)
        End Function

        ''' <summary>
        ''' Waits up to Timeout_ms for one whole reply frame and returns its bytes, or Nothing.
        ''' Whether the frame is valid is for MercuryRspFrame.TryCreate to tell.
        ''' </summary>
        Public Function RxResponse(Timeout_ms As Integer) As Byte()
            Dim Deadline As DateTime = DateTime.Now.AddMilliseconds(Timeout_ms)
            SyncLock mRxBuffer
                Do
                    ' Bytes before a header cannot start a frame.
                    Dim Start As Integer = mRxBuffer.IndexOf(MercuryFrame.HEADER)
                    mRxBuffer.RemoveRange(0, If(Start < 0, mRxBuffer.Count, Start))
                    If mRxBuffer.Count > 1 AndAlso mRxBuffer.Count >= mRxBuffer(1) + MercuryRspFrame.OVERHEAD Then
                        Dim Frame As Byte() = mRxBuffer.GetRange(0, mRxBuffer(1) + MercuryRspFrame.OVERHEAD).ToArray
                        mRxBuffer.RemoveRange(0, Frame.Length)
                        Return Frame
                    End If
                    Dim Remaining As Integer = CInt((Deadline - DateTime.Now).TotalMilliseconds)
                    If Remaining <= 0 Then Return Nothing
                    System.Threading.Monitor.Wait(mRxBuffer, Remaining)
                Loop
            End SyncLock
        End Function

        Private Sub RxCallback(Connector As ByteStreamIO, Data As Byte(), Count As Integer)
            SyncLock mRxBuffer
                mRxBuffer.AddRange(ArrayEx.GetSubset(Data, 0, Count))
                System.Threading.Monitor.PulseAll(mRxBuffer)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Closes and lets go of the stream, which frees the device for the next open.
        ''' </summary>
        Public Sub Disconnect()
            If mConnectorIO Is Nothing Then Return
            RemoveHandler mConnectorIO.DataRx, AddressOf RxCallback
            mConnectorIO.Disconnect()
            mConnectorIO = Nothing
        End Sub

        ''' <summary>
        ''' Disconnects; the object cannot connect again.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            Disconnect()
            mDisposed = True
        End Sub

    End Class

    ''' <summary>
    ''' A Mercury frame: FF | LEN | OPCODE | STATUS (replies only, 2 bytes) | DATA | CRC. LEN counts
    ''' the data bytes; the CRC covers LEN to the end of DATA and is sent high byte first.
    ''' </summary>
    Public MustInherit Class MercuryFrame

        Public Const HEADER As Byte = &HFF

        Private Shared ReadOnly CRCTable As UShort() = {&H0, &H1021, &H2042, &H3063, &H4084, &H50A5, &H60C6, &H70E7, _
                                                        &H8108, &H9129, &HA14A, &HB16B, &HC18C, &HD1AD, &HE1CE, &HF1EF}

        Protected mOpcode As CommandOpcode
        Protected mData As Byte() = {}

        Public ReadOnly Property Opcode As CommandOpcode
            Get
                Return mOpcode
            End Get
        End Property

        ''' <summary>
        ''' Never Nothing: an empty array when the frame has no data.
        ''' </summary>
        Public ReadOnly Property Data As Byte()
            Get
                Return mData
            End Get
        End Property

        ''' <summary>
        ''' The bytes between opcode and data.
        ''' </summary>
        Protected MustOverride Function StatusBytes() As Byte()

        Public Function ToBytes() As Byte()
            Dim Writer As New ByteWriter
            Writer.Write(HEADER)
            Writer.Write(CByte(mData.Length))
            Writer.Write(CByte(mOpcode))
            Writer.Write(StatusBytes)
            Writer.Write(mData)
            Dim Frame As Byte() = Writer.Data
            Writer.Write(CalcCRC(Frame, 1, Frame.Length - 1))
            Return Writer.Data
        End Function

        ''' <summary>
        ''' The Mercury CRC-16: start at FFFF and take each byte as two nibbles, high one first.
        ''' Get Current Program (00 0C) gives 1D03.
        ''' </summary>
        Public Shared Function CalcCRC(Bytes As Byte(), Start As Integer, Count As Integer) As UShort
            Dim CRC As Integer = &HFFFF
            For i As Integer = Start To Start + Count - 1
                CRC = (((CRC << 4) Or (Bytes(i) >> 4)) Xor CRCTable(CRC >> 12)) And &HFFFF
                CRC = (((CRC << 4) Or (Bytes(i) And &HF)) Xor CRCTable(CRC >> 12)) And &HFFFF
            Next
            Return CUShort(CRC)
        End Function

        Public Overrides Function ToString() As String
            Return String.Format("{0} [{1}]", mOpcode, mData.AsString("X2", " "))
        End Function

    End Class

    Public Class MercuryCmdFrame
        Inherits MercuryFrame

        Public Sub New(Opcode As CommandOpcode)
            mOpcode = Opcode
        End Sub

        Public Sub SetData(Data As Byte())
            mData = If(Data, New Byte() {})
        End Sub

        Protected Overrides Function StatusBytes() As Byte()
            Return New Byte() {}
        End Function

    End Class

    Public Class MercuryRspFrame
        Inherits MercuryFrame

        ''' <summary>
        ''' Header, length, opcode, status and CRC: the bytes of a reply besides its data.
        ''' </summary>
        Public Const OVERHEAD As Integer = 7

        Private ReadOnly mStatus As MercuryComm.StatusCode

        Public Sub New(Opcode As CommandOpcode, Status As MercuryComm.StatusCode, Data As Byte())
            mOpcode = Opcode
            mStatus = Status
            mData = If(Data, New Byte() {})
        End Sub

        Public ReadOnly Property Status As MercuryComm.StatusCode
            Get
                Return mStatus
            End Get
        End Property

        Protected Overrides Function StatusBytes() As Byte()
            Dim Writer As New ByteWriter
            Writer.Write(CUShort(mStatus))
            Return Writer.Data
        End Function

        Public Overrides Function ToString() As String
            Return String.Format("{0} {1}", MyBase.ToString, mStatus)
        End Function

        ''' <summary>
        ''' Nothing for no bytes, a bad header or length, or a CRC that does not match.
        ''' </summary>
        Public Shared Function TryCreate(Raw As Byte()) As MercuryRspFrame
            If Raw Is Nothing OrElse Raw.Length < OVERHEAD OrElse Raw(0) <> HEADER OrElse Raw.Length <> Raw(1) + OVERHEAD Then Return Nothing
            Dim Reader As New ByteReader(Raw)
            Reader.ReadBytes(2)
            Dim Opcode As CommandOpcode = Reader.ReadByte
            Dim Status As MercuryComm.StatusCode = Reader.ReadUInt16
            Dim Data As Byte() = Reader.ReadBytes(Raw(1))
            If Reader.ReadUInt16 <> CalcCRC(Raw, 1, Raw.Length - 3) Then Return Nothing
            Return New MercuryRspFrame(Opcode, Status, Data)
        End Function

    End Class

End Namespace
