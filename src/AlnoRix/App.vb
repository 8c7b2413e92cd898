Imports System.IO
Imports RenleTro

Namespace Global.AlnoRix
''' <summary>
''' The application's XML configuration, kept in a file beside the program. It is loaded on first
''' use and created with its defaults when the file is absent; Write saves it.
''' </summary>
Public Class App

    Public Shared ReadOnly ConfigurationFile As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "RG9Test.config.xml")
    Private Shared sConfiguration As App

    Public Property RG900_SerialNumber As String = String.Empty
    Public Property RG900_TxPower_dBm As Double

    Public Shared ReadOnly Property Configuration As App
        Get
            If sConfiguration Is Nothing Then
                If File.Exists(ConfigurationFile) Then
                    sConfiguration = Utility.XmlHelper.XmlDeserialize(Of App)(File.ReadAllText(ConfigurationFile))
                Else
                    sConfiguration = New App
                    sConfiguration.Write()
                End If
            End If
            Return sConfiguration
        End Get
    End Property

    Public Sub Write()
        File.WriteAllText(ConfigurationFile, Utility.XmlHelper.XmlSerialize(Me))
    End Sub

End Class
End Namespace
