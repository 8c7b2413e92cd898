Option Strict On
Imports System.IO.Ports

Namespace Communications
''' <summary>
''' A ByteStreamIO over a serial (COM) port.
''' </summary>
Public Class SerialPortIO
    Inherits ByteStreamIO

    ''' <summary>
    ''' Carries ByteStreamIO over a System.IO.Ports serial port built once in the constructor, so
    ''' the same port object is opened and closed on each Connect and Disconnect; SerialConnection
    ''' only passes its arguments through.
    ''' </summary>
    Private ReadOnly mPort As SerialPort

    Public Sub New(ByVal ComPort As String, ByVal BaudRate As Integer, ByVal Parity As Parity, ByVal DataBits As Integer, ByVal StopBits As StopBits)
        mPort = New SerialPort(ComPort, BaudRate, Parity, DataBits, StopBits)
        ' The 100 ms read timeout bounds each Receive call, so the receive thread returns 0 on a
        ' quiet line and rechecks whether it is still connected.
        mPort.ReadTimeout = 100
    End Sub

    Public Overrides Property BaudRate As Integer
        Get
            Return mPort.BaudRate
        End Get
        Set(ByVal value As Integer)
            mPort.BaudRate = value
        End Set
    End Property

    Protected Overrides Function Open() As Boolean
        mPort.Open()
        Return mPort.IsOpen
    End Function

    Protected Overrides Sub Close()
        mPort.Close()
    End Sub

    Protected Overrides Function Receive(ByVal Buffer As Byte()) As Integer
        Try
            Return mPort.Read(Buffer, 0, Buffer.Length)
        Catch ex As TimeoutException
            Return 0
        End Try
    End Function

    Public Overrides Function Send(ByVal Data As Byte(), ByVal Count As Integer) As Boolean
        If Not IsConnected Then Return False
        mPort.Write(Data, 0, Count)
        Return True
    End Function

End Class

''' <summary>
''' The serial connection that the protocols open by port name and line settings.
''' </summary>
Public Class SerialConnection
    Inherits SerialPortIO

    Public Sub New(ByVal ComPort As String, ByVal BaudRate As Integer, ByVal Parity As Parity, ByVal DataBits As Integer, ByVal StopBits As StopBits)
        MyBase.New(ComPort, BaudRate, Parity, DataBits, StopBits)
    End Sub

End Class
End Namespace
