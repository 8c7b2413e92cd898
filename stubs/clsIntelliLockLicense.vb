' STAND-IN for the commercial licensing service's client class, which is not to be had here.
' It always refuses: CheckLicense returns False, and DisplayHardwareKey shows this machine's
' hardware ID so that a licence could be asked for. No key, setting or date lets it pass.
Imports System.Net.NetworkInformation
Imports System.Security.Cryptography
Imports System.Text

Public Class clsIntelliLockLicense

    Public Function CheckLicense(ByRef ErrMsg As String) As Boolean
        ErrMsg = "No licence is installed for this machine."
        Return False
    End Function

    Public Sub DisplayHardwareKey()
        MsgBox("Hardware ID: " & HardwareID(), MsgBoxStyle.OkOnly Or MsgBoxStyle.Information, "Licence")
    End Sub

    ''' <summary>
    ''' The machine name and the first network address (none where they cannot be listed), hashed
    ''' into 16 hex digits.
    ''' </summary>
    Private Function HardwareID() As String
        Dim Address As String = ""
        Try
            Address = NetworkInterface.GetAllNetworkInterfaces().Select(Function(nic) nic.GetPhysicalAddress().ToString()).FirstOrDefault()
        Catch ex As Exception
        End Try
        Using Sha As SHA1 = SHA1.Create()
            Dim Hash As Byte() = Sha.ComputeHash(Encoding.UTF8.GetBytes(Environment.MachineName & Address))
            Return BitConverter.ToString(Hash, 0, 8).Replace("-", "")
        End Using
    End Function

End Class
