Namespace Threading
    ''' <summary>
    ''' Runs ThreadMain on a worker thread of its own. ThreadMain ends when TerminateEvent is set.
    ''' </summary>
    Public MustInherit Class ThreadManager
        Private mThread As System.Threading.Thread
        Private ReadOnly mTerminate As New System.Threading.ManualResetEvent(False)

        ''' <summary>
        ''' Set when the worker thread is to end.
        ''' </summary>
        Protected ReadOnly Property TerminateEvent() As System.Threading.WaitHandle
            Get
                Return mTerminate
            End Get
        End Property

        Public Overridable ReadOnly Property Name() As String
            Get
                Return Me.GetType().Name
            End Get
        End Property

        Public ReadOnly Property IsRunning() As Boolean
            Get
                Return mThread IsNot Nothing AndAlso mThread.IsAlive
            End Get
        End Property

        Protected MustOverride Sub ThreadMain()

        ''' <summary>
        ''' Starts the worker thread unless it runs already; a worker that was asked to end is waited
        ''' for first.
        ''' </summary>
        Public Sub Start()
            If IsRunning Then
                If Not mTerminate.WaitOne(0) Then Return
                mThread.Join()
            End If
            mTerminate.Reset()
            mThread = New System.Threading.Thread(AddressOf ThreadMain)
            mThread.IsBackground = True
            mThread.Name = Name
            mThread.Start()
        End Sub

        ''' <summary>
        ''' Asks the worker thread to end and waits up to Timeout_ms for it; True when it ended.
        ''' </summary>
        Public Function [Stop](ByVal Timeout_ms As Integer) As Boolean
            mTerminate.Set()
            If mThread Is Nothing OrElse mThread Is System.Threading.Thread.CurrentThread Then Return True
            Return mThread.Join(Timeout_ms)
        End Function

        Protected Sub LogMessage(ByVal Level As Logger.LogLevel, ByVal Fmt As String, ByVal ParamArray Params() As Object)
            Logger.Log(Level, Name & ": " & Fmt, Params)
        End Sub
    End Class
End Namespace
