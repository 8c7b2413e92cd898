' STAND-IN: the FTDI D2XX USB driver with one RG900 reader attached. There is no driver, no USB
' and no reader here. This class lists one device (ID &H0403A629, serial number RG900001) and opens
' it by that serial number. It hands the bytes written to it to the simulated Mercury module on the
' reader's board (stubs/M5eModule.vb); the module's replies are what Read returns.
' The module keeps its state (program, link rate, settings, flash, tag buffer, tags) for the life
' of the process, across every open. Rule for the tags in the field: each open loads them again
' when the environment variable RG900_TAGS names another file than the one loaded last (no variable
' or no file: an empty field). Changes made by writes, locks and kills live in memory only.
Option Strict On

Namespace FTDI
''' <summary>
''' The D2XX driver. One instance is one device handle; a device is open on one handle at a time.
''' </summary>
Public Class FTDI

    ''' <summary>FT_STATUS.</summary>
    Public Enum StatusCode
        OK = 0
        INVALID_HANDLE = 1
        DEVICE_NOT_FOUND = 2
        DEVICE_NOT_OPENED = 3
        IO_ERROR = 4
        INVALID_BAUD_RATE = 7
    End Enum

    Public Enum Data_Bits As Byte
        BITS_7 = 7
        BITS_8 = 8
    End Enum

    Public Enum Parity As Byte
        None = 0
        Odd = 1
        Even = 2
        Mark = 3
        Space = 4
    End Enum

    Public Enum Stop_Bits As Byte
        STOP_BIT_1 = 0
        STOP_BIT_2 = 2
    End Enum

    ''' <summary>One entry of the device list.</summary>
    Public Class DeviceInfo
        ''' <summary>(VID &lt;&lt; 16) + PID.</summary>
        Public ID As UInteger
        Public SerialNumber As String
        Public Description As String
    End Class

    Private Const RG900_ID As UInteger = &H403A629UI
    Private Const RG900_SERIAL As String = "RG900001"

    ''' <summary>The module of the one reader attached, and the handle that has it open.</summary>
    Private Shared ReadOnly Reader As New M5eModule
    Private Shared OpenHandle As FTDI

    Private mBaudRate As Integer = 9600
    Private mLineIs8N1 As Boolean = True
    Private ReadOnly mRxQueue As New Queue(Of Byte)

    Public Shared Function GetDeviceList(ByRef Devices As DeviceInfo()) As StatusCode
        Devices = {New DeviceInfo With {.ID = RG900_ID, .SerialNumber = RG900_SERIAL, .Description = "RG900"}}
        Return StatusCode.OK
    End Function

    Public Function OpenBySerialNumber(ByVal SerialNumber As String) As StatusCode
        SyncLock Reader
            If SerialNumber <> RG900_SERIAL Then Return StatusCode.DEVICE_NOT_FOUND
            If OpenHandle IsNot Nothing Then Return StatusCode.DEVICE_NOT_OPENED
            OpenHandle = Me
            Reader.LoadField(Environment.GetEnvironmentVariable("RG900_TAGS"))
        End SyncLock
        Return StatusCode.OK
    End Function

    Public Function SetBaudRate(ByVal BaudRate As UInteger) As StatusCode
        If BaudRate = 0 Then Return StatusCode.INVALID_BAUD_RATE
        mBaudRate = CInt(BaudRate)
        Return StatusCode.OK
    End Function

    Public Function SetDataCharacteristics(ByVal DataBits As Data_Bits, ByVal StopBits As Stop_Bits, ByVal Parity As Parity) As StatusCode
        mLineIs8N1 = DataBits = Data_Bits.BITS_8 AndAlso StopBits = Stop_Bits.STOP_BIT_1 AndAlso Parity = FTDI.Parity.None
        Return StatusCode.OK
    End Function

    ''' <summary>
    ''' Sends the bytes to the module at this handle's line settings; what it answers arrives for Read.
    ''' </summary>
    Public Function Write(ByVal Data As Byte(), ByVal Count As Integer) As StatusCode
        SyncLock Reader
            If OpenHandle IsNot Me Then Return StatusCode.DEVICE_NOT_OPENED
            For Each Value As Byte In Reader.Receive(Utility.ArrayEx.GetSubset(Data, 0, Count), mBaudRate, mLineIs8N1)
                mRxQueue.Enqueue(Value)
            Next
        End SyncLock
        Return StatusCode.OK
    End Function

    ''' <summary>
    ''' Copies what has arrived, at most one USB packet (62 data bytes) and the buffer's length;
    ''' Count is 0 when nothing has.
    ''' </summary>
    Public Function Read(ByVal Buffer As Byte(), ByRef Count As Integer) As StatusCode
        SyncLock Reader
            If OpenHandle IsNot Me Then Return StatusCode.DEVICE_NOT_OPENED
            Count = Math.Min(Math.Min(Buffer.Length, 62), mRxQueue.Count)
            For i As Integer = 0 To Count - 1
                Buffer(i) = mRxQueue.Dequeue
            Next
        End SyncLock
        Return StatusCode.OK
    End Function

    Public Function Close() As StatusCode
        SyncLock Reader
            If OpenHandle IsNot Me Then Return StatusCode.INVALID_HANDLE
            OpenHandle = Nothing
        End SyncLock
        Return StatusCode.OK
    End Function

End Class
End Namespace
