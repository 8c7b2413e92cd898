Option Strict On
Imports System.Net.Sockets

Namespace Communications
''' <summary>
''' A ByteStreamIO over a TCP connection to IPAddress:Port.
''' </summary>
Public Class EthernetConnection
    Inherits ByteStreamIO

    ''' <summary>
    ''' Carries ByteStreamIO over TCP: Connect calls Open, the receive thread calls Receive
    ''' repeatedly, and Close runs on Disconnect or when Receive reports the end.
    ''' </summary>
    Private ReadOnly mIPAddress As String
    Private ReadOnly mPort As Integer
    Private mClient As TcpClient

    Public Sub New(ByVal IPAddress As String, ByVal Port As Integer)
        mIPAddress = IPAddress
        mPort = Port
    End Sub

    Protected Overrides Function Open() As Boolean
        mClient = New TcpClient()
        mClient.NoDelay = True
        mClient.Connect(mIPAddress, mPort)
        Return mClient.Connected
    End Function

    Protected Overrides Sub Close()
        If mClient IsNot Nothing Then mClient.Close()
    End Sub

    Protected Overrides Function Receive(ByVal Buffer As Byte()) As Integer
        ' Polls for up to 100000 microseconds (0.1 s), so the loop returns 0 and rechecks the
        ' connected flag; a readable socket that reads 0 bytes was closed by the peer, hence -1.
        If Not mClient.Client.Poll(100000, SelectMode.SelectRead) Then Return 0
        Dim Count As Integer = mClient.GetStream.Read(Buffer, 0, Buffer.Length)
        Return If(Count = 0, -1, Count)
    End Function

    Public Overrides Function Send(ByVal Data As Byte(), ByVal Count As Integer) As Boolean
        If Not IsConnected Then Return False
        mClient.GetStream.Write(Data, 0, Count)
        Return True
    End Function

End Class
End Namespace
