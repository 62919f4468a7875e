' Runs a background worker that keeps a connection to a host open, pushes station status to it and
' forwards tag observations. Callers hand observations to LogTagObservation, which puts them on a
' bounded in-memory queue. The worker sends them straight to the host only when the on-disk store
' is empty; otherwise, or while disconnected, it moves them into the store and drains the store
' one record per pass. SetStationStatus and the worker share three status flags under a lock on
' the status event, and setting that event prompts the worker to push them. An optional host cache
' store answers record lookups and is periodically asked to ensure its database.
Imports RenleTro.CabineTRACK.PRITAVIK
Imports RenleTro.Threading
Imports RenleTro.Utility
Imports System.Threading
Imports Rfid.Records

Namespace RenleTro.CabineTRACK.PRITAVIK
Public Class HostControl
    Inherits ThreadManager

    Public Sub New(ByVal Host As String, ByVal Port As Integer)
        Me.New(Host, Port, Nothing)
    End Sub

    Public Sub New(ByVal Host As String, ByVal Port As Integer, ByVal HostDbConnectionString As String)
        ' The worker compares this with Stopwatch milliseconds, so a reconnect is attempted once
        ' more than 5 ms have passed since the last restart of the retry watch.
        m_ConnectRetryDelay = 5
        m_StationStatusChangedEvent = New ManualResetEvent(False)
        m_StationEnabled = False
        m_StationRunning = False
        m_ReaderOnline = False
        ' Capacity 1000; once full, LogTagObservation refuses new observations instead of
        ' blocking.
        m_TagObservationBQ = New BlockingQueue(Of TagObservation)(1000)
        m_PRITAVIK = New ChannelBridge(Host, Port)
        m_DataPath = IO.Path.GetFullPath(IO.Path.Combine(HostControl.GetCommonAppDataPath, "HostControl"))

        If Not IO.Directory.Exists(m_DataPath) Then IO.Directory.CreateDirectory(m_DataPath)

        m_TagObsStorageFile = New TagObservationStore2(m_DataPath)

        ' Without a connection string there is no cache store, so LookupRFIDRecord returns False
        ' and the worker skips the periodic database sync.
        If HostDbConnectionString IsNot Nothing Then
            m_PRITAVIKDbManager = New HostCacheStore(HostDbConnectionString, m_DataPath)
        Else
            m_PRITAVIKDbManager = Nothing
        End If
    End Sub

    ''' <summary>
    ''' The Static local keeps the path after the first call, so it is built once per process. Trim
    ''' removes invalid file-name characters only from the ends of the company and assembly names.
    ''' </summary>
    Public Shared Function GetCommonAppDataPath() As String
        Static CommonAppPath As String = Nothing

        If CommonAppPath Is Nothing Then
            CommonAppPath = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
            CommonAppPath = IO.Path.Combine(CommonAppPath, My.Application.Info.CompanyName.Trim(IO.Path.GetInvalidFileNameChars()))
            CommonAppPath = IO.Path.Combine(CommonAppPath, My.Application.Info.AssemblyName.Trim(IO.Path.GetInvalidFileNameChars()))
        End If

        Return CommonAppPath
    End Function

    ''' <summary>
    ''' The worker reads m_PRITAVIK afresh on each pass, so it switches to the new bridge on its
    ''' next pass. The connection string is only applied if a cache store was created in the
    ''' constructor.
    ''' </summary>
    Public Sub Restart(ByVal Host As String, ByVal Port As Integer, ByVal HostDbConnectionString As String)
        m_PRITAVIK.Close()
        m_PRITAVIK = New ChannelBridge(Host, Port)
        If m_PRITAVIKDbManager IsNot Nothing Then m_PRITAVIKDbManager.ConnectionString = HostDbConnectionString
    End Sub

    Public Event ConnectionStatusChanged As ConnectionStatusChangedDelegate
    Public Event TagObservationSent As TagObservationSentDelegate
    Public Event TagObservationStored As TagObservationStoredDelegate

    Public ReadOnly Property IsConnected As Boolean
        Get
            If m_PRITAVIK Is Nothing OrElse Not m_PRITAVIK.IsConnected Then Return False Else Return True
        End Get
    End Property

    Public ReadOnly Property TagObservationCount As Integer
        Get
            Return m_TagObsStorageFile.Count
        End Get
    End Property

    Public ReadOnly Property UpTime As TimeSpan
        Get
            ' Measured from when ThreadMain starts; before that, the start timestamp is DateTime's
            ' default value.
            Return Now - m_StartedTimestamp
        End Get
    End Property

    Public Overrides ReadOnly Property Name As String
        Get
            Return NameOf(HostControl)
        End Get
    End Property

    Public Function LookupRFIDRecord(ByVal RunNumber As String, _
                                     ByRef PRITAVIKRecord As CWSRFIDRecord, _
                                     ByRef RetrievedFromHost As Boolean, _
                                     ByRef LocalCopyTimestamp As DateTime) As Boolean
        If m_PRITAVIKDbManager Is Nothing Then Return False

        Return m_PRITAVIKDbManager.TryLoadRecord(RunNumber, PRITAVIKRecord, RetrievedFromHost, LocalCopyTimestamp)
    End Function

    ''' <summary>
    ''' The lock is the same one the worker takes while sending these flags, so it never sends a
    ''' half-updated set. Setting the event wakes the worker's WaitAny.
    ''' </summary>
    Public Sub SetStationStatus(ByVal IsEnabled As Boolean, ByVal IsRunning As Boolean, ByVal ReaderOnLine As Boolean)
        SyncLock m_StationStatusChangedEvent
            m_StationEnabled = IsEnabled
            m_StationRunning = IsRunning
            m_ReaderOnline = ReaderOnLine

            m_StationStatusChangedEvent.Set()
        End SyncLock
    End Sub

    ''' <summary>
    ''' The clone decouples the queued item from the caller's object, so the caller may reuse it
    ''' afterwards.
    ''' </summary>
    Public Function LogTagObservation(ByVal TagObs As TagObservation) As Boolean
        If Not m_TagObservationBQ.IsFull Then
            m_TagObservationBQ.Enqueue(TagObs.Clone())
            Return True
        Else
            Return False
        End If
    End Function

    Private m_ConnectRetryDelay As Integer
    Private m_DataPath As String
    Private m_TagObservationBQ As BlockingQueue(Of TagObservation)
    Private m_PRITAVIK As ChannelBridge
    Private m_StartedTimestamp As DateTime
    Private m_LastServerSyncTimestamp As DateTime
    Private m_StationStatusChangedEvent As ManualResetEvent
    Private m_StationEnabled As Boolean
    Private m_StationRunning As Boolean
    Private m_ReaderOnline As Boolean
    Private m_TagObsStorageFile As TagObservationStore2
    Private m_PRITAVIKDbManager As HostCacheStore

    Protected Overrides Sub ThreadMain()
        m_StartedTimestamp = Now
        Me.m_LastServerSyncTimestamp = Now.Subtract(New TimeSpan(0, 30, 0))
        m_TagObsStorageFile.Initialize()

        ' The index WaitAny returns is not inspected; any signal just starts another pass of the
        ' loop.
        Dim WaitHandles As WaitHandle() = New WaitHandle() {m_StationStatusChangedEvent, _
                                                            m_TagObservationBQ.NotEmptyEvent, _
                                                            m_Canceler}

        Dim WaitResult As Integer = 0
        Dim CancelRequested As Boolean = False
        Dim HostIsConnected As Boolean = False
        Dim ConnectRetryWatch As Stopwatch = Stopwatch.StartNew
        Dim RetryConnect As Boolean = False
        Dim NextHostDbSyncTimestamp As DateTime = Now

        Do
            Try
                Dim Connected As Boolean = m_PRITAVIK.IsConnected

                If Not Connected Then
                    ' Open is only attempted after the retry delay has elapsed, which keeps a down
                    ' host from being hammered on every pass.
                    If ConnectRetryWatch.ElapsedMilliseconds > m_ConnectRetryDelay Then
                        ConnectRetryWatch.Restart()
                        RetryConnect = True
                    End If

                    If RetryConnect Then
                        m_PRITAVIK.Open()
                        Connected = m_PRITAVIK.IsConnected

                        If Not Connected Then
                            ' Restart already leaves the watch running, so the Start call has no
                            ' further effect.
                            ConnectRetryWatch.Restart()
                            ConnectRetryWatch.Start()
                        End If

                        RetryConnect = False
                    End If
                End If

                ' Acts only on a change of state. On connecting, the status event is set so the
                ' current station status is pushed straight away; on losing the link, the retry
                ' watch starts timing again.
                If Connected <> HostIsConnected Then
                    If Connected Then
                        m_StationStatusChangedEvent.Set()
                    Else
                        ConnectRetryWatch.Restart()
                        ConnectRetryWatch.Start()
                    End If

                    RaiseEvent ConnectionStatusChanged(Me, Connected)
                    HostIsConnected = Connected
                End If

                ' A zero timeout polls the event without blocking. While disconnected the pending
                ' status is dropped, and the reconnect branch above sets it again.
                If m_StationStatusChangedEvent.WaitOne(0, False) Then
                    If m_PRITAVIK.IsConnected Then
                        SyncLock m_StationStatusChangedEvent
                            m_PRITAVIK.UpdateSettings(UpTime, _
                                                 m_StationEnabled, m_StationRunning, m_ReaderOnline)

                            m_StationStatusChangedEvent.Reset()
                        End SyncLock
                    Else
                        m_StationStatusChangedEvent.Reset()
                    End If
                End If

                ' Stored observations go first, one per pass. A record is removed only after
                ' SendObservation succeeds, so a failed send is retried on a later pass.
                If m_PRITAVIK.IsConnected And m_TagObsStorageFile.IsEmpty = False Then
                    Dim CurrentCount As Integer = 0
                    Dim CurrentRec As TagObservation = Nothing

                    If m_TagObsStorageFile.TryGetObservation(CurrentCount, CurrentRec) Then
                        If m_PRITAVIK.SendObservation(CurrentRec) Then
                            m_TagObsStorageFile.RemoveRecord(CurrentCount)
                            RaiseEvent TagObservationSent(Me, m_TagObsStorageFile.Count)
                        End If
                    End If
                End If

                ' Queued items are sent directly only when the store is empty, so they cannot
                ' overtake older stored ones. Peek before Dequeue keeps an item at the head if its
                ' send fails. Otherwise one queued item per pass is moved to disk.
                If m_PRITAVIK.IsConnected And m_TagObsStorageFile.IsEmpty Then
                    If Not m_TagObservationBQ.IsEmpty() Then
                        If m_PRITAVIK.SendObservation(m_TagObservationBQ.Peek()) Then
                            m_TagObservationBQ.Dequeue()
                            RaiseEvent TagObservationSent(Me, m_TagObsStorageFile.Count)
                        End If
                    End If
                ElseIf Not m_TagObservationBQ.IsEmpty() Then
                    m_TagObsStorageFile.AddObservation(m_TagObservationBQ.Dequeue())
                    RaiseEvent TagObservationStored(Me, m_TagObsStorageFile.Count)
                End If

                ' The first pass syncs immediately because the next-sync time starts at Now. After
                ' that it repeats 30 minutes after a success, or 60 seconds after a failure.
                If (m_PRITAVIKDbManager Is Nothing) = False And Now > NextHostDbSyncTimestamp Then
                    If m_PRITAVIKDbManager.EnsureDatabase() Then
                        NextHostDbSyncTimestamp = Now.AddMinutes(30)
                    Else
                        NextHostDbSyncTimestamp = Now.AddSeconds(60)
                    End If
                End If

                ' Continue Do jumps to the loop condition, which now ends the loop.
                If m_Canceler.WaitOne(0, False) Then
                    CancelRequested = True
                    Continue Do
                End If

                Dim WaitInterval As Integer

                ' Connected with nothing stored: wait until a handle is signalled. Stored backlog:
                ' wake every 10 s to keep draining. Disconnected: wait out the rest of the retry
                ' delay, at least 1 ms; e.g. with a delay of 5 and 3 ms elapsed it waits 2 ms, and
                ' with 8 ms elapsed the result of -3 becomes 1.
                If m_PRITAVIK.IsConnected Then
                    If m_TagObsStorageFile.IsEmpty Then
                        WaitInterval = Timeout.Infinite
                    Else
                        WaitInterval = 10000
                    End If
                Else
                    WaitInterval = CInt(m_ConnectRetryDelay - ConnectRetryWatch.ElapsedMilliseconds)

                    If WaitInterval <= 0 Then WaitInterval = 1
                End If

                WaitResult = WaitHandle.WaitAny(WaitHandles, WaitInterval, False)

                ' On a timeout the status is resent as a keep-alive. The local flag is recomputed
                ' from the bridge at the top of the next pass.
                If WaitResult = WaitHandle.WaitTimeout Then
                    If Connected Then
                        If Not m_PRITAVIK.UpdateSettings(UpTime, m_StationEnabled, m_StationRunning, m_ReaderOnline) Then
                            Connected = False
                        End If
                    End If
                End If
            Catch ex As Exception
                ' Exceptions are logged and the loop carries on, so one failing pass does not end
                ' the worker.
                Logger.Put(Logger.LogLevel.Exception, NameOf(HostControl), ex)
            End Try
        Loop While Not CancelRequested

        ' Reached only after cancellation. It closes the host link and releases the observation
        ' store.
        If m_PRITAVIK.IsConnected Then m_PRITAVIK.Close()

        m_TagObsStorageFile.Disconnect()
    End Sub

    Public Delegate Sub ConnectionStatusChangedDelegate(ByVal sender As HostControl, ByVal IsConnected As Boolean)
    ''' <summary>
    ''' The count passed to these events is the number of observations still held in the on-disk
    ''' store after the operation.
    ''' </summary>
    Public Delegate Sub TagObservationSentDelegate(ByVal sender As HostControl, ByVal TagObsCount As Integer)
    Public Delegate Sub TagObservationStoredDelegate(ByVal sender As HostControl, ByVal TagObsCount As Integer)
End Class
End Namespace
