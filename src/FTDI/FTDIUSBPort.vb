Option Strict On

Namespace FTDI
''' <summary>
''' The FTDI USB devices attached to this machine, as the D2XX driver lists them.
''' </summary>
Public Class FTDIUSBPort

    ''' <summary>
    ''' Fills Devices with one entry per device (a dual-channel chip gives one per channel) and
    ''' Status with the driver's answer; True when the driver answered OK.
    ''' </summary>
    Public Shared Function GetDeviceList(ByRef Devices As List(Of FTDI.DeviceInfo), ByRef Status As FTDI.StatusCode) As Boolean
        Dim List As FTDI.DeviceInfo() = Nothing
        Status = FTDI.GetDeviceList(List)
        Devices = New List(Of FTDI.DeviceInfo)
        If Status = FTDI.StatusCode.OK Then Devices.AddRange(List)
        Return Status = FTDI.StatusCode.OK
    End Function

End Class
End Namespace
