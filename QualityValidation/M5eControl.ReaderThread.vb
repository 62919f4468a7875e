' Drives a ThingMagic-family RFID reader, attached by COM port or FTDI serial number, from the
' worker thread that ThreadManager runs through ThreadMain. Public Start and Stop methods and the
' one-shot timeout timer only enqueue CtrlEvent objects. ThreadMain drains that queue through
' ExecuteCtrlEvent, then waits on a set of manual-reset events that choose the next reader
' operation. While the reader is disconnected, each loop pass calls InitializeReader, which probes
' baud rates and configures Gen2 operation. Read, write and kill results come back through the
' public events, which are raised from the worker loop, so handlers run on that thread.
Imports System.Threading
Imports RenleTro.Logger
Imports RenleTro.RFID.ThingMagic.C1G2
Imports RenleTro.RFID.ThingMagic
Imports RenleTro.CabineTRACK.CALVENEX
Imports RenleTro.Utility
Imports RenleTro.FTDI
Imports RenleTro.Threading

Namespace QualityValidation
Public Class M5eControl
    Inherits ThreadManager

    Public Enum CtrlState
        Idle = 0
        Initializing = 1
        ReadingTag = 2
        WritingTag = 3
        Gen2Inventory = 4
        Gen2AutoInventory = 5
        GetReaderStatus = 6
        Gen2WriteEPC = 7
        KillingTag = 8
        Stopped = 9
        Faulted = 10
        ''' <summary>
        ''' Closed is an alias with the same value as Stopped, so comparisons and SetState treat the
        ''' two as one state.
        ''' </summary>
        Closed = Stopped
    End Enum

    ''' <summary>
    ''' Start and Stop ids come from the public command methods. TagWritten, TagWriteFailed,
    ''' TagKilled, TagKillFailed and ProcessTimeout are queued by the worker loop itself or by the
    ''' timer, so every state change is made by ExecuteCtrlEvent on one thread.
    ''' </summary>
    Public Enum CtrlEventId
        ReadTagStart = 0
        ReadTagStop
        ReadTag
        TagRead

        WriteTagStart
        WriteTagStop
        ReWriteTagStart
        ReWriteTagStop
        RecodeTagStart
        RecodeTagStop
        FinishRecodeStart
        FinishRecodeStop
        KillTagStart
        KillTagStop

        TagWritten
        TagWriteFailed
        TagKilled
        TagKillFailed

        ProcessTimeout

        GetReaderStatus
    End Enum

#Region "Events"
    Public Delegate Sub ConnectionStatusChangedDelegate(ByVal IsConnected As Boolean)
    Public Delegate Sub RFIDTagReadDelegate(ByVal sender As M5eControl, ByVal CALVENEXTag As CALVENEX96)
    Public Delegate Sub RFIDTagsReadDelegate(ByVal sender As M5eControl, ByVal TagList As List(Of RFIDTag))
    Public Delegate Sub StatusChangeDelegate(ByVal sender As M5eControl, ByVal Status As CtrlState)
    Public Delegate Sub WriteDataResponseDelegate(ByVal sender As M5eControl, ByVal Status As Boolean, ByVal DataWritten() As UShort, ByVal FailedMsg As String)
    Public Delegate Sub KillTagResponseDelegate(ByVal sender As M5eControl, ByVal TagKilled() As UShort, ByVal Status As Boolean, ByVal FailedMsg As String)
    Public Delegate Sub RFIDProcessTimeoutDelegate(ByVal sender As M5eControl)
    Public Delegate Sub ReaderInformationChangeDelegate(ByVal sender As M5eControl, ByVal ReaderInfo As ReaderInformation)

    Public Event ConnectionStatusChanged As ConnectionStatusChangedDelegate
    Public Event RFIDTagRead As RFIDTagReadDelegate
    Public Event RFIDTagsRead As RFIDTagsReadDelegate
    Public Event StatusChange As StatusChangeDelegate
    Public Event WriteDataResponse As WriteDataResponseDelegate
    Public Event KillTagResponse As KillTagResponseDelegate
    Public Event RFIDProcessTimeout As RFIDProcessTimeoutDelegate
    Public Event ReaderInformationChange As ReaderInformationChangeDelegate
#End Region

    ''' <summary>
    ''' Unit of work carried by mEventQueue. Data holds the command's argument, such as a UInt16()
    ''' for writes, a String for kills, a request object for recodes, or a UInt16 read timeout.
    ''' </summary>
    Public Class CtrlEvent

        Public EventId As CtrlEventId
        Public Data As Object


        Public Sub New(ByVal EventId As CtrlEventId)
            Me.New(EventId, Nothing)
        End Sub

        Public Sub New(ByVal EventId As CtrlEventId, ByVal Data As Object)
            Me.EventId = EventId
            Me.Data = Data
        End Sub

        ''' <summary>
        ''' Appends Data through CStr, so the text depends on what that conversion produces for the
        ''' boxed type.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim resTxt As String = EventId.ToString
            If (Not Data Is Nothing) Then
                resTxt &= " - Data: " & CStr(Data)
            End If
            Return resTxt
        End Function

    End Class

    ''' <summary>
    ''' Snapshot of a finish or unrecode job built by StartFinishRecodeTag. FinishRecodeList maps
    ''' the item base a tag carries now to the base it should get.
    ''' </summary>
    Public Class FinishTagRequest
        Public IsUnRecode As Boolean = False
        Public IsGlaze As Boolean = False
        Public IsSPCCHRChange As Boolean = False

        Public NumTagsToProcess As Integer
        Public ColorCode As String


        Public Sub New(ByVal NumTagsToProcess As Integer, ByVal IsGlaze As Boolean, ByVal IsUnRecode As Boolean, ByVal IsSPCCHRChange As Boolean)
            Me.NumTagsToProcess = NumTagsToProcess
            Me.IsGlaze = IsGlaze
            Me.IsUnRecode = IsUnRecode
            Me.IsSPCCHRChange = IsSPCCHRChange

            ' Created in the constructor so StartFinishRecodeTag can add entries straight away
            ' without a null check.
            FinishRecodeList = New SortedList(Of String, String)

        End Sub

        Public FinishRecodeList As SortedList(Of String, String)

    End Class

    ''' <summary>
    ''' Describes one recode job. Completion is signalled through a ManualResetEvent, so any number
    ''' of waiters are released once SetComplete is called, and they stay released.
    ''' </summary>
    Public Class RecodeTagRequest

        Public CurrentItemNumber As String
        Public NewItemNumber As String
        Public NewProcessCode As CALVENEX96.ProcessCodes
        Public NumberTagsToRecode As Integer = 0


        Public Sub New(ByVal CurrentItemNumber As String, ByVal NewItemNumber As String, ByVal NewProcessCode As CALVENEX96.ProcessCodes, ByVal NumberTagsToRecode As Integer)
            Me.CurrentItemNumber = CurrentItemNumber
            Me.NewItemNumber = NewItemNumber
            Me.NewProcessCode = NewProcessCode
            Me.NumberTagsToRecode = NumberTagsToRecode

            mRecodeCompleteEvent = New ManualResetEvent(False)
        End Sub

        ''' <summary>
        ''' The copy shares the original's ManualResetEvent, so calling SetComplete on either copy
        ''' completes both, and waiters on either see the same result.
        ''' </summary>
        Public Sub New(ByVal NewValue As RecodeTagRequest)
            Me.CurrentItemNumber = NewValue.CurrentItemNumber
            Me.NewItemNumber = NewValue.NewItemNumber
            Me.NewProcessCode = NewValue.NewProcessCode
            Me.NumberTagsToRecode = NewValue.NumberTagsToRecode
            Me.mRecodeCompleteEvent = NewValue.mRecodeCompleteEvent
        End Sub

        Protected mRecodeCompleteEvent As ManualResetEvent
        Public ReadOnly Property IsComplete As Boolean
            Get
                ' WaitOne(0) polls the event without blocking.
                Return mRecodeCompleteEvent.WaitOne(0)
            End Get
        End Property

        Public ReadOnly Property WaitHandle() As System.Threading.WaitHandle
            Get
                Return mRecodeCompleteEvent
            End Get
        End Property

        ''' <summary>
        ''' Returns False if Timeout_ms elapses before SetComplete is called. Timeout.Infinite (-1)
        ''' waits with no limit.
        ''' </summary>
        Public Function WaitForComplete(ByVal Timeout_ms As Integer) As Boolean
            Return mRecodeCompleteEvent.WaitOne(Timeout_ms)
        End Function

        Public Sub SetComplete()
            mRecodeCompleteEvent.Set()
        End Sub

    End Class


    Protected Const MIN_WAKEUP_INTERVAL_MS As Integer = 10000
    Protected Const MAX_WAKEUP_INTERVAL_MS As Integer = 60000
    Protected Const DEFAULT_WAKEUP_INTERVAL_MS As Integer = 60000
    ''' <summary>
    ''' Idle wake-up period for the WaitAny in ThreadMain. When it elapses with nothing signalled,
    ''' the loop queries the reader temperature as a liveness check.
    ''' </summary>
    Protected mWakeupInterval As Integer = DEFAULT_WAKEUP_INTERVAL_MS
    ''' <summary>
    ''' Created up front, so IsConnected and the Create methods can reuse this instance. DestroyComm
    ''' disconnects it but leaves it in place.
    ''' </summary>
    Protected mMercuryComm As MercuryComm = New MercuryComm()

    Protected mComPort As String = String.Empty
    ''' <summary>
    ''' Setting a port clears the serial number, so only one connection source is ever set. The
    ''' value is read only by InitializeReader, so a change takes effect the next time the reader is
    ''' disconnected.
    ''' </summary>
    Public Property ComPort() As String
        Get
            Return mComPort
        End Get
        Set(ByVal value As String)
            mComPort = value
            mSerialNumber = Nothing
        End Set
    End Property

    Protected mSerialNumber As String = String.Empty
    ''' <summary>
    ''' Setting a serial number clears the port. When both are non-empty, InitializeReader prefers
    ''' the serial number.
    ''' </summary>
    Public Property SerialNumber() As String
        Get
            Return mSerialNumber
        End Get
        Set(ByVal value As String)
            mSerialNumber = value
            mComPort = Nothing
        End Set
    End Property

    Public ReadOnly Property IsConnected() As Boolean
        Get
            If mMercuryComm Is Nothing OrElse Not mMercuryComm.IsConnected Then
                Return False
            End If

            'Otherwise Return Real State
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Written only on the worker thread. It becomes True once initialization finishes or an
    ''' operation stops, and False when a read, write or kill starts.
    ''' </summary>
    Protected mIsIdle As Boolean = False
    Public ReadOnly Property IsIdle() As Boolean
        Get
            Return mIsIdle
        End Get
    End Property

    Public Const MinTxPower_dBm As Double = 5
    Public Const MaxTxPower_dBm As Double = 23
    Protected mTxPower_dBm As Double = 23
    ''' <summary>
    ''' Out-of-range values are clamped rather than rejected. For example, 30 is stored as 23 and 2
    ''' as 5. The stored value is applied only the next time SetReaderOptions runs, which is when a
    ''' read, write or kill starts.
    ''' </summary>
    Public Property TxPower() As Double
        Get
            Return mTxPower_dBm
        End Get
        Set(ByVal value As Double)
            If value < MinTxPower_dBm Then
                value = MinTxPower_dBm
            ElseIf value > MaxTxPower_dBm Then
                value = MaxTxPower_dBm
            End If
            mTxPower_dBm = value
        End Set
    End Property


    Protected mAntenna As Antennas = Antennas.Antenna2
    Public Property Antenna() As Antennas
        Get
            Return mAntenna
        End Get
        Set(ByVal value As Antennas)
            mAntenna = value
        End Set
    End Property

    Protected mTempDegreesC As Byte

    ''' <summary>
    ''' Passed to C1G2KillTag. It must equal the two words that TryKillTag first writes into the
    ''' reserved bank, or the kill command cannot match the tag's stored kill password.
    ''' </summary>
    Protected Const KILL_PASSWORD As UInteger = &H12345678UI
    Protected Shared ReadOnly KILL_PASSWORD_ARRAY() As UInt16 = New UInt16() {&H1234, &H5678}

    Protected mGen2StartingQ As Byte = 4
    Public Property Gen2StartingQ() As Byte
        Get
            Return mGen2StartingQ
        End Get
        Set(ByVal value As Byte)
            ' A Byte is never negative, so only the upper limit of 15 does any work. A larger
            ' value is ignored and the previous Q is kept.
            If (value >= 0) AndAlso (value <= 15) Then
                mGen2StartingQ = value
            End If
        End Set
    End Property

    Protected mGen2Session As C1G2.Session = C1G2.Session.S1
    Public Property Gen2Session() As C1G2.Session
        Get
            Return mGen2Session
        End Get
        Set(ByVal value As C1G2.Session)
            mGen2Session = value
        End Set
    End Property

    Protected mGen2Target As C1G2.Target = C1G2.Target.A
    Public Property Gen2Target() As C1G2.Target
        Get
            Return mGen2Target
        End Get
        Set(ByVal value As C1G2.Target)
            mGen2Target = value
        End Set
    End Property

    ''' <summary>
    ''' Per-operation data copied from the queued event by ExecuteCtrlEvent. ThreadMain reads it
    ''' when the matching manual-reset event fires.
    ''' </summary>
    Protected mTagToKill As String
    Protected mTagDataToWrite() As UInt16
    Protected mTagRewrite As Boolean
    Protected mFinishTagReq As FinishTagRequest

    ''' <summary>
    ''' All commands reach the worker loop through this queue. Its ItemPresentEvent sits in
    ''' ThreadMain's wait array, so enqueueing from any thread wakes the loop.
    ''' </summary>
    Protected mEventQueue As BlockingQueue(Of CtrlEvent) = New BlockingQueue(Of CtrlEvent)
    Protected mCurrentState As CtrlState = CtrlState.Idle

    ''Reader Process TimeOut Items
    Protected mProcessTimeOutTimer As System.Threading.Timer = New System.Threading.Timer(AddressOf RFIDProcessTimeoutTimerCallback, Nothing, Timeout.Infinite, Timeout.Infinite)
    ''' <summary>
    ''' Read by ExecuteCtrlEvent when a Start event is processed, not when it is queued. A second
    ''' Start call made before the first is handled overwrites the timeout for both.
    ''' Timeout.Infinite keeps the one-shot timer from firing at all.
    ''' </summary>
    Protected mProcessTimeOut_ms As Integer = Timeout.Infinite

    ''' <summary>
    ''' Manual-reset events in ThreadMain's wait array. While one stays set, each loop pass runs its
    ''' operation again, so each must be reset by the matching Stop or ProcessTimeout handling.
    ''' </summary>
    Protected mKillTagEvent As ManualResetEvent = New ManualResetEvent(False)
    Protected mRecodeTagEvent As ManualResetEvent = New ManualResetEvent(False)
    Protected mFinishRecodeTagEvent As ManualResetEvent = New ManualResetEvent(False)
    Protected mWriteTagEvent As ManualResetEvent = New ManualResetEvent(False)
    Protected mPollReaderEvent As ManualResetEvent = New ManualResetEvent(False)

    ''' <summary>
    ''' Auto-reset. Each StopXWithWait call clears its event before it queues the stop, so only
    ''' that stop releases it.
    ''' </summary>
    Protected mReadTagStopped As AutoResetEvent = New AutoResetEvent(False)
    ''' <summary>
    ''' These events are set only by ExecuteCtrlEvent on the worker thread. A Stop...WithWait call
    ''' made from a handler of this class's events, which also run on that thread, can therefore
    ''' only time out.
    ''' </summary>
    Protected mWriteTagStopped As AutoResetEvent = New AutoResetEvent(False)
    Protected mKillTagStopped As AutoResetEvent = New AutoResetEvent(False)

    Protected Const ThreadSleep As Integer = 250

    ''' <summary>
    ''' 921600 is listed first so the preferred rate is tried first; InitializeReader switches the
    ''' reader to it when another rate answered.
    ''' </summary>
    Protected BaudRateList As List(Of Integer) = New List(Of Integer)(New Integer() {921600, 19200, 38400, 57600, 115200, 230400, 460800})

    Public Sub New()
        MyBase.New()

    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "M5e RFID Control Thread"
        End Get
    End Property


    ''Command Functions
    Public Sub ReadTag()
        ' Queues a single inventory with a timeout of 0, which ReadTagData passes through to
        ' ReadTagMultiple. Results arrive through RFIDTagsRead.
        ReadTag(0)
    End Sub

    ''' <summary>
    ''' Data is boxed as UInt16, which matches the DirectCast to UShort in ExecuteCtrlEvent.
    ''' </summary>
    Public Sub ReadTag(ByVal Timeout_ms As UInt16)
        mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.ReadTag, Timeout_ms))
    End Sub
    ''' <summary>
    ''' Starts continuous polling. Once the event is processed, the poll event stays set and the
    ''' worker reads tags on every loop pass until ReadTagStop or the process timeout.
    ''' </summary>
    Public Sub StartReadTag(ByVal TimeOut_ms As Integer)
        mProcessTimeOut_ms = TimeOut_ms
        mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.ReadTagStart))
    End Sub
    ''' <summary>
    ''' Resets before enqueueing, so a set left over from an earlier stop cannot satisfy this wait.
    ''' Returns True once the worker has handled the stop. On timeout it logs and returns False, and
    ''' the stop is still queued and will run later.
    ''' </summary>
    Public Function StopReadTagWithWait(Optional ByVal Timeout_ms As Integer = 1500) As Boolean
        Dim resFlag As Boolean = False

        mReadTagStopped.Reset()
        StopReadTag()

        If mReadTagStopped.WaitOne(Timeout_ms, False) Then
            resFlag = True
        Else
            LogMessage(LogLevel.Alert, "RFID Read Thread failed to stop within the specified timeout period")
        End If

        Return resFlag
    End Function
    Public Sub StopReadTag()
        mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.ReadTagStop))
    End Sub

    ''' <summary>
    ''' TagData is the full EPC to write, in 16-bit words. The caller must not change the array
    ''' before the worker has copied the reference in ExecuteCtrlEvent.
    ''' </summary>
    Public Sub StartWriteTag(ByVal TimeOut_ms As Integer, ByVal TagData() As UInt16)
        mProcessTimeOut_ms = TimeOut_ms
        mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.WriteTagStart, TagData))
    End Sub
    ''' <summary>
    ''' Same as StartWriteTag, except that TryWriteTagEPC expects a tag that already carries data
    ''' and keeps that tag's first three EPC words.
    ''' </summary>
    Public Sub StartReWriteTag(ByVal TimeOut_ms As Integer, ByVal TagData() As UInt16)
        mProcessTimeOut_ms = TimeOut_ms
        mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.ReWriteTagStart, TagData))
    End Sub
    Public Function StopWriteTagWithWait(Optional ByVal Timeout_ms As Integer = 1500) As Boolean
        Dim resFlag As Boolean = False

        mWriteTagStopped.Reset()
        StopWriteTag()

        If mWriteTagStopped.WaitOne(Timeout_ms, False) Then
            resFlag = True
        Else
            LogMessage(LogLevel.Alert, "RFID Write Thread failed to stop within the specified timeout period")
        End If

        Return resFlag
    End Function
    Public Sub StopWriteTag()
        mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.WriteTagStop))
    End Sub

    ''' <summary>
    ''' Uses an infinite process timeout, so the one-shot timer stays disarmed for this job.
    ''' </summary>
    Public Sub StartRecodeTag(ByVal CurrentItemNum As String, ByVal NewItemNum As String, ByVal NewProcCode As CALVENEX96.ProcessCodes, ByVal NumTagsToRecode As Integer)
        Dim RecodeReq As RecodeTagRequest = New RecodeTagRequest(CurrentItemNum, NewItemNum, NewProcCode, NumTagsToRecode)
        mProcessTimeOut_ms = Timeout.Infinite
        mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.RecodeTagStart, RecodeReq))
    End Sub

    ''' <summary>
    ''' Builds mFinishTagReq on the caller's thread before queueing it. In a normal finish, each
    ''' component base maps to its parent. In an unrecode the mapping is reversed, and the first
    ''' record for a given parent wins.
    ''' </summary>
    Public Sub StartFinishRecodeTag(ByVal PaintedItemList As List(Of PaintedItemRecord), ByVal NumTagsToProcess As Integer, ByVal IsGlaze As Boolean, ByVal IsUnRecode As Boolean, ByVal IsSPCCHR As Boolean)
        'we want to create the recode list
        mFinishTagReq = New FinishTagRequest(NumTagsToProcess, IsGlaze, IsUnRecode, IsSPCCHR)

        If PaintedItemList IsNot Nothing Then
            For Each PIR As PaintedItemRecord In PaintedItemList
                ' SortedList.Add throws ArgumentException on a duplicate key. In the normal branch
                ' a repeated ComponentItemBase therefore throws to the caller before anything is
                ' queued, while the unrecode branch checks ContainsKey and skips repeats.
                If Not mFinishTagReq.IsUnRecode Then
                    'normal finish process
                    mFinishTagReq.FinishRecodeList.Add(PIR.ComponentItemBase, PIR.ParentItemBase)
                Else
                    'this is an unrecode process - this means parent and child are reversed
                    If Not mFinishTagReq.FinishRecodeList.ContainsKey(PIR.ParentItemBase) Then
                        mFinishTagReq.FinishRecodeList.Add(PIR.ParentItemBase, PIR.ComponentItemBase)
                    End If

                End If

            Next

            ' The request is queued even when the list is empty. A null PaintedItemList only logs
            ' a warning and queues nothing.
            mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.FinishRecodeStart, mFinishTagReq))

        Else
            LogMessage(LogLevel.Warn, "PaintedItemList is null - cannot recode or finish")
        End If

    End Sub
    ''' <summary>
    ''' TagToKill is compared case-insensitively with the ToString form of the single tag in the
    ''' field. Any other tag makes TryKillTag fail.
    ''' </summary>
    Public Sub StartKillTag(ByVal TimeOut_ms As Integer, ByVal TagToKill As String)
        mProcessTimeOut_ms = TimeOut_ms
        mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.KillTagStart, TagToKill))
    End Sub
    Public Function StopKillTagWithWait(Optional ByVal Timeout_ms As Integer = 1500) As Boolean
        Dim resFlag As Boolean = False

        mKillTagStopped.Reset()
        StopKillTag()

        If mKillTagStopped.WaitOne(Timeout_ms, False) Then
            resFlag = True
        Else
            LogMessage(LogLevel.Alert, "RFID Kill Thread failed to stop within the specified timeout period")
        End If

        Return resFlag
    End Function
    Public Sub StopKillTag()
        mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.KillTagStop))
    End Sub

    ''Utility Methods
    Public Shared Function DetectReader(ByVal ComPort As String) As Boolean
        ' Uses its own short-lived MercuryComm, so probing a port does not touch this controller's
        ' connection. Any exception from Connect counts as no reader found.
        Dim resFlag As Boolean = False

        Dim Comm As MercuryComm = New MercuryComm()

        Try
            Comm.Connect(ComPort)
            resFlag = Comm.IsConnected
            Comm.Disconnect()
            Comm = Nothing

        Catch ex As Exception
            resFlag = False
        End Try

        Return resFlag
    End Function

    Public Shared Function TxPowerIsValid(ByVal TxPower As Double) As Boolean
        ' Inclusive on both ends, so 5 and 23 are both valid. Unlike the TxPower setter, this only
        ' reports and does not clamp.
        Return (MinTxPower_dBm <= TxPower) And (TxPower <= MaxTxPower_dBm)
    End Function


    Protected Overrides Sub ThreadMain()
        ' WaitAny returns the lowest signalled index. Terminate and queued commands therefore take
        ' priority over the write, kill and poll operations, and a command such as ReadTagStop is
        ' handled before the next poll runs.
        Dim WaitHandles(6) As WaitHandle
        WaitHandles(0) = TerminateEvent
        WaitHandles(1) = mEventQueue.ItemPresentEvent
        WaitHandles(2) = mWriteTagEvent
        WaitHandles(3) = mRecodeTagEvent
        WaitHandles(4) = mFinishRecodeTagEvent
        WaitHandles(5) = mKillTagEvent
        WaitHandles(6) = mPollReaderEvent
        Dim bExitThread As Boolean = False
        Dim EventId As Integer = 0

        Do
            Try
                ' Checked before any reader work. Continue Do jumps to the Loop Until test, which
                ' now exits, and DestroyComm then runs once after the loop.
                If TerminateEvent.WaitOne(0, False) Then
                    bExitThread = True
                    mWriteTagEvent.Reset()
                    mPollReaderEvent.Reset()

                    Continue Do
                End If

                ' Reconnects whenever the link is down, including after a heartbeat failure.
                ' Queued commands wait until the reader is connected and initialized.
                If Not IsConnected Then
                    InitializeReader()
                Else
                    ' Drains the queue fully before waiting. Events queued during the drain, such
                    ' as the stop that TagKilled queues, are therefore handled in the same pass.
                    While Not mEventQueue.IsEmpty
                        ExecuteCtrlEvent(mEventQueue.Dequeue())
                    End While

                    ' A timeout of mWakeupInterval (60 s by default) falls through to the
                    ' WaitTimeout case as an idle heartbeat.
                    EventId = WaitHandle.WaitAny(WaitHandles, mWakeupInterval, False)
                    Select Case EventId
                        Case 0 'terminate
                        Case 1 'mEventQueue.ItemPresentEvent
                        ' One write attempt per signal. The event is reset here, and the queued
                        ' TagWritten or TagWriteFailed leads to a stop, so a write is not retried
                        ' until another Start call.
                        Case 2 'mWriteTagEvent
                            Dim TagData() As UInt16 = Nothing
                            Dim WriteErrorMsg As String = Nothing
                            If TryWriteTagEPC(mTagDataToWrite, TagData, WriteErrorMsg) Then
                                mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.TagWritten, TagData))
                            Else
                                mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.TagWriteFailed, WriteErrorMsg))
                            End If
                            mWriteTagEvent.Reset()
                        Case 3 'mRecodeTagEvent
                        Case 4 'mFinishRecodeTagEvent
                        ' The kill event is not reset here. It stays set until the queued
                        ' TagKilled or TagKillFailed queues KillTagStop, which the drain loop at
                        ' the top of the next pass handles before WaitAny runs again.
                        Case 5 'mKillTagEvent
                            Dim KillErrorMsg As String = Nothing
                            Dim TagData() As UInt16 = Nothing
                            If TryKillTag(mTagToKill, TagData, KillErrorMsg) Then
                                mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.TagKilled, TagData))
                            Else
                                mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.TagKillFailed, KillErrorMsg))
                            End If

                        ' The poll event is manual-reset and stays set during ReadTagStart
                        ' polling. WaitAny then returns 6 at once on every pass, so reads repeat
                        ' back to back.
                        Case 6 'mPollReaderEvent
                            ReadTagData()

                        Case WaitHandle.WaitTimeout
                            ' A failed temperature query counts as a lost reader. DestroyComm
                            ' disconnects it, and the next pass reinitializes.
                            If (Not mMercuryComm.GetCurrentTemperature(mTempDegreesC)) Then
                                SetState(CtrlState.Faulted)
                                DestroyComm()
                            End If
                    End Select
                End If

            Catch ex As Exception
                ' Any exception marks the controller Faulted and the loop keeps running. The
                ' connection is left as it was, so the loop retries unless IsConnected has turned
                ' False.
                SetState(CtrlState.Faulted)
                LogMessage(LogLevel.Alert, "RFID Controller encountered an unexpected error: {0}", ex.Message)

            End Try

        Loop Until bExitThread

        DestroyComm()
        SetState(CtrlState.Stopped)

    End Sub

    ''' <summary>
    ''' Runs only on the worker thread. Start cases apply SetReaderOptions, set the matching
    ''' manual-reset event and arm the one-shot timer. Stop and timeout cases disarm the timer,
    ''' reset the events and go back to Idle, or to Gen2Inventory when polling is still active.
    ''' </summary>
    Private Sub ExecuteCtrlEvent(ByVal CurrentEvent As CtrlEvent)
        Select Case CurrentEvent.EventId
            Case CtrlEventId.ReadTagStart
                SetReaderOptions()
                mPollReaderEvent.Set()
                mIsIdle = False
                SetState(CtrlState.ReadingTag)
                ' Period is Timeout.Infinite, so the timer fires at most once. If
                ' mProcessTimeOut_ms is Timeout.Infinite it never fires.
                mProcessTimeOutTimer.Change(mProcessTimeOut_ms, Timeout.Infinite)

            Case CtrlEventId.ReadTag
                ' DirectCast to UShort needs the boxed value to be exactly UShort, which the
                ' ReadTag overload guarantees.
                ReadTagData(DirectCast(CurrentEvent.Data, UShort))

            Case CtrlEventId.ReadTagStop
                ' A due time of Timeout.Infinite disarms the timer, so a timeout still pending
                ' from ReadTagStart cannot fire after the stop.
                mProcessTimeOutTimer.Change(Timeout.Infinite, 0)
                mPollReaderEvent.Reset()
                SetState(CtrlState.Idle)
                mIsIdle = True
                mReadTagStopped.Set()

            Case CtrlEventId.TagRead

            Case CtrlEventId.FinishRecodeStart

            Case CtrlEventId.RecodeTagStart

            Case CtrlEventId.WriteTagStart, CtrlEventId.ReWriteTagStart
                mTagDataToWrite = CType(CurrentEvent.Data, UInt16())
                ' The same handler serves both write kinds. mTagRewrite chooses which PC check,
                ' and which word copy, TryWriteTagEPC applies.
                mTagRewrite = (CurrentEvent.EventId = CtrlEventId.ReWriteTagStart)
                mIsIdle = False
                SetState(CtrlState.WritingTag)
                SetReaderOptions()
                mWriteTagEvent.Set()

                ' The timer is armed after the write event is set. A timeout that expires while a
                ' write attempt is running is queued and handled after that attempt's result.
                mProcessTimeOutTimer.Change(mProcessTimeOut_ms, Timeout.Infinite)

            Case CtrlEventId.KillTagStart
                mTagToKill = DirectCast(CurrentEvent.Data, String)
                mIsIdle = False
                SetState(CtrlState.KillingTag)
                SetReaderOptions()
                mKillTagEvent.Set()

                mProcessTimeOutTimer.Change(mProcessTimeOut_ms, Timeout.Infinite)

            Case CtrlEventId.TagKilled
                ' StopKillTag is queued before the event is raised, but it is handled only after
                ' this case returns. KillTagResponse handlers therefore still see the KillingTag
                ' state.
                StopKillTag()
                RaiseEvent KillTagResponse(Me, TryCast(CurrentEvent.Data, UShort()), True, Nothing)

            Case CtrlEventId.TagKillFailed
                StopKillTag()
                RaiseEvent KillTagResponse(Me, Nothing, False, CStr(CurrentEvent.Data))

            Case CtrlEventId.TagWritten
                StopWriteTag()
                ' TryCast gives Nothing instead of throwing if Data is not a UShort().
                RaiseEvent WriteDataResponse(Me, True, TryCast(CurrentEvent.Data, UShort()), Nothing)

            Case CtrlEventId.TagWriteFailed
                StopWriteTag()
                RaiseEvent WriteDataResponse(Me, False, Nothing, CStr(CurrentEvent.Data))

            Case CtrlEventId.WriteTagStop, CtrlEventId.ReWriteTagStop, CtrlEventId.RecodeTagStop, CtrlEventId.FinishRecodeStop
                'Shut down M5e operation and update to new state
                mProcessTimeOutTimer.Change(Timeout.Infinite, 0)
                ' Recode and finish stops share this path and set mWriteTagStopped, so
                ' StopWriteTagWithWait is also released by those stops.
                mWriteTagEvent.Reset()
                mRecodeTagEvent.Reset()
                mFinishRecodeTagEvent.Reset()
                ' If continuous reading is still on, the controller stays busy. The state moves to
                ' Gen2Inventory, and mIsIdle is left False.
                If Not mPollReaderEvent.WaitOne(0, False) Then
                    mIsIdle = True
                    SetState(CtrlState.Idle)
                Else
                    SetState(CtrlState.Gen2Inventory)
                End If
                mWriteTagStopped.Set()

            Case CtrlEventId.KillTagStop
                mProcessTimeOutTimer.Change(Timeout.Infinite, 0)
                mKillTagEvent.Reset()
                If Not mPollReaderEvent.WaitOne(0, False) Then
                    mIsIdle = True
                    SetState(CtrlState.Idle)
                Else
                    SetState(CtrlState.Gen2Inventory)
                End If

                mKillTagStopped.Set()

            ' Queued from the timer thread. Polling, write and recode are cleared and
            ' RFIDProcessTimeout is raised. No stopped event is set here, so a pending
            ' Stop...WithWait is not released by a timeout.
            Case CtrlEventId.ProcessTimeout
                mIsIdle = True
                mPollReaderEvent.Reset()
                mWriteTagEvent.Reset()
                mRecodeTagEvent.Reset()

                SetState(CtrlState.Idle)
                RaiseEvent RFIDProcessTimeout(Me)

            Case CtrlEventId.GetReaderStatus


        End Select

    End Sub

    ''' <summary>
    ''' StatusChange fires only on a real transition. Repeated calls with the same state, such as
    ''' several Faulted reports in a row, raise it once.
    ''' </summary>
    Protected Sub SetState(ByVal NewState As CtrlState)

        If mCurrentState <> NewState Then
            RaiseEvent StatusChange(Me, NewState)
        End If

        mCurrentState = NewState
    End Sub

    ''' <summary>
    ''' Called on every loop pass while disconnected. Each call either reaches a configured, idle
    ''' reader, or leaves the reader disconnected or Faulted for the next pass to retry.
    ''' </summary>
    Private Sub InitializeReader()
        Dim BaudRate As Integer = 0
        Dim resFlag As Boolean
        Dim ErrorMsg As String = Nothing

        SetState(CtrlState.Initializing)

        If Not String.IsNullOrEmpty(mSerialNumber) Then
            ErrorMsg = CreateCommThroughSerialNumber(mSerialNumber, BaudRate)
        ElseIf Not String.IsNullOrEmpty(mComPort) Then
            ErrorMsg = CreateCommThroughComPort(mComPort, BaudRate)
        Else
            ErrorMsg = "No COM port or serial number has been specified for the reader"
        End If

        If Not String.IsNullOrEmpty(ErrorMsg) Then
            SetState(CtrlState.Faulted)
            ' Throttles retries. Without this pause, ThreadMain would call InitializeReader again
            ' at once in a tight loop while no reader answers.
            Thread.Sleep(ThreadSleep)
            Return
        End If

        resFlag = False

        If mMercuryComm.IsConnected Then
            ' BaudRateList is tried from its first entry, so a reader already running at 921600
            ' skips this. Otherwise, if the switch succeeds, the disconnect makes the next pass
            ' reconnect at the new rate. If it fails, initialization continues at the current
            ' rate.
            If BaudRate <> BaudRates.Baud921600 Then
                'Switch the reader to the preferred baud rate and reconnect on the next pass
                If mMercuryComm.SetBaudRate(BaudRates.Baud921600) Then
                    mMercuryComm.Disconnect()
                    Return
                End If
            End If

            ' Each configuration step runs only if every earlier step succeeded. The first failure
            ' skips the rest and disconnects, so the next loop pass starts over from CreateComm.
            resFlag = mMercuryComm.BootFirmware()

            If resFlag Then
                resFlag = mMercuryComm.SetCurrentTagProtocol(ApplicationProtocol.Gen2)
            End If

            If resFlag Then
                resFlag = mMercuryComm.SetCurrentRegion(RegionCodes.NA)
            End If

            If resFlag Then
                ' Configuration values here go straight to SetReaderConfiguration as the library
                ' defines them.
                resFlag = mMercuryComm.SetReaderConfiguration(ReaderConfigCode.TransmitPowerSave, 1)
            End If

            If resFlag Then
                resFlag = mMercuryComm.SetReaderConfiguration(ReaderConfigCode.ExtendedEPC, 0)
            End If

            If resFlag Then
                ' ConnectionStatusChanged(True) was already raised by the Create method. It is
                ' raised again here once the reader is fully configured, then followed by the
                ' reader details.
                RaiseEvent ConnectionStatusChanged(True)
                RaiseEvent ReaderInformationChange(Me, mMercuryComm.ReaderInfo)
                mIsIdle = True
            ElseIf mMercuryComm.IsConnected Then
                mMercuryComm.Disconnect()
            End If
        End If

    End Sub

    ''Private Communication Methods
    Private Sub SetReaderOptions()
        'Set Tx Power
        mMercuryComm.SetReadTxPower(CUShort(mTxPower_dBm * 100))
        ' Power is sent in hundredths, so the default of 23 dBm is sent as 2300. Read and write
        ' power are always set to the same value.
        mMercuryComm.SetWriteTxPower(CUShort(mTxPower_dBm * 100))

        'Set antenna (plant variable)
        mMercuryComm.SetMultiTagAntennaPort(mAntenna, mAntenna)

        'Set GEN2 Session
        mMercuryComm.SetProtocolConfiguration(ProtocolValue.Gen2, ProtocolValue.Gen2Session, Nothing, CByte(mGen2Session))
        ' Applied on every Start command, so changes to TxPower, Antenna, Gen2Session or
        ' Gen2Target take effect on the next operation without reconnecting.
        mMercuryComm.SetProtocolConfiguration(ProtocolValue.Gen2, ProtocolValue.StartingQ, 0, Nothing)

        'Set GEN2 Target
        mMercuryComm.SetProtocolConfiguration(ProtocolValue.Gen2, ProtocolValue.Gen2Target, 1, CByte(mGen2Target))
        mMercuryComm.SetProtocolConfiguration(ProtocolValue.Gen2, ProtocolValue.Gen2TagEncoding, Nothing, 0)

    End Sub

    ''' <summary>
    ''' One inventory round. Reads up to Timeout_ms, fetches the buffered tags with all metadata
    ''' when any were counted, and always raises RFIDTagsRead, with an empty list when nothing was
    ''' found or an error occurred.
    ''' </summary>
    Private Sub ReadTagData(Optional ByVal Timeout_ms As UInt16 = 500)
        Dim Inventory As List(Of RFIDTag) = New List(Of RFIDTag)
        Dim Tags As List(Of RFIDTag) = New List(Of RFIDTag)
        Dim tagCnt As Byte
        Dim IsSuccess As Boolean = False

        Try
            IsSuccess = mMercuryComm.SetReadTransmitEnabled()

            ' The result of SetReadTransmitEnabled is overwritten here, so only the read and fetch
            ' decide success.
            IsSuccess = mMercuryComm.ReadTagMultiple(tagCnt, Timeout_ms)

            If (IsSuccess) AndAlso (tagCnt > 0) Then
                IsSuccess = mMercuryComm.GetTagsInBuffer(MetaDataFlags.ALL, Tags)
            End If

            ' A failed read whose status is ErrorTagDoesNotExist just means no tag answered and is
            ' not a fault. Any other failing status sets Faulted but keeps the connection open.
            If (IsSuccess) Then
            ElseIf (mMercuryComm.LastStatusCode <> C1G2.Status.ErrorTagDoesNotExist) Then
                'reader returned an error other than no tags found
                SetState(CtrlState.Faulted)
            End If
            Inventory.AddRange(Tags)

        Catch ex As Exception
            LogMessage(LogLevel.Alert, "Exception encountered during tag read operation: {0}", ex.Message)
            SetState(CtrlState.Faulted)

        End Try

        RaiseEvent RFIDTagsRead(Me, Inventory)
    End Sub

    ''' <summary>
    ''' Writes one tag only when exactly one tag is seen, and exactly one set of metadata comes
    ''' back. Every failure returns False with a message for WriteDataResponse. Exceptions,
    ''' including a null or too-short TagData, become the generic message.
    ''' </summary>
    Private Function TryWriteTagEPC(ByVal TagData() As UInt16, ByRef NewEPC() As UInt16, ByRef ErrorMsg As String) As Boolean

        Try
            NewEPC = New UInt16(TagData.Length - 1) {}
            ErrorMsg = Nothing

            Dim numTags As Byte
            Dim TagList As List(Of RFIDTag)

            mMercuryComm.SetReadTransmitEnabled()

            Dim status As Boolean = False

            status = mMercuryComm.ReadTagMultiple(numTags, 500)

            If (Not status) Then
                ErrorMsg = "Recode Failed: Unable to find tags within radio range to modify"
                Return False
            End If

            If (numTags = 0) Then
                ErrorMsg = "Recode Failed: Unable to find tags within radio range to modify"
                Return False
            ElseIf (numTags > 1) Then
                ErrorMsg = "Recode Failed: Too many multiple tags in the radio range to modifiy"
                Return False
            End If

            TagList = Nothing
            status = mMercuryComm.GetTagsInBuffer(MetaDataFlags.ANTENNAID, TagList)

            If (Not status) Then
                ErrorMsg = "Recode Failed: Unable to retrieve metadata information from current tag"
                Return False
            End If

            If (TagList Is Nothing OrElse (TagList.Count = 0)) Then
                ErrorMsg = "Recode Failed: Unable to retrieve metadata information from current tag"
                Return False
            ElseIf (TagList.Count > 1) Then
                ErrorMsg = "Recode Failed: Multiple tags with different EPC's in the radio antenna range"
                Return False
            End If

            ' Treats a PC equal to CALVENEX96.DefaultPC as the mark of a tag that already has
            ' data. A first write needs a different PC, and a rewrite needs that PC.
            If Not mTagRewrite Then
                If TagList(0).Gen2PC = CALVENEX96.DefaultPC Then
                    ErrorMsg = "Write Failed: The tag in the radio range has already been written"
                    Return False
                End If
            ElseIf TagList(0).Gen2PC <> CALVENEX96.DefaultPC Then
                ErrorMsg = "Rewrite Failed: The tag in the radio range has not been written before"
                Return False
            End If

            'Get TagData
            Dim idx As Integer
            For idx = 0 To (TagData.Length - 1) 'write tag data
                NewEPC(idx) = TagData(idx)
            Next

            ' A rewrite keeps the tag's current first three EPC words. For example, data
            ' {a,b,c,d,e,f} on a tag reading {x,y,z,...} writes {x,y,z,d,e,f}. TagData must hold
            ' at least three words.
            If mTagRewrite Then
                NewEPC(0) = TagList(0).EPC(0)
                NewEPC(1) = TagList(0).EPC(1)
                NewEPC(2) = TagList(0).EPC(2)
            End If

            ' Under the Gen2 memory layout, EPC-bank word 2 follows the CRC and PC words, so
            ' NewEPC replaces the EPC itself and leaves those two words alone.
            status = mMercuryComm.C1G2WriteMemoryBank(2, MemoryBank.EPC, 0, NewEPC)

            If (Not status) Then
                ErrorMsg = "Recode Failed: Error setting new EPC into radio range tag"
                Return False
            End If

            Return True

        Catch ex As Exception
            ErrorMsg = "Recode Failed: Unexpected error while writing the tag"
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Checks that exactly one tag is in the field and that it is TagToKill. It then writes the
    ''' kill password into the reserved bank and issues the kill. Both steps use a select filter
    ''' built from that tag's EPC bytes, so only that tag responds.
    ''' </summary>
    Private Function TryKillTag(ByVal TagToKill As String, ByRef TagData() As UInt16, ByRef ErrorMsg As String) As Boolean

        Try
            TagData = Nothing
            ErrorMsg = Nothing

            Dim numTags As Byte
            mMercuryComm.SetReadTransmitEnabled()
            Dim TagList As List(Of RFIDTag)

            Dim status As Boolean = False
            status = mMercuryComm.ReadTagMultiple(numTags, 500)

            If (Not status) Then
                ErrorMsg = "Recode Failed: Unable to find tags within radio range to modify"
                Return False
            End If

            If (numTags = 0) Then
                ErrorMsg = "Recode Failed: Unable to find tags within radio range to modify"
                Return False
            ElseIf (numTags > 1) Then
                ErrorMsg = "Recode Failed: Too many multiple tags in the radio range to modifiy"
                Return False
            End If

            TagList = Nothing
            status = mMercuryComm.GetTagsInBuffer(MetaDataFlags.ANTENNAID, TagList)

            If (Not status) Then
                ErrorMsg = "Recode Failed: Unable to retrieve metadata information from current tag"
                Return False
            End If

            If (TagList Is Nothing OrElse (TagList.Count = 0)) Then
                ErrorMsg = "Recode Failed: Unable to retrieve metadata information from current tag"
                Return False
            ElseIf (TagList.Count > 1) Then
                ErrorMsg = "Recode Failed: Multiple tags with different EPC's in the radio antenna range"
                Return False
            End If

            Dim RadioTag As RFIDTag
            Dim KillFilter As SelectFilter = Nothing
            RadioTag = TagList(0)

            If String.Compare(RadioTag.ToString(), TagToKill, True) <> 0 Then
                ErrorMsg = "Kill Failed: The tag in radio range is not the tag to kill"
                Return False
            End If

            KillFilter = New SelectFilter(SelectContents.Pattern, False, False, 32, 96, RadioTag.EPCBytes)

            ' Reserved-bank words 0 and 1 hold the Gen2 kill password. Writing KILL_PASSWORD_ARRAY
            ' there makes the following kill command with KILL_PASSWORD match this tag.
            status = mMercuryComm.C1G2WriteMemoryBank(0, MemoryBank.Reserved, 0, KillFilter, KILL_PASSWORD_ARRAY)

            If (Not status) Then
                ErrorMsg = "Kill Failed: Unable to set the kill password, reader status " & mMercuryComm.LastStatusCode
                Return False
            End If

            status = mMercuryComm.C1G2KillTag(KILL_PASSWORD, KillFilter)

            If (Not status) Then
                ErrorMsg = "Kill Failed: Reader status " & mMercuryComm.LastStatusCode
                Return False
            End If

            ' Returns the EPC read before the kill, because the killed tag can no longer be read.
            TagData = RadioTag.EPC
            Return True

        Catch ex As Exception
            ErrorMsg = "Kill Failed: Unexpected error while killing the tag"
            Return False

        End Try

    End Function

    Private Sub UpdateReaderInfo()
        If Not mMercuryComm.IsConnected Then
            SetState(CtrlState.Initializing)
        Else
            RaiseEvent ReaderInformationChange(Me, mMercuryComm.ReaderInfo)
        End If

    End Sub


#Region "Create Comm Connection"

    ''' <summary>
    ''' Disconnects any current link first, then tries each rate in BaudRateList order and keeps the
    ''' first that connects. ConnectedBaudRate is left unchanged when none does. Returns Nothing on
    ''' success or an error message.
    ''' </summary>
    Private Function CreateCommThroughComPort(ByVal PortName As String, ByRef ConnectedBaudRate As Integer) As String
        If mMercuryComm Is Nothing Then
            mMercuryComm = New MercuryComm()
        Else
            mMercuryComm.Disconnect()
        End If

        If Not (String.IsNullOrEmpty(PortName)) Then
            'Open Port Connection
            For Each BaudRate As Integer In BaudRateList
                mMercuryComm.Connect(PortName, BaudRate)

                If (mMercuryComm.IsConnected) Then
                    ConnectedBaudRate = BaudRate
                    Exit For
                End If

            Next
        End If

        ' Raised on every attempt, so subscribers see False on each failed retry as well as True
        ' on success.
        RaiseEvent ConnectionStatusChanged(mMercuryComm.IsConnected)

        If Not mMercuryComm.IsConnected Then Return "Invalid Reader Connection"

        Return Nothing
    End Function

    Private Function CreateCommThroughSerialNumber(ByVal SerialNum As String, ByRef ConnectedBaudRate As Integer) As String
        If mMercuryComm Is Nothing Then
            mMercuryComm = New MercuryComm()
        Else
            mMercuryComm.Disconnect()
        End If

        If Not (String.IsNullOrEmpty(SerialNum)) Then
            'Open Port Connection
            For Each BaudRate As Integer In BaudRateList
                ' A new 8-N-1 FTDI connection is built for each rate, because the rate is fixed
                ' when the connection object is created.
                Dim FTDIConn As FTDIUSBConnection = (New FTDIUSBConnection(SerialNum, CUInt(BaudRate), _
                                                                         FTDI.Data_Bits.BITS_8, FTDI.Parity.PARITY_NONE, FTDI.Stop_Bits.STOP_BITS_1))
                mMercuryComm.Connect(FTDIConn)

                If (mMercuryComm.IsConnected) Then
                    ConnectedBaudRate = BaudRate
                    Exit For
                End If

            Next
        End If

        RaiseEvent ConnectionStatusChanged(mMercuryComm.IsConnected)

        If Not mMercuryComm.IsConnected Then Return "Invalid Reader Connection"

        Return Nothing
    End Function
#End Region

#Region "Reader Power Cycle Methods"
    ''' <summary>
    ''' The Integer result is always Nothing, which is 0, and callers ignore it.
    ''' ConnectionStatusChanged(False) is raised even if the reader was already disconnected.
    ''' </summary>
    Private Function DestroyComm() As Integer
        If mMercuryComm IsNot Nothing Then
            If mMercuryComm.IsConnected Then
                mMercuryComm.Disconnect()
            End If
        End If
        RaiseEvent ConnectionStatusChanged(False)

        Return Nothing
    End Function

#End Region

#Region "Reader Operations"

    ''' <summary>
    ''' Runs on a thread-pool thread. It only enqueues ProcessTimeout, so the state changes stay on
    ''' the worker thread, and the timeout is handled after any events already queued.
    ''' </summary>
    Private Sub RFIDProcessTimeoutTimerCallback(ByVal state As Object)
        mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.ProcessTimeout))
    End Sub

#End Region

End Class
End Namespace
