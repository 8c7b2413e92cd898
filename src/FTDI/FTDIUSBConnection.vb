Option Strict On

Namespace FTDI
''' <summary>
''' A ByteStreamIO over an FTDI USB device, opened by its serial number with the given line
''' settings. Disconnect closes the device, so it can be opened again.
''' </summary>
Public Class FTDIUSBConnection
    Inherits Communications.ByteStreamIO

    ''' <summary>
    ''' Carries ByteStreamIO over an FTDI device opened by serial number; the line settings are kept
    ''' in fields and applied on each Open, and mDevice holds a device only between a successful
    ''' Open and the next Close. Methods copy mDevice into a local before checking and using it, so
    ''' a Close on another thread between the check and the call cannot leave them calling through
    ''' Nothing.
    ''' </summary>
    Private ReadOnly mSerialNumber As String
    Private mBaudRate As Integer
    Private ReadOnly mDataBits As FTDI.Data_Bits
    Private ReadOnly mParity As FTDI.Parity
    Private ReadOnly mStopBits As FTDI.Stop_Bits
    Private mDevice As FTDI

    Public Sub New(ByVal SerialNumber As String, ByVal BaudRate As Integer, ByVal DataBits As FTDI.Data_Bits, ByVal Parity As FTDI.Parity, ByVal StopBits As FTDI.Stop_Bits)
        mSerialNumber = SerialNumber
        mBaudRate = BaudRate
        mDataBits = DataBits
        mParity = Parity
        mStopBits = StopBits
    End Sub

    ''' <summary>
    ''' Setting it while connected switches the open device.
    ''' </summary>
    Public Overrides Property BaudRate As Integer
        Get
            Return mBaudRate
        End Get
        Set(ByVal value As Integer)
            mBaudRate = value
            Dim Device As FTDI = mDevice
            If Device IsNot Nothing Then Device.SetBaudRate(CUInt(value))
        End Set
    End Property

    Protected Overrides Function Open() As Boolean
        Dim Device As New FTDI
        ' A device that opens but rejects the baud rate or the data characteristics is closed
        ' again before returning False, so a failed Open leaves no device held.
        If Device.OpenBySerialNumber(mSerialNumber) <> FTDI.StatusCode.OK Then Return False
        If Device.SetBaudRate(CUInt(mBaudRate)) <> FTDI.StatusCode.OK OrElse _
           Device.SetDataCharacteristics(mDataBits, mStopBits, mParity) <> FTDI.StatusCode.OK Then
            Device.Close()
            Return False
        End If
        mDevice = Device
        Return True
    End Function

    Protected Overrides Sub Close()
        Dim Device As FTDI = mDevice
        mDevice = Nothing
        If Device IsNot Nothing Then Device.Close()
    End Sub

    Protected Overrides Function Receive(ByVal Buffer As Byte()) As Integer
        Dim Count As Integer
        Dim Device As FTDI = mDevice
        If Device Is Nothing OrElse Device.Read(Buffer, Count) <> FTDI.StatusCode.OK Then Return -1
        ' The 5 ms sleep after an empty read keeps the receive loop from spinning while the line
        ' is quiet; a failed read or a missing device ends the stream with -1.
        If Count = 0 Then System.Threading.Thread.Sleep(5)
        Return Count
    End Function

    Public Overrides Function Send(ByVal Data As Byte(), ByVal Count As Integer) As Boolean
        Dim Device As FTDI = mDevice
        If Not IsConnected OrElse Device Is Nothing Then Return False
        Return Device.Write(Data, Count) = FTDI.StatusCode.OK
    End Function

End Class
End Namespace
