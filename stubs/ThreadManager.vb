' Stand-in for the maker's shared library (NorthernApex.Threading.ThreadManager): a background
' worker thread with a stop signal, the members this program's managers call.
Namespace NorthernApex.Threading
    Public MustInherit Class ThreadManager
        Private ReadOnly mStopEvent As New ManualResetEvent(False)
        Private mThread As Thread

        Public MustOverride ReadOnly Property Name As String
        Protected MustOverride Sub ThreadMain()

        ''' <summary>Set once a shutdown is asked for; the worker loops wait on it.</summary>
        Public ReadOnly Property StopEvent As WaitHandle
            Get
                Return mStopEvent
            End Get
        End Property

        Public ReadOnly Property StopSignal As WaitHandle
            Get
                Return mStopEvent
            End Get
        End Property

        Public ReadOnly Property IsRunning As Boolean
            Get
                Return mThread IsNot Nothing AndAlso mThread.IsAlive
            End Get
        End Property

        Public Sub Start()
            mStopEvent.Reset()
            mThread = New Thread(AddressOf ThreadMain) With {.IsBackground = True, .Name = Name}
            mThread.Start()
        End Sub

        ''' <summary>The stop signal, for the worker's own loop.</summary>
        Public Function ShutDown() As WaitHandle
            Return mStopEvent
        End Function

        ''' <summary>Signals the worker to stop and waits up to Timeout_ms for it to end; 0 waits
        ''' until it has ended.</summary>
        Public Function ShutDown(ByVal Timeout_ms As Integer) As WaitHandle
            mStopEvent.Set()
            If mThread IsNot Nothing AndAlso Thread.CurrentThread IsNot mThread Then
                mThread.Join(If(Timeout_ms > 0, Timeout_ms, Timeout.Infinite))
            End If
            Return mStopEvent
        End Function
    End Class
End Namespace
