Option Strict On

Namespace Logger

Public Enum LogLevel
    Critical
    [Error]
    Warning
    Information
    Debug
End Enum

''' <summary>
''' The application's log, written through System.Diagnostics.Trace.
''' </summary>
Public NotInheritable Class AppLogger

    ''' <summary>Messages above this level are left out by LogMsg.</summary>
    Public Shared Property Level As LogLevel = LogLevel.Information

    Public Shared Sub LogMsg(ByVal Level As LogLevel, ByVal Format As String, ByVal ParamArray Args() As Object)
        If Level <= AppLogger.Level Then LogMsgUncond(Level, Format, Args)
    End Sub

    ''' <summary>
    ''' Writes the message whatever the level. Arguments that the format has no placeholder for
    ''' are written after it.
    ''' </summary>
    Public Shared Sub LogMsgUncond(ByVal Level As LogLevel, ByVal Format As String, ByVal ParamArray Args() As Object)
        Dim Text As String = Format
        If Args IsNot Nothing AndAlso Args.Length > 0 Then
            If Format.Contains("{0") Then
                Text = String.Format(Format, Args)
            Else
                Text = Format & " " & String.Join(" ", Args)
            End If
        End If
        Trace.WriteLine(String.Format("{0:yyyy-MM-dd HH:mm:ss.fff} {1}: {2}", DateTime.Now, Level, Text))
    End Sub

End Class
End Namespace
