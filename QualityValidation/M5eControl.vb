' Drives an RFID reader over a serial port or an FTDI USB link from one worker thread. Public
' calls only queue CtrlEvent commands, which ThreadMain runs in order. Longer jobs (continuous
' reading, tag writing, tag killing) start by setting a ManualResetEvent that ThreadMain waits on.
' The job's step then repeats on every loop pass until a stop command, a final result or the
' one-shot process timer clears it. Results leave through the public events, all raised on the
' worker thread. Whenever the link is down the worker reconnects, and after each idle wake-up
' interval it polls the reader temperature as a heartbeat.
Imports System.Threading
Imports RenleTro
Imports RenleTro.Threading
Imports RenleTro.Utility
Imports RenleTro.FTDI
Imports RenleTro.RFID.ThingMagic
Imports RenleTro.RFID.EPCglobal.TDS
Imports RenleTro.CabineTRACK.CALVENEX

Namespace QualityValidation
''' <summary>
''' mKill, from the ThreadManager base, is treated as the shutdown signal and is checked at the top
''' of every ThreadMain pass and as index 0 of its wait list.
''' </summary>
Public Class M5eControl
    Inherits ThreadManager

#Region " Interface Events "

    ''' <summary>
    ''' Raised with True only after DoConfigure connects and InitializeReader succeeds. Raised with
    ''' False from every DoDisconnected call, which covers failed initialization, a failed heartbeat
    ''' and shutdown.
    ''' </summary>
    Public Event ConnectionStatusChanged As EventHandler(Of ConnectionEventArgs)
    Public Class ConnectionEventArgs
        Inherits EventArgs

        Public Sub New()
            Me.New(False)
        End Sub
        Public Sub New(ByVal IsConnected As Boolean)
            Me.IsConnected = IsConnected
        End Sub
        Public IsConnected As Boolean
    End Class 'ConnectionEventArgs

    ''' <summary>
    ''' Raised once for each ReadUserMemory command. On failure UserAreaDataBuffer is Nothing and
    ''' NumBytesRead is 0.
    ''' </summary>
    Public Event ReadUserMemoryResponse As EventHandler(Of UAReadEventArgs)
    Public Class UAReadEventArgs
        Inherits EventArgs
        Public Sub New()
            Me.New(False, Nothing, 0)
        End Sub
        Public Sub New(ByVal result As Boolean, ByVal UserAreaDataBuffer As Byte(), ByVal NumBytesRead As UInt32)
            Me.result = result
            Me.UserAreaDataBuffer = UserAreaDataBuffer
            Me.NumBytesRead = NumBytesRead
        End Sub
        Public result As Boolean
        Public UserAreaDataBuffer As Byte()
        Public NumBytesRead As UInt32
    End Class

    Public Event WriteUserMemoryResponse As EventHandler(Of UAWriteEventArgs)
    Public Class UAWriteEventArgs
        Inherits EventArgs
        Public Sub New()
            Me.New(False, Nothing)
        End Sub
        Public Sub New(ByVal result As Boolean, ByVal UADataBuffer As Byte())
            Me.result = result
            Me.UADataBuffer = UADataBuffer
        End Sub
        Public UADataBuffer As Byte()
        Public result As Boolean
        ''' <summary>
        ''' Decodes the written bytes as ASCII. Zero padding added by ExecuteCtrlWriteUserMemory
        ''' appears as NUL characters at the end of the string.
        ''' </summary>
        Public Function DataBufferAsString() As String
            If Me.UADataBuffer IsNot Nothing Then
                Return System.Text.Encoding.ASCII.GetString(Me.UADataBuffer)
            End If
            Return Nothing
        End Function
    End Class

    ''' <summary>
    ''' ExecuteWriteTag raises this for each write outcome: no tag, several tags, tag changed,
    ''' memory overrun, already complete, or verified. The no-tag case is the only one that leaves
    ''' the write job running.
    ''' </summary>
    Public Event TagWriteResponse As EventHandler(Of TagWriteResponseEventArgs)
    Public Class TagWriteResponseEventArgs
        Inherits EventArgs

        Public Sub New(ByVal TagRec As WriteTagRecord)
            Me.TagRec = TagRec
        End Sub
        Public TagRec As WriteTagRecord

    End Class 'TagWriteResponseEventArgs

    ''' <summary>
    ''' Raised after every ReadTag command and every polling pass, even when the read fails. On
    ''' failure the list is empty or holds only the batches gathered before the failure.
    ''' </summary>
    Public Event RFIDTagsRead As EventHandler(Of RFIDTagsReadEventArgs)
    Public Class RFIDTagsReadEventArgs
        Inherits EventArgs
        Public Sub New()
            Me.New(Nothing)
        End Sub

        Public Sub New(ByVal TagList As List(Of C1G2.RFIDTag))
            Me.TagList = TagList
        End Sub
        Public TagList As List(Of C1G2.RFIDTag)
    End Class 'RFIDTagsReadEventArgs

    ''' <summary>
    ''' Raised only by SetState, and only when the state actually changes.
    ''' </summary>
    Public Event StatusChange As EventHandler(Of StatusChangeEventArgs)
    Public Class StatusChangeEventArgs
        Inherits EventArgs
        Public Sub New(ByVal Status As CtrlState)
            Me.Status = Status
        End Sub
        Public Status As CtrlState
    End Class 'StatusChangeEventArgs

    ''' <summary>
    ''' On success TagKilled holds the killed tag's EPC words and FailedMsg is Nothing. On failure
    ''' TagKilled is Nothing and FailedMsg holds the reason text.
    ''' </summary>
    Public Delegate Sub KillTagResponseDelegate(ByVal sender As M5eControl, ByVal TagKilled() As UInt16, ByVal Status As Boolean, ByVal FailedMsg As String)
    Public Event KillTagResponse As KillTagResponseDelegate

    ''' <summary>
    ''' Raised when a ProcessTimeout command is handled, after the polling, write and recode job
    ''' events have been reset and the state set to Idle.
    ''' </summary>
    Public Event RFIDProcessTimeout As EventHandler

    ''' <summary>
    ''' Raised after a successful connection and by ExecuteGetReaderStatus, each time carrying
    ''' mM5eComm.ReaderInfo.
    ''' </summary>
    Public Event ReaderInformationChange As EventHandler(Of ReaderInformationEventArgs)
    Public Class ReaderInformationEventArgs
        Inherits EventArgs

        Public Sub New()
            Me.New(Nothing)
        End Sub
        Public Sub New(ByVal ReaderInfo As ReaderInformation)
            Me.ReaderInfo = ReaderInfo
        End Sub
        Public ReaderInfo As ReaderInformation
    End Class

#End Region

    ''' <summary>
    ''' A queued command for the worker thread. EventId selects the branch in ExecuteCtrlEvent, and
    ''' Data carries the argument that branch casts back. Examples: a Byte() for WriteUserMemory, an
    ''' EPCEncoding for WriteTagStart, a String for KillTagStart, a UInt16 timeout for ReadTag.
    ''' </summary>
    Public Class CtrlEvent
        Public Sub New(ByVal EventId As CtrlEventId)
            Me.New(EventId, Nothing)
        End Sub
        Public Sub New(ByVal EventId As CtrlEventId, ByVal Data As Object)
            Me.EventId = EventId
            Me.Data = Data
        End Sub
        ''' <summary>
        ''' Builds the event id, followed by a comma and the data when data is present, for logging
        ''' and debugging.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim retStr As String = EventId.ToString
            If Data IsNot Nothing Then
                retStr &= ", " & CStr(Data)
            End If
            Return retStr
        End Function
        Public EventId As CtrlEventId
        Public Data As Object
    End Class

    ''' <summary>
    ''' Number of 16-bit TID words read with each tag. Six words give the 96 bits that the TID
    ''' select filters compare.
    ''' </summary>
    Private Const NUM_TID_WORDS As Integer = 6

    Protected Const MIN_WAKEUP_INTERVAL_MS As Integer = 10000
    Protected Const MAX_WAKEUP_INTERVAL_MS As Integer = 60000
    Protected Const DEFAULT_WAKEUP_INTERVAL_MS As Integer = 60000

    ''' <summary>
    ''' Timeout for each WaitAny in ThreadMain. When it passes with nothing signalled, the worker
    ''' polls the reader temperature.
    ''' </summary>
    Protected mWakeupInterval As Integer

    ''' <summary>
    ''' Inventory time used by the parameterless ReadTag, by polling passes, and by every tag read
    ''' in the write, verify and kill paths.
    ''' </summary>
    Private Const DEFAULT_READ_TIMEOUT_MS As Integer = 500

    Protected Const ThreadSleep As Integer = 250

    ''' <summary>
    ''' Protocol object for the reader. IsConnected is taken from its Initialized flag, and each
    ''' connection attempt disposes any existing instance before reconnecting.
    ''' </summary>
    Protected mM5eComm As MercuryComm
    ''' <summary>
    ''' Assigned only by TryConnectWithID. It is the route to the device EEPROM user area, so the
    ''' user-memory commands need it.
    ''' </summary>
    Private mFB As FTDIUSBConnection

    ''' <summary>
    ''' Rates tried in list order on each connection attempt. The first rate that initializes the
    ''' reader ends the search, so the most likely rate belongs first.
    ''' </summary>
    Protected BaudRateList As List(Of Integer)

    ' Serial Port Name (COM1, COM2, ... )
    Protected mComPort As String
    ''' <summary>
    ''' Setting the port clears SerialNumber, so only one connection route is configured at a time.
    ''' DoConfigure uses it on its next attempt.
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

    ' Serial number of device
    Protected mSerialNumber As String
    ''' <summary>
    ''' Setting the serial number clears ComPort. DoConfigure checks SerialNumber first and connects
    ''' through FTDI USB by that ID.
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

    ''' <summary>
    ''' False before any connection attempt, because mM5eComm is still Nothing.
    ''' </summary>
    Public ReadOnly Property IsConnected() As Boolean
        Get
            If mM5eComm IsNot Nothing Then
                Return mM5eComm.Initialized
            Else
                Return False
            End If
        End Get
    End Property


    Protected mAntenna As Antennas 'Last antenna reported on
    ''' <summary>
    ''' ConfigureReaderSettings sends this as both the transmit and the receive port. A change takes
    ''' effect when the next read, write or kill job starts or the next connection is made.
    ''' </summary>
    Public Property Antenna() As Antennas
        Get
            Return mAntenna
        End Get

        Set(ByVal value As Antennas)
            mAntenna = value
        End Set
    End Property

    ''' <summary>
    ''' Filled by the heartbeat GetTemperature call in ThreadMain. Only the success of that call is
    ''' acted on.
    ''' </summary>
    Protected mTempDegreesC As Byte ' Degrees Centigrade


    ''' <summary>
    ''' Set True after connecting, after ReadTagStop, after a process timeout, and by the write and
    ''' kill stop commands when polling is not active. It is set False when a job starts.
    ''' </summary>
    Public ReadOnly Property IsIdle() As Boolean
        Get
            Return mIsIdle
        End Get
    End Property

    Public Const MinTxPower_dBm As Double = 5.0
    Public Const MaxTxPower_dBm As Double = 23.0

    Protected mTxPower_dBm As Double
    ''' <summary>
    ''' Out-of-range values are clamped, not rejected: 30 stores 23.0 and 2 stores 5.0.
    ''' ConfigureReaderSettings sends the stored value in hundredths of a dBm.
    ''' </summary>
    Public Property TxPower() As Double
        Get
            Return mTxPower_dBm
        End Get

        Set(ByVal value As Double)
            If Value < MinTxPower_dBm Then
                Value = MinTxPower_dBm
            ElseIf Value > MaxTxPower_dBm Then
                Value = MaxTxPower_dBm
            End If
            mTxPower_dBm = Value
        End Set
    End Property

    ''' <summary>
    ''' Lets callers check a value before the setter silently clamps it. Both ends are inclusive, so
    ''' 5.0 and 23.0 pass.
    ''' </summary>
    Public Shared Function TxPowerIsValid(ByVal TxPower As Double) As Boolean
        Return (MinTxPower_dBm <= TxPower) And (TxPower <= MaxTxPower_dBm)
    End Function

    Protected mTagToKill As String
    ''' <summary>
    ''' KILL_PASSWORD and KILL_PASSWORD_ARRAY must hold the same 32-bit value. The array is the high
    ''' word then the low word, so &amp;H1 becomes {0, 1]. ExecuteKillTag writes the array to the
    ''' tag and then kills with the 32-bit form.
    ''' </summary>
    Protected Const KILL_PASSWORD As UInt32 = &H1UI
    Protected Shared ReadOnly KILL_PASSWORD_ARRAY() As UInt16 = {&H0US, &H1US}

    ''' <summary>
    ''' Gets or sets the Starting Q used when reading a tag.
    ''' </summary>
    ''' <remarks></remarks>
    Protected mGen2StartingQ As Byte
    ''' <summary>
    ''' Values above 15 are ignored and the old Q is kept; for example, setting 20 leaves the
    ''' previous value. The Byte type already rules out negatives.
    ''' </summary>
    Public Property Gen2StartingQ() As Byte
        Get
            Return mGen2StartingQ
        End Get

        Set(ByVal value As Byte)
            If (value >= 0) AndAlso (value <= 15) Then
                mGen2StartingQ = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the Gen2 session used when reading a tag
    ''' </summary>
    ''' <remarks></remarks>
    Protected mGen2Session As C1G2.Session
    ''' <summary>
    ''' Sent to the reader as a byte by ConfigureReaderSettings, so a change applies from the next
    ''' job start.
    ''' </summary>
    Public Property Gen2Session() As C1G2.Session
        Get
            Return mGen2Session
        End Get

        Set(ByVal value As C1G2.Session)
            mGen2Session = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the Gen2 target or A or B inventory mode.
    ''' </summary>
    ''' <remarks></remarks>
    Protected mGen2Target As C1G2.Target
    Public Property Gen2Target() As C1G2.Target
        Get
            Return mGen2Target
        End Get

        Set(ByVal value As C1G2.Target)
            mGen2Target = value
        End Set
    End Property

    ' TID of the tag currently being written
    Private mCurrentTagTID As String

    ''' <summary>
    ''' Holds every tag seen in the current write job, keyed by TID hex, with its WriteTagRecord
    ''' status. This lets ExecuteWriteTag continue a tag from its previous pass. ClearWriteTagBuffer
    ''' replaces it.
    ''' </summary>
    Protected mWriteTagMgr As WriteTagManager
    ''' <summary>
    ''' Target encoding for ExecuteWriteTag, taken from the data of the WriteTagStart or
    ''' ReWriteTagStart command.
    ''' </summary>
    Protected mTagDataToWrite As EPCEncoding

    Protected mWriteTagReq As WriteTagRequest
    ''' <summary>
    ''' Input and result holder for the request-based write path. ProcessWriteTagRequest,
    ''' ReadTagToEncode and WriteTagData fill TagToEncode, the three success flags and ErrorMsg.
    ''' </summary>
    Public Class WriteTagRequest
        Public Sub New(ByVal AntennaId As UInt16, ByVal TagData As EPCEncoding, ByVal TagToEncode As C1G2.RFIDTag, ByVal ReWrite As Boolean, ByVal Timeout_ms As UInt16)
            Me.AntennaId = AntennaId
            Me.TagData = TagData.CopyDefinition
            Me.TagToEncode = TagToEncode
            Me.ReWrite = ReWrite
            Me.Timeout_ms = Timeout_ms
        End Sub
        Public Sub New(ByVal AntennaId As UInt16, ByVal TagData As EPCEncoding, ByVal ReWrite As Boolean, ByVal Timeout_ms As UInt16)
            Me.AntennaId = AntennaId
            Me.TagData = TagData.CopyDefinition
            Me.ReWrite = ReWrite
            Me.Timeout_ms = Timeout_ms
            Me.TagToEncode = Nothing
        End Sub
        ''' <summary>
        ''' TagToEncode and the result fields are not carried over, so the copy starts with them at
        ''' their defaults.
        ''' </summary>
        Public Sub New(ByVal NewValue As WriteTagRequest)
            Me.AntennaId = NewValue.AntennaId
            Me.TagData = NewValue.TagData.CopyDefinition
            Me.ReWrite = NewValue.ReWrite
            Me.Timeout_ms = NewValue.Timeout_ms
        End Sub
        Public AntennaId As UInt16
        Public ReWrite As Boolean
        Public TagData As EPCEncoding
        Public TagToEncode As C1G2.RFIDTag

        Public ReadSuccess As Boolean = False
        Public WriteSuccess As Boolean = False


        ''' <summary>
        ''' True only when a tag was read, its EPC written or found already correct, and the result
        ''' verified.
        ''' </summary>
        Public ReadOnly Property IsSuccess() As Boolean
            Get
                Return (Me.ReadSuccess And Me.WriteSuccess And Me.Verified)
            End Get
        End Property


        Public Verified As Boolean = False
        Public ErrorMsg As String = ""
        Public Timeout_ms As UInt16
    End Class


    Protected mFinishTagReq As FinishTagRequest
    ''' <summary>
    ''' Each request starts with an empty FinishRecodeList.
    ''' </summary>
    Public Class FinishTagRequest
        Public Sub New(ByVal NumTagsToProcess As Integer, ByVal IsGlaze As Boolean, ByVal IsUnRecode As Boolean, ByVal IsSPCCHRChange As Boolean)
            Me.NumTagsToProcess = NumTagsToProcess
            Me.IsGlaze = IsGlaze
            Me.IsUnRecode = IsUnRecode
            Me.IsSPCCHRChange = IsSPCCHRChange
            Me.FinishRecodeList = New SortedList(Of String, String)
        End Sub
        Public IsUnRecode As Boolean = False
        Public IsGlaze As Boolean = False
        Public IsSPCCHRChange As Boolean = False
        Public NumTagsToProcess As Integer
        Public ColorCode As String
        Public FinishRecodeList As SortedList(Of String, String)
    End Class

    ''' <summary>
    ''' Carries a completion ManualResetEvent, so another thread can block on WaitForComplete or
    ''' WaitHandle, or poll IsComplete.
    ''' </summary>
    Public Class RecodeTagRequest

        Public Sub New(ByVal CurrentItemNumber As String, ByVal NewItemNumber As String,
                       ByVal NewProcessCode As CALVENEX96.ProcessCodes, ByVal NumberTagsToRecode As Integer)
            Me.CurrentItemNumber = CurrentItemNumber
            Me.NewItemNumber = NewItemNumber
            Me.NewProcessCode = NewProcessCode
            Me.NumberTagsToRecode = NumberTagsToRecode
            Me.mRecodeCompleteEvent = New ManualResetEvent(False)
        End Sub
        ''' <summary>
        ''' The copy shares the original's ManualResetEvent, so SetComplete on either object
        ''' completes both.
        ''' </summary>
        Public Sub New(ByVal NewValue As RecodeTagRequest)

            Me.CurrentItemNumber = NewValue.CurrentItemNumber
            Me.NewItemNumber = NewValue.NewItemNumber
            Me.NewProcessCode = NewValue.NewProcessCode
            Me.NumberTagsToRecode = NewValue.NumberTagsToRecode

            Me.mRecodeCompleteEvent = NewValue.mRecodeCompleteEvent
        End Sub

        Public CurrentItemNumber As String
        Public NewItemNumber As String
        Public NewProcessCode As CALVENEX96.ProcessCodes
        Public NumberTagsToRecode As Integer = 0

        Protected mRecodeCompleteEvent As ManualResetEvent

        Public ReadOnly Property IsComplete() As Boolean
            Get
                ' WaitOne(0) tests the event without blocking. Nothing here resets it, so once set
                ' it stays complete.
                Return (mRecodeCompleteEvent.WaitOne(0))
            End Get
        End Property

        Public ReadOnly Property WaitHandle() As System.Threading.WaitHandle
            Get
                Return mRecodeCompleteEvent
            End Get
        End Property

        ''' <summary>
        ''' Returns False if Timeout_ms passes before SetComplete.
        ''' </summary>
        Public Function WaitForComplete(ByVal Timeout_ms As Integer) As Boolean
            Return (mRecodeCompleteEvent.WaitOne(Timeout_ms))
        End Function

        Public Sub SetComplete()
            Dim rslt As Boolean = mRecodeCompleteEvent.Set()
        End Sub

    End Class

    ''' <summary>
    ''' Any thread may enqueue, but only the worker thread dequeues, so ExecuteCtrlEvent handles
    ''' commands one at a time in arrival order.
    ''' </summary>
    Protected mEventQueue As BlockingQueue(Of CtrlEvent)
    ''' <summary>
    ''' Last state passed to SetState, used only to suppress repeated StatusChange events.
    ''' </summary>
    Protected mCurrentState As CtrlState

    Public ReadOnly Property UASize() As UInt32
        Get
            Return mUASize
        End Get
    End Property
    Private mUASize As UInt32

    Public Enum CtrlEventId
        GetUserMemorySize = 0
        ReadUserMemory = 1
        WriteUserMemory = 2
        ReadTagStart = 3
        ReadTagStop = 4
        ReadTag = 5
        TagRead = 6
        WriteTagStart = 7
        WriteTagStop = 8
        ReWriteTagStart = 9
        ReWriteTagStop = 10
        RecodeTagStart = 11
        RecodeTagStop = 12
        FinishRecodeStart = 13
        FinishRecodeStop = 14
        KillTagStart = 15
        KillTagStop = 16
        TagWritten = 17
        TagWriteFailed = 18
        TagKilled = 19
        TagKillFailed = 20
        ProcessTimeout = 21
        GetReaderStatus = 22
    End Enum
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
    End Enum
    Protected mIsIdle As Boolean

    ''' <summary>
    ''' Armed as a one-shot, with period Infinite, for mProcessTimeOut_ms when a job starts. The
    ''' stop commands and HandleTagWriteResponse disarm it. A ProcessTimeout command then ends
    ''' whatever job is still running.
    ''' </summary>
    Protected mProcessTimeOutTimer As System.Threading.Timer
    Protected mProcessTimeOut_ms As Integer

    ''' <summary>
    ''' While one of these is set, WaitAny in ThreadMain returns its index at once on every pass, so
    ''' the job's step repeats until the event is reset.
    ''' </summary>
    Protected mKillTagEvent As ManualResetEvent
    Protected mRecodeTagEvent As ManualResetEvent
    Protected mFinishRecodeTagEvent As ManualResetEvent
    Protected mWriteTagEvent As ManualResetEvent
    Protected mPollReaderEvent As ManualResetEvent

    ''' <summary>
    ''' Set by the worker when it handles the matching stop command, and waited on by the
    ''' StopXWithWait methods. As AutoResetEvents, they stay signalled until one wait consumes them.
    ''' </summary>
    Protected mReadTagStopped As AutoResetEvent
    Protected mWriteTagStopped As AutoResetEvent
    Protected mKillTagStopped As AutoResetEvent

    ''' <summary>
    ''' TID hex of the last tag encoded by ProcessWriteTagRequest. ReadTagToEncode refuses that same
    ''' tag, so a tag left on the antenna is not encoded twice. ClearPreviousTID lifts the block.
    ''' </summary>
    Protected mExpectedTID As String

    ''' <summary>
    ''' The result arrives through ReadUserMemoryResponse once the worker handles the command.
    ''' </summary>
    Public Sub ReadUAData()
        mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.ReadUserMemory))
    End Sub

    ''' <summary>
    ''' The buffer is fitted to the user-area size on the worker before writing. The outcome arrives
    ''' through WriteUserMemoryResponse.
    ''' </summary>
    Public Sub WriteUAData(ByVal UADataBuffer() As Byte)
        mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.WriteUserMemory, UADataBuffer))
    End Sub

    ''' <summary>
    ''' Runs on the caller's thread, not through the queue.
    ''' </summary>
    Public Sub ClearPreviousTID()
        mExpectedTID = Nothing
    End Sub


    Public Sub ReadTag()
        Me.ReadTag(CUShort(DEFAULT_READ_TIMEOUT_MS))
    End Sub

    ''' <summary>
    ''' A single inventory. Unlike StartReadTag, it does not start polling or arm the process timer.
    ''' Tags arrive through RFIDTagsRead.
    ''' </summary>
    Public Sub ReadTag(ByVal Timeout_ms As UInt16)
        Me.mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.ReadTag, Timeout_ms))
    End Sub


    ''' <summary>
    ''' The timeout sits in a shared field that is read when the worker handles ReadTagStart. The
    ''' timer is therefore armed with whatever value is stored at that moment.
    ''' </summary>
    Public Sub StartReadTag(ByVal TimeOut_ms As Integer)
        mProcessTimeOut_ms = TimeOut_ms
        mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.ReadTagStart))
    End Sub

    ''' <summary>
    ''' Blocks the caller until the worker handles ReadTagStop or Timeout_ms passes. Called from an
    ''' event handler on the worker thread, it can only return False after the full timeout, because
    ''' the worker cannot dequeue the stop while it waits.
    ''' </summary>
    Public Function StopReadTagWithWait(Optional ByVal Timeout_ms As Integer = 1500) As Boolean
        Dim gotCtrlEventStop As Boolean = False
        Me.StopReadTag()
        If (mReadTagStopped.WaitOne(Timeout_ms, False)) Then
            gotCtrlEventStop = True
        Else
            Logger.Log(Logger.LogLevel.Error, "Harsh failure - Read tag event not properly cleared.")
        End If
        Return gotCtrlEventStop
    End Function

    Public Sub StopReadTag()
        mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.ReadTagStop))
    End Sub

    ''' <summary>
    ''' Forgets every tag seen so far, so tags already written or verified count as new on the next
    ''' pass. Runs on the caller's thread, not through the queue.
    ''' </summary>
    Public Sub ClearWriteTagBuffer()
        mCurrentTagTID = Nothing
        mWriteTagMgr = New WriteTagManager
    End Sub

    Public Sub StartWriteTag(ByVal TimeOut_ms As Integer, ByVal NewTag As EPCEncoding)
        mProcessTimeOut_ms = TimeOut_ms
        mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.WriteTagStart, NewTag))
    End Sub

    ''' <summary>
    ''' ExecuteCtrlEvent handles this exactly like StartWriteTag; only the event id differs.
    ''' </summary>
    Public Sub StartReWriteTag(ByVal TimeOut_ms As Integer, ByVal NewTag As EPCEncoding)
        mProcessTimeOut_ms = TimeOut_ms
        mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.ReWriteTagStart, NewTag))
    End Sub

    Public Function StopWriteTagWithWait(Optional ByVal Timeout_ms As Integer = 1500) As Boolean
        Dim gotCtrlEventStop As Boolean = False
        Me.StopWriteTag()
        If (mWriteTagStopped.WaitOne(Timeout_ms, False)) Then
            gotCtrlEventStop = True
        Else
            Logger.Log(Logger.LogLevel.Error, "Harsh failure - Write tag event not properly cleared.")
        End If
        Return gotCtrlEventStop
    End Function

    Public Sub StopWriteTag()
        mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.WriteTagStop))
    End Sub

    ''' <summary>
    ''' Overwrites the shared process timeout with a fixed 6000 ms.
    ''' </summary>
    Public Sub StartRecodeTag(ByVal CurrentItemNum As String, ByVal NewItemNum As String, ByVal NewProcCode As CALVENEX96.ProcessCodes, ByVal NumTagsToRecode As Integer)
        Dim RecodeTagReq As New RecodeTagRequest(CurrentItemNum, NewItemNum, NewProcCode, NumTagsToRecode)
        mProcessTimeOut_ms = 6000
        mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.RecodeTagStart, RecodeTagReq))
    End Sub

    ''' <summary>
    ''' TagToKill must be the EPC hex string in the form EPCDataAsHexString produces, because
    ''' ExecuteKillTag compares the two as strings.
    ''' </summary>
    Public Sub StartKillTag(ByVal TimeOut_ms As Integer, ByVal TagToKill As String)
        mProcessTimeOut_ms = TimeOut_ms
        mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.KillTagStart, TagToKill))
    End Sub

    Public Function StopKillTagWithWait(Optional ByVal Timeout_ms As Integer = 1500) As Boolean
        Dim gotCtrlEventStop As Boolean = False
        Me.StopKillTag()
        If (mKillTagStopped.WaitOne(Timeout_ms, False)) Then
            gotCtrlEventStop = True
        Else
            Logger.Log(Logger.LogLevel.Error, "Harsh failure - Kill tag event not properly cleared.")
        End If
        Return gotCtrlEventStop
    End Function

    Public Sub StopKillTag()
        mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.KillTagStop))
    End Sub

    ''' <summary>
    ''' Each pass either reconnects or drains the command queue and then waits on WaitEvents.
    ''' WaitAny returns the lowest signalled index, so shutdown and new commands take priority over
    ''' job events. A job event stays set, and so fires again, on every pass until it is reset.
    ''' </summary>
    Protected Overrides Sub ThreadMain()

        ' The order here must match the Case numbers below. Index 0 is shutdown, 1 new command, 2
        ' write, 3 recode, 4 finish recode, 5 kill and 6 polling.
        Dim WaitEvents() As WaitHandle = {Me.mKill, mEventQueue.GetNewItemEvent(), mWriteTagEvent, mRecodeTagEvent, mFinishRecodeTagEvent, mKillTagEvent, mPollReaderEvent}
        Dim ExitThread As Boolean = False

        Dim waitStatus As Integer = WaitHandle.WaitTimeout

        Do
            Try
                ' The write and polling events are reset so that no job step runs while the thread
                ' shuts down.
                If Me.mKill.WaitOne(0, False) Then
                    ExitThread = True
                    Dim writeReset As Boolean = mWriteTagEvent.Reset()
                    Dim pollReset As Boolean = mPollReaderEvent.Reset()
                Else
                    If Not Me.IsConnected Then
                        ' DoConfigure sleeps 5 s after a failed attempt, so reconnect attempts
                        ' repeat about every 5 s for as long as the link stays down.
                        DoConfigure()
                    Else
                        ' Handle all queued commands first.
                        While Not mEventQueue.IsEmpty
                            ' Commands queued during the drain are handled in the same drain. One
                            ' example is the KillTagStop that a TagKilled command queues.
                            ExecuteCtrlEvent(mEventQueue.Dequeue())
                        End While

                        waitStatus = WaitHandle.WaitAny(WaitEvents, mWakeupInterval, False)

                        Select Case waitStatus
                            Case 0 ' Reader to stop
                            ' Nothing to do here; the next pass drains the queue.
                            Case 1 ' Command ready
                            Case 2 ' Write Tag
                                ExecuteWriteTag()
                            Case 3 ' Recode tag
                            Case 4 ' Finish recode tag
                            Case 5 ' Kill Tag
                                Dim FailedMsg As String = Nothing
                                Dim KilledTag As UInt16() = Nothing
                                ' The kill outcome is queued, not raised here. The response, and
                                ' the KillTagStop it triggers, are then handled in order before
                                ' the next wait. That resets mKillTagEvent, so each start makes
                                ' one kill attempt.
                                If ExecuteKillTag(mTagToKill, KilledTag, FailedMsg) Then
                                    mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.TagKilled, KilledTag))
                                Else
                                    mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.TagKillFailed, FailedMsg))
                                End If
                            Case 6 ' Poll reader
                                ' One polling pass; it repeats on every loop pass while
                                ' mPollReaderEvent is set.
                                ExecuteCtrlReadTag(DEFAULT_READ_TIMEOUT_MS)
                            Case WaitHandle.WaitTimeout
                                ' Heartbeat. If the temperature cannot be read, the link is
                                ' treated as lost and disconnected. The next pass then tries to
                                ' reconnect if IsConnected reports False.
                                If Not mM5eComm.GetTemperature(mTempDegreesC) Then
                                    SetState(CtrlState.Faulted)
                                    ' We know we're faulted if we can't communicate with the M5e.
                                    Dim retVal As Integer = DoDisconnected()
                                End If
                        End Select
                    End If
                End If

            Catch ex As System.Exception
                ' The exception ends only this pass. The loop continues, and the next pass either
                ' reconnects or carries on with the queue.
                SetState(CtrlState.Faulted)
                Logger.LogFormat(Logger.LogLevel.Error, "Error in main thread: {0}", ex.Message)
            End Try
        Loop While Not ExitThread
        'We only get to here if we shut down.
        Dim disconnectVal As Integer = DoDisconnected()

        ' After shutdown, listeners see ConnectionStatusChanged(False) and then a final Faulted
        ' state.
        SetState(CtrlState.Faulted)
    End Sub

    ''' <summary>
    ''' Runs only on the worker thread. Start branches push the current reader settings, set the job
    ''' event and arm the timer. Stop branches disarm the timer, reset the job events and signal any
    ''' caller waiting in a StopXWithWait method.
    ''' </summary>
    Private Sub ExecuteCtrlEvent(ByVal curEvent As CtrlEvent)

        Select Case curEvent.EventId
            Case CtrlEventId.ReadUserMemory
                Dim retVal As Boolean = ExecuteCtrlReadUserMemory()

            Case CtrlEventId.WriteUserMemory
                Dim retVal As Boolean = ExecuteCtrlWriteUserMemory(CType(curEvent.Data, Byte()))

            Case CtrlEventId.ReadTagStart
                ' Settings are pushed at each job start, so property changes made since the last
                ' job apply now.
                Dim retVal As Boolean = ConfigureReaderSettings()
                mPollReaderEvent.Set()
                mIsIdle = False
                SetState(CtrlState.ReadingTag)
                ' Due time mProcessTimeOut_ms with period Infinite makes the timer fire once.
                Dim TimerSet As Boolean = mProcessTimeOutTimer.Change(mProcessTimeOut_ms, System.Threading.Timeout.Infinite)

            Case CtrlEventId.ReadTag
                ExecuteCtrlReadTag(DirectCast(curEvent.Data, UInt16))

            Case CtrlEventId.ReadTagStop
                Dim TimerSet As Boolean = mProcessTimeOutTimer.Change(System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)

                mPollReaderEvent.Reset()
                SetState(CtrlState.Stopped)
                mIsIdle = True
                Dim workingEvent As Boolean = mReadTagStopped.Set

            ' Both write variants share this branch, so they differ only in the event id.
            Case CtrlEventId.WriteTagStart, CtrlEventId.ReWriteTagStart
                mTagDataToWrite = CType(curEvent.Data, EPCEncoding)
                mIsIdle = False
                SetState(CtrlState.WritingTag)
                ' State and mIsIdle change before the settings call, so listeners see WritingTag
                ' even if applying the settings fails.
                Dim retVal As Boolean = ConfigureReaderSettings()
                Dim EventSet As Boolean = mWriteTagEvent.Set()
                Dim TimerSet As Boolean = mProcessTimeOutTimer.Change(mProcessTimeOut_ms, System.Threading.Timeout.Infinite)

            Case CtrlEventId.KillTagStart
                mTagToKill = DirectCast(curEvent.Data, String)
                mIsIdle = False
                SetState(CtrlState.KillingTag)
                Dim retVal As Boolean = ConfigureReaderSettings()
                Dim EventSet As Boolean = mKillTagEvent.Set
                Dim TimerSet As Boolean = mProcessTimeOutTimer.Change(mProcessTimeOut_ms, System.Threading.Timeout.Infinite)

            Case CtrlEventId.TagKilled
                Me.StopKillTag()
                ' TryCast returns Nothing instead of throwing if the data is not a UInt16 array.
                RaiseEvent KillTagResponse(Me, TryCast(curEvent.Data, UInt16()), True, Nothing)

            Case CtrlEventId.TagKillFailed
                Me.StopKillTag()
                RaiseEvent KillTagResponse(Me, Nothing, False, CStr(curEvent.Data))

            ' A single stop for all write and recode kinds, which clears all three of their events
            ' together.
            Case CtrlEventId.WriteTagStop, CtrlEventId.ReWriteTagStop, CtrlEventId.RecodeTagStop, CtrlEventId.FinishRecodeStop
                Dim TimerSet As Boolean = mProcessTimeOutTimer.Change(System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)

                mWriteTagEvent.Reset()
                Dim recodeReset As Boolean = mRecodeTagEvent.Reset()
                mFinishRecodeTagEvent.Reset()
                ' If continuous reading is still active, the controller returns to ReadingTag
                ' instead of Idle, and mIsIdle stays False.
                If (Not mPollReaderEvent.WaitOne(0, False)) Then
                    mIsIdle = True
                    SetState(CtrlState.Idle)
                Else
                    SetState(CtrlState.ReadingTag)
                End If
                mWriteTagStopped.Set()

            Case CtrlEventId.KillTagStop
                Dim TimerSet As Boolean = mProcessTimeOutTimer.Change(System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)

                mKillTagEvent.Reset()
                ' Same polling rule as the write stop: reading continues if it was active before
                ' the kill.
                If (Not mPollReaderEvent.WaitOne(0, False)) Then
                    mIsIdle = True
                    SetState(CtrlState.Idle)
                Else
                    SetState(CtrlState.ReadingTag)
                End If
                Dim workingEvent As Boolean = mKillTagStopped.Set

            ' Stops polling, writing and recoding. The kill event is left as it is.
            Case CtrlEventId.ProcessTimeout
                mIsIdle = True
                Dim w As Boolean = mPollReaderEvent.Reset
                Dim workingEvent As Boolean = mWriteTagEvent.Reset
                Dim retEvent As Boolean = mRecodeTagEvent.Reset
                SetState(CtrlState.Idle)

                RaiseEvent RFIDProcessTimeout(Me, New EventArgs())

        End Select

    End Sub


    ''' <summary>
    ''' The event is raised before the field is updated, and only on a real change. The same state
    ''' set twice raises one event.
    ''' </summary>
    Protected Sub SetState(ByVal NewState As CtrlState)
        If mCurrentState <> NewState Then
            RaiseEvent StatusChange(Me, New StatusChangeEventArgs(NewState))
        End If
        mCurrentState = NewState
    End Sub

    ''' <summary>
    ''' One connection attempt per call. ThreadMain calls it again on every pass until IsConnected
    ''' is True.
    ''' </summary>
    Private Sub DoConfigure()

        Dim lastError As String = Nothing
        ' Passed ByRef to the TryConnect method, which sets it to the rate that worked. The value
        ' only matters after a successful connection.
        Dim BaudRate As Integer = 9600

        SetState(CtrlState.Initializing)

        ' If we know the device serial or COM port, try those
        ' connection details.
        If Not String.IsNullOrEmpty(mSerialNumber) Then
            lastError = TryConnectWithID(mSerialNumber, BaudRate)
        ElseIf Not String.IsNullOrEmpty(mComPort) Then
            lastError = TryConnectWithCOM(mComPort, BaudRate)
        Else
            lastError = "No connection details provided."
        End If

        ' A non-empty error string means failure. The TryConnect methods return Nothing on
        ' success.
        If Not String.IsNullOrEmpty(lastError) Then
            SetState(CtrlState.Faulted)
            ' Couldn't connect - wait before the next attempt.
            Thread.Sleep(5000)
        Else
            ' If the reader answered at another rate from BaudRateList, such as 9600, it is told
            ' to switch to 115200. The result of that call is not checked.
            If (BaudRate <> 115200) Then
                Dim BaudRateSet As Boolean = mM5eComm.SetBaudRate(115200)
            End If

            ' If initialization fails, the reader is disconnected, so the next pass starts a fresh
            ' connection attempt.
            If InitializeReader() Then
                RaiseEvent ConnectionStatusChanged(Me, New ConnectionEventArgs(True))
                RaiseEvent ReaderInformationChange(Me, New ReaderInformationEventArgs(mM5eComm.ReaderInfo))
                mIsIdle = True
            Else
                Dim retVal As Integer = DoDisconnected()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Attempts to connect to the M5e Eval Kit with the provided COM port and baud rate.
    ''' </summary>
    ''' <param name="ComPort"></param>
    ''' <returns>Null string on success, error detail on fail.</returns>
    ''' <remarks></remarks>
    Private Function TryConnectWithCOM(ByVal ComPort As String, ByRef SuccessfulBaudRate As Integer) As String
        ' An existing instance is disposed before reconnecting, so a second attempt does not reuse
        ' an open link.
        If mM5eComm Is Nothing Then
            mM5eComm = New MercuryComm
        Else
            mM5eComm.Dispose()
        End If

        If Not String.IsNullOrEmpty(ComPort) Then
            ' Stops at the first rate for which Initialized becomes True. An empty port skips the
            ' loop and reports a power-on failure.
            For Each BaudRate As Integer In Me.BaudRateList
                mM5eComm.Connect(ComPort, BaudRate)
                If mM5eComm.Initialized Then
                    SuccessfulBaudRate = BaudRate
                    Exit For
                End If
            Next
        End If


        If (Not mM5eComm.Initialized) Then
            ' Reader could not be powered On
            Return "Reader Power On Failure"
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Attempts to connect to the M5e Eval Kit with the provided Usb Serial Number and baud rate.
    ''' </summary>
    ''' <param name="UsbSerialNumber"></param>
    ''' <returns>Null string on success, error detail on fail.</returns>
    ''' <remarks></remarks>
    Private Function TryConnectWithID(ByVal UsbSerialNumber As String, ByRef SuccessfulBaudRate As Integer) As String
        If mM5eComm Is Nothing Then
            mM5eComm = New MercuryComm
        Else
            mM5eComm.Dispose()
        End If

        If Not String.IsNullOrEmpty(UsbSerialNumber) Then
            For Each BaudRate As Integer In Me.BaudRateList
                ' A new FTDI connection is made for each rate, with 8 data bits, no parity and one
                ' stop bit. mFB keeps the last one tried, even when none connects.
                mFB = New FTDIUSBConnection(UsbSerialNumber, BaudRate, RenleTro.FTDI.FTDI.Data_Bits.BITS_8, RenleTro.FTDI.FTDI.Parity.NONE, RenleTro.FTDI.FTDI.Stop_Bits.STOP_BITS_1)
                mM5eComm.Connect(mFB)
                If mM5eComm.Initialized Then
                    SuccessfulBaudRate = BaudRate
                    ' The user-area size is read once per successful connection. If that read
                    ' fails, mUASize stays 0, so user-memory reads return an empty buffer and
                    ' writes do nothing.
                    mUASize = 0
                    Dim retVal As Boolean = ReadUserAreaSize(mUASize)
                    Exit For
                End If
            Next
        End If


        If (Not mM5eComm.Initialized) Then
            ' Reader could not be powered On
            Return "Reader Power On Failure"
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Disposes only an initialized link. The False notification is raised every time, even when
    ''' nothing was connected. Always returns 0.
    ''' </summary>
    Private Function DoDisconnected() As Integer
        If (mM5eComm IsNot Nothing) Then
            If mM5eComm.Initialized Then
                mM5eComm.Dispose()
            End If
        End If

        RaiseEvent ConnectionStatusChanged(Me, New ConnectionEventArgs(False))

        Return 0
    End Function

    Private Function InitializeReader() As Boolean
        Dim OperationsCompleted As Boolean = False

        ' The version read comes first, with a 1000 ms argument; every later step runs only if all
        ' earlier ones succeeded.
        OperationsCompleted = mM5eComm.GetVersion(1000)

        Dim mRegion As RegionCodes = Nothing
        ' NA is written if GetRegion leaves mRegion unchanged; otherwise the region that comes
        ' back is written straight back. The GetRegion result itself is not checked.
        mRegion = RegionCodes.NA
        mM5eComm.GetRegion(mRegion)
        If OperationsCompleted Then
            OperationsCompleted = mM5eComm.SetRegion(mRegion)
        End If
        If OperationsCompleted Then
            OperationsCompleted = mM5eComm.SetReaderConfig(ReaderConfigCode.SET_OPTIONS, 65)
        End If
        If OperationsCompleted Then
            OperationsCompleted = mM5eComm.SetReaderConfig(ReaderConfigCode.READER_STATS_ENABLE, 7)
        End If

        If OperationsCompleted Then
            ' Tx power, antenna and Gen2 settings are applied once at connection and again at
            ' every job start.
            OperationsCompleted = ConfigureReaderSettings()
        End If

        Return OperationsCompleted
    End Function

#Region " Support Functions "

    ''' <summary>
    ''' Sets transmit power, antenna and Gen2 protocol parameters.
    ''' </summary>
    Private Function ConfigureReaderSettings() As Boolean
        ' Stops at the first failing step, so the later parameters keep whatever values the reader
        ' already had.
        Dim OperationsCompleted As Boolean = False

        ' Power is sent in hundredths of a dBm: 23.0 becomes 2300 and 17.5 becomes 1750. The same
        ' value is used for reading and writing.
        OperationsCompleted = mM5eComm.SetReadTxPower(CUShort(mTxPower_dBm * 100))

        If OperationsCompleted Then
            OperationsCompleted = mM5eComm.SetWriteTxPower(CUShort(mTxPower_dBm * 100))
        End If

        If OperationsCompleted Then
            OperationsCompleted = mM5eComm.SetAntennaPort(mAntenna, mAntenna)
        End If

        If OperationsCompleted Then
            OperationsCompleted = mM5eComm.SetProtocolParameter(ProtocolValue.Gen2Session, &H5, Nothing, CByte(mGen2Session))
        End If

        If OperationsCompleted Then
            OperationsCompleted = mM5eComm.SetProtocolParameter(ProtocolValue.StartingQ, &H5, 0, mGen2StartingQ)
        End If

        If OperationsCompleted Then
            OperationsCompleted = mM5eComm.SetProtocolParameter(ProtocolValue.Gen2Target, &H5, 0, CByte(mGen2Target))
        End If

        If OperationsCompleted Then
            OperationsCompleted = mM5eComm.SetProtocolParameter(ProtocolValue.Gen2TagEncoding, &H5, Nothing, 2)
        End If

        Return OperationsCompleted
    End Function

#End Region

#Region " Interface Methods "

    ''' <summary>
    ''' Collects every tag in the field, batch by batch, and always raises RFIDTagsRead, even on
    ''' error, so a polling listener receives one event per pass.
    ''' </summary>
    Private Sub ExecuteCtrlReadTag(Optional ByVal Timeout_ms As UInt16 = 500)
        Dim taglist As List(Of C1G2.RFIDTag) = New List(Of C1G2.RFIDTag)
        Dim ManualEntrytaglist As List(Of C1G2.RFIDTag) = New List(Of C1G2.RFIDTag)
        Dim totalTagCount As Byte
        Dim success As Boolean = True
        Dim retValue As Integer = 0
        Try
            success = mM5eComm.hasAntennaSense
            success = mM5eComm.ReadTagMultiple(Timeout_ms, totalTagCount)
            If success Then
                If totalTagCount > 0 Then
                    ' Each GetTagBuffer call returns one batch. The loop continues while the
                    ' reader reports tags left, and AddRange copies each batch out before the next
                    ' call refills taglist.
                    Do
                        success = mM5eComm.GetTagBuffer(MetaDataFlags.ALL, taglist)
                        success = mM5eComm.GetRemainingTagCount(retValue)
                        ManualEntrytaglist.AddRange(taglist)
                    Loop While retValue > 0
                End If
            End If

            If (Not success) Then
                ' A failure with LastReadingWholeNumber equal to 0 is not treated as a fault.
                If mM5eComm.LastReadingWholeNumber <> 0 Then
                    SetState(CtrlState.Faulted)
                End If
            End If
        Catch ex As System.Exception
            Logger.LogFormat(Logger.LogLevel.Error, "Error reading tags: {0}", ex.Message)
            SetState(CtrlState.Faulted)
        End Try

        RaiseEvent RFIDTagsRead(Me, New RFIDTagsReadEventArgs(ManualEntrytaglist))

    End Sub

    ''' <summary>
    ''' Reads the tags in the field together with their TID words.
    ''' </summary>
    Private Function ReadTagsWithTID(ByVal NumWords As Byte, ByVal Timeout_ms As UInt16, ByRef TagList As List(Of C1G2.RFIDTag)) As Boolean
        ' TagList is replaced with a new list, so the caller always receives a non-Nothing list,
        ' even on failure.
        TagList = New List(Of C1G2.RFIDTag)
        Dim bufferList As List(Of C1G2.RFIDTag) = New List(Of C1G2.RFIDTag)
        Dim totalTagCount As Byte = 0
        Dim success As Boolean = False
        Dim tagsRemaining As Integer = 0
        Try
            success = mM5eComm.hasAntennaSense
            ' Reads NumWords TID words from word 0 along with each tag's EPC, so a tag can be
            ' identified by TID when it is written.
            success = mM5eComm.ReadTagMultipleEmbedded(AntennaSelection.CONFIGURED, C1G2.MemoryBank.TID, 0, NumWords, Timeout_ms, totalTagCount)
            If success Then
                If totalTagCount > 0 Then
                    Do
                        success = mM5eComm.GetTagBuffer(MetaDataFlags.ALL, bufferList)
                        For Each workingTag As C1G2.RFIDTag In bufferList
                            ' Tags whose TID did not come back are dropped, because the write path
                            ' selects tags by TID.
                            If IsArray(workingTag.TagData) Then
                                TagList.Add(workingTag)
                            End If
                        Next
                        success = mM5eComm.GetRemainingTagCount(tagsRemaining)
                    Loop While tagsRemaining > 0
                End If
            End If

            If (Not success) Then
                ' No tags found is not a fault.
                If mM5eComm.LastReadingWholeNumber <> 0 AndAlso mM5eComm.LastReadingWholeNumber <> &H400 Then
                    SetState(CtrlState.Faulted)
                End If
            End If
        Catch ex As System.Exception
            Logger.LogFormat(Logger.LogLevel.Error, "Error reading tag TIDs: {0}", ex.Message)
            SetState(CtrlState.Faulted)
        End Try
        ' Reflects the last reader call made, so one failed remaining-count query fails the whole
        ' read.
        Return success
    End Function

    ''' <summary>
    ''' Builds the record from the tag's EPC, TID and the target encoding, and makes the first write
    ''' attempt. The record is stored in mWriteTagMgr as WRITTEN or WRITE_FAILED, and
    ''' ExecuteWriteTag then fetches it back by TID.
    ''' </summary>
    Protected Function HandleTagWriteNewTag(ByVal TA As C1G2.RFIDTag) As Boolean
        Dim ret As Integer = 0
        Dim wtr As WriteTagRecord = WriteTagRecord.Create(TA.EPCData, TA.TagData, mTagDataToWrite)

        If WriteTagEPC(wtr.TIDBytes, wtr.EncodingToWrite.ToWordArray()) Then
            wtr.Status = WriteTagRecord.TagStatus.WRITTEN
        Else
            wtr.Status = WriteTagRecord.TagStatus.WRITE_FAILED
        End If

        mWriteTagMgr.AddOrUpdateTag(wtr.TagID, wtr)
        Return (ret <> 0)
    End Function

    ''' <summary>
    ''' Writes the EPC words to the tag with the given TID.
    ''' </summary>
    Private Function WriteTagEPC(ByVal TID As Byte(), ByVal EPCWords As UInt16()) As Boolean
        Dim WriteOk As Boolean = False
        Try
            Dim antennaOk As Boolean = mM5eComm.hasAntennaSense
            ' Selects the tag by its first 96 TID bits (6 words), so only the tag just read is
            ' written, even if another tag enters the field.
            Dim TIDFilter As SelectFilter = New SelectFilter(SelectContents.TID, False, False, 0, 96, TID)
            ' Word address 2 of the EPC bank is where the EPC starts in Gen2, after the CRC and PC
            ' words. Any exception is reported as a failed write.
            WriteOk = mM5eComm.WriteTagMemWords(0, C1G2.MemoryBank.EPC, 2, TIDFilter, EPCWords, 1000)
        Catch ex As System.Exception
            WriteOk = False
        End Try
        Return WriteOk
    End Function

#End Region

#Region " Write Tag "

    ''' <summary>
    ''' Called on every pass while mWriteTagEvent is set, and moves one step per pass. For one tag:
    ''' pass 1 finds it new, writes it and sets WRITTEN. Pass 2 reads the EPC back, finds a match,
    ''' marks it VERIFIED, reports and stops the job. A mismatch on pass 2 writes again and verifies
    ''' on pass 3.
    ''' </summary>
    Private Function ExecuteWriteTag() As Boolean
        Dim WriteResult As Boolean
        Dim success As Boolean = True
        Dim IsNewTag As Boolean = False
        Dim taglist As List(Of C1G2.RFIDTag) = Nothing
        Try
            ' A failed read changes nothing. The next pass tries again until the process timer
            ' fires.
            If ReadTagsWithTID(NUM_TID_WORDS, DEFAULT_READ_TIMEOUT_MS, taglist) Then
                If taglist.Count = 0 Then
                    ' Raised directly, not through HandleTagWriteResponse, so the job keeps
                    ' running and keeps looking for a tag.
                    RaiseEvent TagWriteResponse(Me, New TagWriteResponseEventArgs(New WriteTagRecord("No tag found.", WriteTagRecord.TagError.NO_TAG)))
                    Return False
                End If

                ' With several tags in the field the job ends. If a tag was in progress, its own
                ' record carries the error, so its history is kept.
                If taglist.Count > 1 Then
                    Dim MultiTagRec As WriteTagRecord = Nothing
                    If Not String.IsNullOrEmpty(mCurrentTagTID) AndAlso mWriteTagMgr.Contains(mCurrentTagTID) Then
                        MultiTagRec = mWriteTagMgr.GetTag(mCurrentTagTID)
                        MultiTagRec.ErrorMsg = "Multiple tags found: " & taglist.Count.ToString()
                        MultiTagRec.TagError = WriteTagRecord.TagError.MULTIPLE_TAGS
                    Else
                        MultiTagRec = New WriteTagRecord("Multiple tags found: " & taglist.Count.ToString(), WriteTagRecord.TagError.MULTIPLE_TAGS)
                    End If
                    mCurrentTagTID = Nothing
                    HandleTagWriteResponse(MultiTagRec)
                    Return False
                End If

                Dim workingTag As C1G2.RFIDTag = taglist(0)
                Dim TagRec As WriteTagRecord = Nothing
                ' A different TID from the tag in progress means the tag was swapped mid-job. The
                ' job ends and reports against the original tag.
                If Not IsNothing(mCurrentTagTID) AndAlso mCurrentTagTID <> workingTag.TagDataAsHexString Then
                    Logger.LogFormat(Logger.LogLevel.Warning, "Tag changed from {0} to {1}", mCurrentTagTID, workingTag.TagDataAsHexString)
                    If mWriteTagMgr.Contains(mCurrentTagTID) Then
                        TagRec = mWriteTagMgr.GetTag(mCurrentTagTID)
                        TagRec.TagError = WriteTagRecord.TagError.TAG_CHANGED
                        TagRec.ErrorMsg = "Tag removed before writing completed: " & TagRec.TagID & " replaced by " & workingTag.TagDataAsHexString
                    Else
                        TagRec = New WriteTagRecord("Unknown tag removed: " & mCurrentTagTID & " replaced by " & workingTag.TagDataAsHexString, WriteTagRecord.TagError.TAG_CHANGED)
                    End If
                    mCurrentTagTID = Nothing
                    HandleTagWriteResponse(TagRec)
                    Return False
                End If

                ' A tag not yet known gets its first write here. IsNewTag then skips the status
                ' handling, so verification happens on the next pass.
                If Not mWriteTagMgr.Contains(workingTag.TagDataAsHexString) Then
                    HandleTagWriteNewTag(workingTag)
                    IsNewTag = True
                End If
                TagRec = mWriteTagMgr.GetTag(workingTag.TagDataAsHexString)
                ' Remembered so the next pass can detect a swapped tag. Every branch that ends the
                ' job clears it again.
                mCurrentTagTID = workingTag.TagDataAsHexString
                If Not IsNewTag Then
                    Select Case TagRec.Status
                        ' The record for a tag that cannot hold the encoding is reported, and the
                        ' job ends.
                        Case WriteTagRecord.TagStatus.MEM_OVERRUN
                            TagRec.ErrorMsg = "Tag memory is too small."
                            TagRec.TagError = WriteTagRecord.TagError.MEM_OVERRUN
                            mCurrentTagTID = Nothing
                            HandleTagWriteResponse(TagRec)
                        ' A tag already finished is reported again without any further write.
                        Case WriteTagRecord.TagStatus.VERIFIED, WriteTagRecord.TagStatus.COMPLETE
                            mCurrentTagTID = Nothing
                            HandleTagWriteResponse(TagRec)
                        Case WriteTagRecord.TagStatus.NEW_TAG, WriteTagRecord.TagStatus.WRITE_FAILED
                            If WriteTagEPC(TagRec.TIDBytes, TagRec.EncodingToWrite.ToWordArray()) Then
                                TagRec.Status = WriteTagRecord.TagStatus.WRITTEN
                            Else
                                TagRec.Status = WriteTagRecord.TagStatus.WRITE_FAILED
                            End If
                        Case WriteTagRecord.TagStatus.WRITTEN
                            ' The EPC read on this pass is compared with the target. A mismatch
                            ' means the earlier write did not take, so it is written again.
                            If Not workingTag.EPCData.Equals(TagRec.EncodingToWrite) Then
                                TagRec.Status = WriteTagRecord.TagStatus.VERIFY_FAILED
                                If WriteTagEPC(TagRec.TIDBytes, TagRec.EncodingToWrite.ToWordArray()) Then
                                    TagRec.Status = WriteTagRecord.TagStatus.WRITTEN
                                Else
                                    TagRec.Status = WriteTagRecord.TagStatus.WRITE_FAILED
                                End If
                            Else
                                ' Reset before reporting, so no further ExecuteWriteTag pass runs
                                ' for this job.
                                Dim EventReset As Boolean = mWriteTagEvent.Reset()
                                TagRec.Status = WriteTagRecord.TagStatus.VERIFIED
                                TagRec.TagError = WriteTagRecord.TagError.NONE
                                mCurrentTagTID = Nothing
                                HandleTagWriteResponse(TagRec)
                            End If
                    End Select
                End If
                ' Stores the status reached on this pass, so the next pass continues from it.
                mWriteTagMgr.UpdateTag(TagRec)
            End If
            WriteResult = success
        Catch ex As System.Exception
            Logger.LogFormat(Logger.LogLevel.Error, "Error writing tag: {0}", ex)
            WriteResult = False
        End Try
        Return WriteResult
    End Function

    ''' <summary>
    ''' Clears earlier results, reads the single tag in the field, and writes only if
    ''' ReadTagToEncode did not find the target data already there. On both success paths
    ''' mExpectedTID records the tag, so the same tag is refused next time. Exceptions are
    ''' swallowed.
    ''' </summary>
    Private Function ProcessWriteTagRequest(ByRef WriteReq As WriteTagRequest) As Boolean
        Dim RequestResult As Boolean = False
        Try
            WriteReq.ReadSuccess = False
            WriteReq.WriteSuccess = False
            WriteReq.Verified = False
            WriteReq.ErrorMsg = ""
            WriteReq.ReadSuccess = ReadTagToEncode(WriteReq)
            If WriteReq.ReadSuccess Then
                ' IsSuccess can only be True here when ReadTagToEncode found the tag already
                ' holding the target data and set all three flags itself.
                If WriteReq.IsSuccess Then
                    mExpectedTID = WriteReq.TagToEncode.TagDataAsHexString
                    RequestResult = True
                ElseIf WriteTagData(WriteReq) Then
                    mExpectedTID = WriteReq.TagToEncode.TagDataAsHexString
                Else
                    RequestResult = False
                End If
            Else
                RequestResult = False
            End If
        Catch ex As System.Exception
        End Try
        Return RequestResult
    End Function

    Private Function ReadTagToEncode(ByRef WriteReq As WriteTagRequest) As Boolean
        Dim tagCount As Byte
        WriteReq.ReadSuccess = False
        Dim antennaOk As Boolean = mM5eComm.hasAntennaSense
        Dim ReadResult As Boolean
        ' Each reason for failure sets its own ErrorMsg. Exactly one tag, with TID data, is needed
        ' to go on.
        If Not mM5eComm.ReadTagMultipleEmbedded(AntennaSelection.CONFIGURED, C1G2.MemoryBank.TID, 0, NUM_TID_WORDS, DEFAULT_READ_TIMEOUT_MS, tagCount) Then
            WriteReq.ErrorMsg = "Tag read command failed."
            ReadResult = False
        ElseIf tagCount = 0 Then
            WriteReq.ErrorMsg = "No tag found."
            ReadResult = False
        ElseIf tagCount > 1 Then
            WriteReq.ErrorMsg = "More than one tag found."
            ReadResult = False
        Else
            Dim taglist As List(Of C1G2.RFIDTag) = Nothing
            If Not mM5eComm.GetTagBuffer(MetaDataFlags.ALL, taglist) Then
                WriteReq.ErrorMsg = "Could not retrieve tag data."
                ReadResult = False
            ElseIf taglist Is Nothing OrElse taglist.Count = 0 Then
                WriteReq.ErrorMsg = "No tag data returned."
                ReadResult = False
            ElseIf taglist.Count > 1 Then
                WriteReq.ErrorMsg = "More than one tag returned."
                ReadResult = False
            ElseIf Not IsArray(taglist(0).TagData) Then
                WriteReq.ErrorMsg = "Tag has no TID."
                ReadResult = False
            ElseIf mExpectedTID = taglist(0).TagDataAsHexString Then
                WriteReq.ErrorMsg = "Tag was already encoded."
                ReadResult = False
            Else
                WriteReq.TagToEncode = taglist(0)
                WriteReq.ReadSuccess = True
                Dim ReadEncoding As CALVENEX96 = Nothing
                ReadEncoding = CALVENEX96.Decode(taglist(0).EPCDataAsHexString)
                ' WriteReq.TagData must be an CALVENEX96, or this cast throws.
                Dim TargetEncoding As CALVENEX96 = CType(WriteReq.TagData, CALVENEX96)
                ' If decoding returns Nothing, TagData stays the request's target encoding, and
                ' the write goes ahead with it.
                If ReadEncoding IsNot Nothing Then
                    ' A rewrite is needed when the item number differs, the decoded data is
                    ' invalid, or the process code is not QualityValidated. Only the item number
                    ' and the process code change; the rest of the read encoding is kept. For
                    ' example, with a matching item number but a different process code, only the
                    ' process code is changed.
                    If ReadEncoding.ItemNumber <> TargetEncoding.ItemNumber OrElse (Not ReadEncoding.IsValid OrElse ReadEncoding.ProcessCode <> CALVENEX96.ProcessCodes.QualityValidated) Then
                        ReadEncoding.ItemNumber = TargetEncoding.ItemNumber
                        ReadEncoding.ProcessCode = CALVENEX96.ProcessCodes.QualityValidated
                        WriteReq.ReWrite = True
                        WriteReq.TagData = ReadEncoding
                    Else
                        ' Tag already holds the expected data.
                        WriteReq.ErrorMsg = ""
                        WriteReq.WriteSuccess = True
                        WriteReq.Verified = True
                        WriteReq.ReWrite = False
                        WriteReq.TagData = ReadEncoding
                        Return True
                    End If
                End If
                ReadResult = WriteReq.ReadSuccess
            End If
        End If
        Return ReadResult
    End Function

    ''' <summary>
    ''' Writes the EPC, then checks it by reading the field again. The check needs exactly one tag,
    ''' with the same TID, whose EPC hex equals the target. ErrorMsg names the step that failed.
    ''' </summary>
    Private Function WriteTagData(ByRef WriteReq As WriteTagRequest) As Boolean
        Dim WriteResult As Boolean
        Dim success As Boolean = False
        Try
            WriteReq.WriteSuccess = False
            WriteReq.Verified = False
            WriteReq.ErrorMsg = ""
            ' Selects by the 96-bit TID read in ReadTagToEncode, so only that tag is written.
            Dim TIDFilter As SelectFilter = New SelectFilter(SelectContents.TID, False, False, 0, 96, WriteReq.TagToEncode.TagDataAsBytes)
            success = mM5eComm.WriteTagMemWords(0, C1G2.MemoryBank.EPC, 2, TIDFilter, WriteReq.TagData.ToWordArray(), 1000)
            If success Then
                WriteReq.WriteSuccess = True
                Dim antennaOk As Boolean = mM5eComm.hasAntennaSense
                Dim tagCount As Byte = 0
                ' The verify read uses the same TID-embedded inventory as the first read, so the
                ' TID and the EPC can both be compared.
                success = mM5eComm.ReadTagMultipleEmbedded(AntennaSelection.CONFIGURED, C1G2.MemoryBank.TID, 0, NUM_TID_WORDS, DEFAULT_READ_TIMEOUT_MS, tagCount)
                If Not success Then
                    WriteReq.ErrorMsg = "Verify read command failed."
                    Return False
                End If
                If tagCount = 0 Then
                    WriteReq.ErrorMsg = "No tag found during verify."
                    Return False
                End If
                If tagCount > 1 Then
                    WriteReq.ErrorMsg = "More than one tag found during verify."
                    Return False
                End If
                Dim taglist As List(Of C1G2.RFIDTag) = Nothing
                success = mM5eComm.GetTagBuffer(MetaDataFlags.ALL, taglist)
                If Not success Then
                    WriteReq.ErrorMsg = "Could not retrieve tag data during verify."
                    Return False
                End If
                If taglist Is Nothing OrElse taglist.Count = 0 Then
                    WriteReq.ErrorMsg = "No tag data returned during verify."
                    Return False
                End If
                If taglist.Count > 1 Then
                    WriteReq.ErrorMsg = "More than one tag returned during verify."
                    Return False
                End If
                Dim VerifyTag As C1G2.RFIDTag = taglist(0)
                ' The TID must match first; otherwise a different tag that happens to carry the
                ' same EPC could pass verification.
                If VerifyTag.TagDataAsHexString = WriteReq.TagToEncode.TagDataAsHexString Then
                    ' On a data mismatch WriteSuccess is cleared, so IsSuccess stays False even
                    ' though the write command itself succeeded.
                    If WriteReq.TagData.ToHexString() = VerifyTag.EPCDataAsHexString Then
                        WriteReq.Verified = True
                        success = True
                    Else
                        WriteReq.ErrorMsg = "Written data does not match."
                        WriteReq.WriteSuccess = False
                    End If
                Else
                    WriteReq.ErrorMsg = "A different tag was read during verify."
                End If
            End If
            WriteResult = success
        Catch ex As System.Exception
            WriteReq.ErrorMsg = "Exception while writing tag."
            WriteResult = False
        End Try
        Return WriteResult
    End Function

    ''' <summary>
    ''' Ends the current write job. It reports the record, resets mWriteTagEvent so ThreadMain stops
    ''' calling ExecuteWriteTag, disarms the timer, and returns to ReadingTag. It does not change
    ''' mIsIdle or signal mWriteTagStopped.
    ''' </summary>
    Private Sub HandleTagWriteResponse(ByVal wtr As WriteTagRecord)
        RaiseEvent TagWriteResponse(Me, New TagWriteResponseEventArgs(wtr))
        Dim workingEvent As Boolean = mWriteTagEvent.Reset()
        Dim w As Boolean = mProcessTimeOutTimer.Change(System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)
        SetState(CtrlState.ReadingTag)
    End Sub

#End Region

#Region " User Memory "

    ''' <summary>
    ''' Uses mFB, which only TryConnectWithID assigns; without it (a COM port reader) it fails.
    ''' </summary>
    Private Function ReadUserAreaSize(ByRef UserAreaSize As UInt32) As Boolean
        ' Short-circuit evaluation returns False without touching the device when mFB is Nothing.
        Return mFB IsNot Nothing AndAlso mFB.FTDIDevice.EEUserAreaSize(UserAreaSize)
    End Function

    ''' <summary>Reads user area</summary>
    ''' <returns>True if successful.</returns>
    Private Function ExecuteCtrlReadUserMemory() As Boolean
        Dim readResult As Boolean
        ' mUASize - 1 as the upper bound gives exactly mUASize bytes. With mUASize 0 the bound is
        ' -1, which gives an empty array.
        Dim UADataBuffer(CInt(mUASize) - 1) As Byte
        Dim bytesRead As UInt32 = 0
        ' The event carries the whole buffer, plus a separate count of how many bytes the device
        ' reported.
        If mFB IsNot Nothing AndAlso mFB.FTDIDevice.EEReadUserArea(UADataBuffer, bytesRead) Then
            RaiseEvent ReadUserMemoryResponse(Me, New UAReadEventArgs(True, UADataBuffer, bytesRead))
            readResult = True
        Else
            RaiseEvent ReadUserMemoryResponse(Me, New UAReadEventArgs(False, Nothing, 0))
            readResult = False
        End If
        Return readResult
    End Function

    Private Function ExecuteCtrlWriteUserMemory(ByVal UserAreaDataBuffer() As Byte) As Boolean
        Dim writeResult As Boolean = False

        If mUASize > 0 AndAlso mFB IsNot Nothing Then
            ' ReDim Preserve fits the buffer to the user-area size. A 10-byte buffer with mUASize
            ' 64 becomes 64 bytes, 54 of them trailing zeros, and a longer buffer is cut short.
            ' Only this method's local reference changes; the caller's array does not.
            ReDim Preserve UserAreaDataBuffer(CInt(mUASize) - 1)
            writeResult = mFB.FTDIDevice.EEWriteUserArea(UserAreaDataBuffer)
        End If
        ' Reports the fitted buffer, or the unchanged input when no write was attempted.
        RaiseEvent WriteUserMemoryResponse(Me, New UAWriteEventArgs(writeResult, UserAreaDataBuffer))
        Return writeResult
    End Function

#End Region

#Region " Kill Tag "

    ''' <summary>
    ''' Reads one tag by EPC only, checks it is the requested tag, writes the kill password and then
    ''' kills the tag. Every failure sets FailedMsg, and any exception is turned into a failure
    ''' message.
    ''' </summary>
    Private Function ExecuteKillTag(ByVal TagToKill As String, ByRef KilledTag As UInt16(), ByRef FailedMsg As String) As Boolean
        Dim tagCount As Byte
        Dim KillResult As Boolean
        Try
            KilledTag = Nothing
            FailedMsg = Nothing
            Dim antennaOk As Boolean = mM5eComm.hasAntennaSense
            ' A plain inventory with no TID, because the kill is matched on EPC alone.
            If Not mM5eComm.ReadTagMultiple(DEFAULT_READ_TIMEOUT_MS, tagCount) Then
                FailedMsg = "Tag read command failed."
                KillResult = False
            ElseIf tagCount = 0 Then
                FailedMsg = "No tag found."
                KillResult = False
            ElseIf tagCount > 1 Then
                FailedMsg = "More than one tag found."
                KillResult = False
            Else
                Dim taglist As List(Of C1G2.RFIDTag) = Nothing
                If Not mM5eComm.GetTagBuffer(MetaDataFlags.ALL, taglist) Then
                    FailedMsg = "Could not retrieve tag data."
                    KillResult = False
                ElseIf taglist Is Nothing OrElse taglist.Count = 0 Then
                    FailedMsg = "No tag data returned."
                    KillResult = False
                ElseIf taglist.Count > 1 Then
                    FailedMsg = "More than one tag returned."
                    KillResult = False
                Else
                    Dim KillFilter As SelectFilter = Nothing
                    Dim killCandidate As C1G2.RFIDTag = taglist(0)
                    If killCandidate.EPCDataAsHexString <> TagToKill Then
                        FailedMsg = "Tag does not match the tag to kill."
                        KillResult = False
                    Else
                        ' Selects by the 96 EPC bits that start at bit &H20 (32) of the EPC bank,
                        ' after the CRC and PC words.
                        KillFilter = New SelectFilter(SelectContents.EPC, False, False, &H20, 96, killCandidate.EPCDataAsBytes)
                        ' The kill password goes into reserved-bank words 0 and 1 first; KillTag
                        ' then sends the same value.
                        If Not mM5eComm.WriteTagMemWords(0, C1G2.MemoryBank.RESERVED, 0, KillFilter, KILL_PASSWORD_ARRAY, 1000) Then
                            FailedMsg = "Could not write kill password. Error: " & mM5eComm.LastReadingWholeNumber
                            KillResult = False
                        ElseIf Not mM5eComm.KillTag(KILL_PASSWORD, KillFilter) Then
                            FailedMsg = "Could not kill tag. Error: " & mM5eComm.LastReadingWholeNumber
                            KillResult = False
                        Else
                            ' Returns the EPC words read just before the kill.
                            KilledTag = killCandidate.EPCDataAsWords
                            KillResult = True
                        End If
                    End If
                End If
            End If
        Catch ex As System.Exception
            FailedMsg = "Exception while killing tag."
            KillResult = False
        End Try
        Return KillResult
    End Function

#End Region

#Region " Get Reader Status "

    ' Execute a command used to gather all reader status parameters.
    Private Sub ExecuteGetReaderStatus()
        ' A failed query marks the controller Faulted and raises no information event.
        If Not mM5eComm.GetReaderInformation() Then
            SetState(CtrlState.Faulted)
            Return
        End If
        RaiseEvent ReaderInformationChange(Me, New ReaderInformationEventArgs(mM5eComm.ReaderInfo))
    End Sub

#End Region

    ''' <summary>
    ''' Only queues a ProcessTimeout command, so the timeout is handled on the worker thread in
    ''' order with the other commands.
    ''' </summary>
    Private Sub ProcessTimeoutCallback(ByVal state As Object)
        mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.ProcessTimeout))
    End Sub

    ''' <summary>
    ''' Shared, and touches no instance state. It opens a temporary connection on ComPort with the
    ''' Connect overload that takes no baud rate, reports whether the reader initialized, and
    ''' disposes the connection. Any exception counts as no reader.
    ''' </summary>
    Public Shared Function DetectReader(ByVal ComPort As String) As Boolean
        Dim Result As Boolean = False
        Dim comm As MercuryComm = New MercuryComm
        Try
            comm.Connect(ComPort)
            Result = comm.Initialized
            comm.Dispose()
            comm = Nothing
        Catch ex As System.Exception
            Result = False
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Fixed display name for this thread manager.
    ''' </summary>
    Public Overrides ReadOnly Property Name() As String
        Get
            Return "M5e Control"
        End Get
    End Property

End Class

End Namespace
