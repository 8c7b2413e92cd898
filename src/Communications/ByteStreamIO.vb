Option Strict On

Namespace Communications
''' <summary>
''' A byte stream to a device. Bytes that arrive are raised through DataRx from a receive thread,
''' in whatever chunks they come; framing is left to the protocol. A Connect that cannot open the
''' device leaves IsConnected False.
''' </summary>
Public MustInherit Class ByteStreamIO
    Implements IDisposable

    Public Event DataRx(ByVal Connector As ByteStreamIO, ByVal Data As Byte(), ByVal Count As Integer)

    Private mConnected As Boolean
    Private mRxThread As System.Threading.Thread

    ''' <summary>Opens the device; False or an exception when it cannot.</summary>
    Protected MustOverride Function Open() As Boolean
    Protected MustOverride Sub Close()
    ''' <summary>Waits briefly for bytes: the count read, 0 for none yet, -1 when the stream has ended.</summary>
    Protected MustOverride Function Receive(ByVal Buffer As Byte()) As Integer
    Public MustOverride Function Send(ByVal Data As Byte(), ByVal Count As Integer) As Boolean

    Public Overridable Property BaudRate As Integer

    Public ReadOnly Property IsConnected As Boolean
        Get
            Return mConnected
        End Get
    End Property

    Public Sub Connect()
        If mConnected Then Return
        Try
            mConnected = Open()
        Catch ex As Exception
            mConnected = False
        End Try
        If Not mConnected Then Return
        mRxThread = New System.Threading.Thread(AddressOf RxLoop)
        mRxThread.IsBackground = True
        mRxThread.Name = Me.GetType.Name & " Rx"
        mRxThread.Start()
    End Sub

    Public Sub Disconnect()
        Dim WasConnected As Boolean = mConnected
        mConnected = False
        If mRxThread IsNot Nothing AndAlso mRxThread IsNot System.Threading.Thread.CurrentThread Then mRxThread.Join(1000)
        mRxThread = Nothing
        If WasConnected Then Close()
    End Sub

    Private Sub RxLoop()
        Dim Buffer(4095) As Byte
        While mConnected
            Dim Count As Integer
            Try
                Count = Receive(Buffer)
            Catch ex As Exception
                Count = -1
            End Try
            If Count < 0 Then
                mConnected = False
                Close()
            ElseIf Count > 0 Then
                RaiseEvent DataRx(Me, Utility.ArrayEx.GetSubset(Buffer, 0, Count), Count)
            End If
        End While
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Disconnect()
    End Sub

End Class
End Namespace
