Option Strict On

Namespace Threading
''' <summary>
''' Runs ThreadMain on a background thread until ShutdownEvent is set.
''' </summary>
Public MustInherit Class ThreadManager

    Private mThread As System.Threading.Thread
    Private ReadOnly mShutdownEvent As New System.Threading.ManualResetEvent(False)

    Protected MustOverride Sub ThreadMain()

    Public Overridable ReadOnly Property Name As String
        Get
            Return Me.GetType.Name
        End Get
    End Property

    ''' <summary>Set when the thread is asked to stop; it stays set.</summary>
    Public ReadOnly Property ShutdownEvent As System.Threading.WaitHandle
        Get
            Return mShutdownEvent
        End Get
    End Property

    Public ReadOnly Property IsRunning As Boolean
        Get
            Return mThread IsNot Nothing AndAlso mThread.IsAlive
        End Get
    End Property

    Public Sub Start()
        mShutdownEvent.Reset()
        mThread = New System.Threading.Thread(AddressOf ThreadMain)
        mThread.IsBackground = True
        mThread.Name = Me.Name
        mThread.Start()
    End Sub

    ''' <summary>Asks the thread to stop and waits for it; True when it has ended.</summary>
    Public Function ShutdownWithWait(ByVal Timeout_ms As Integer) As Boolean
        mShutdownEvent.Set()
        If mThread Is Nothing Then Return True
        Return mThread.Join(Timeout_ms)
    End Function

    ''' <summary>Stops the thread by force.</summary>
    Public Sub Shutdown()
        mShutdownEvent.Set()
        If IsRunning Then mThread.Abort()
    End Sub

End Class
End Namespace
