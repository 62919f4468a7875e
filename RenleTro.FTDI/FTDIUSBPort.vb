' Wraps one FTDI USB device handle behind a serial-port-like object, and offers shared helpers
' that enumerate attached devices and pick one by packed ID or by description. Connect opens the
' handle, registers an AutoResetEvent for receive-character notification and starts a background
' thread. That thread polls the event and raises DataReceived once enough bytes are queued. The
' instance methods forward to FTDI functions on m_Handle, store the result in m_LastStatusCode and
' return True only for OK, so callers read LastStatusCode for the reason behind a False.
' Disconnect, which Dispose calls, stops the thread before closing the handle.
Imports RenleTro.FTDI.FTDI
Imports RenleTro.Utility
Imports System.Threading

Public Class FTDIUSBPort
    Implements IDisposable

#Region " VIDPID Values "

    ''' <summary>
    ''' Packed with the vendor ID in the upper 16 bits and the product ID in the lower 16, the
    ''' layout that Reload(VIDPID) splits apart; also suited to FindByID, which compares against
    ''' DeviceInfo.ID.
    ''' </summary>
    Public Const VIDPID_DP120 As UInt32 = &H403A628UI
    Public Const VIDPID_GEMINI200 As UInt32 = &H403A629UI

#End Region

#Region " Constants "

    Private Const c_SerialNumberLength As Integer = 5

    ''' <summary>
    ''' Handlers run on the monitor thread, not the thread that called Connect, and receive the
    ''' queued byte count seen when the event was raised.
    ''' </summary>
    Public Delegate Sub DataReceivedDelegate(ByVal sender As FTDIUSBPort, ByVal RxBytes As UInt32)
    Public Event DataReceived As DataReceivedDelegate

    Private m_LastStatusCode As StatusCode
    ''' <summary>
    ''' A zero handle is what IsConnected reads as disconnected; it is assigned by the open calls in
    ''' Connect and passed to Close in Disconnect.
    ''' </summary>
    Private m_Handle As IntPtr = IntPtr.Zero
    Private m_Thread As Thread
    Private m_IsConnected As Boolean = False
    ''' <summary>
    ''' Shared between Disconnect, which sets it to stop the loop, and MonitorEvents, which clears
    ''' it on start and polls it.
    ''' </summary>
    Private m_IsTransitioning As Boolean = False
    ''' <summary>
    ''' Set by the driver when receive characters arrive, through FT_SetEventNotification; created
    ''' signalled so the monitor checks the queue on its first pass.
    ''' </summary>
    Private m_MonitorHasData As AutoResetEvent
    ''' <summary>
    ''' The minimum queued byte count that makes MonitorEvents raise DataReceived; at the default of
    ''' 1, any non-empty queue triggers the event.
    ''' </summary>
    Private m_RxByteThreshold As Integer = 1
    Private m_IsDisposed As Boolean = False

#End Region

#Region " Properties "

#Region " Connectivity Properties "

    Public ReadOnly Property IsConnected() As Boolean
        Get
            ' Depends only on the handle, not on m_IsConnected, so it stays True after a failed
            ' close and turns False once Close zeroes the handle.
            Return (m_Handle <> IntPtr.Zero)
        End Get
    End Property

    Public ReadOnly Property LastStatusCode() As StatusCode
        Get
            Return m_LastStatusCode
        End Get
    End Property

    Public ReadOnly Property BytesToRead() As Integer
        Get
            If Not IsConnected Then Throw New InvalidOperationException("Not Connected")
            Dim Rx As UInt32 = 0
            ' The status is kept in LastStatusCode, and Rx is still returned when the query fails,
            ' so check LastStatusCode when a zero is unexpected.
            m_LastStatusCode = FTDI.FT_GetQueueStatus(m_Handle, Rx)
            Return CInt(Rx)
        End Get
    End Property

#End Region

#End Region

#Region " Methods "

#Region " Shared Methods "

    ''' <summary>
    ''' The optional ByRef default only lets callers omit the argument; it is always overwritten
    ''' with the rescan result.
    ''' </summary>
    Public Shared Function Rescan(Optional ByRef StatusCode As StatusCode = FTDI.StatusCode.OTHER_ERROR) As Boolean
        StatusCode = FTDI.FT_Rescan()
        Return (StatusCode = FTDI.StatusCode.OK)
    End Function

    Public Shared Function Reload(ByVal VIDPID As UInt32, Optional ByRef StatusCode As StatusCode = FTDI.StatusCode.OTHER_ERROR) As Boolean
        ' Worked example: &H12345678 gives VID &H1234 from the shift and PID &H5678 from the mask.
        Dim VID As UInt16 = CType(VIDPID >> 16, UInt16)
        Dim PID As UInt16 = CType(VIDPID And &HFFFF, UInt16)
        Return Reload(VID, PID, StatusCode)
    End Function

    Public Shared Function Reload(ByVal VID As UInt16, ByVal PID As UInt16, Optional ByRef StatusCode As StatusCode = FTDI.StatusCode.OTHER_ERROR) As Boolean
        StatusCode = FTDI.FT_SetVIDPID(VID, PID)
        Return (StatusCode = FTDI.StatusCode.OK)
    End Function

    Public Shared Function GetNumberAttachedDevices(ByRef AttachedCount As UInt32, Optional ByRef StatusCode As StatusCode = FTDI.StatusCode.OK) As Boolean

        Dim DeviceCount As UInt32
        GetNumberAttachedDevices = False

        ' AttachedCount is left untouched unless the status is OK.
        StatusCode = FT_GetNumberAttachedDevices(DeviceCount)
        If StatusCode = FTDI.StatusCode.OK Then
            AttachedCount = DeviceCount
            GetNumberAttachedDevices = True
        End If

    End Function

    Public Shared Function GetDeviceList(ByRef DeviceList As List(Of DeviceInfo), Optional ByRef StatusCode As StatusCode = FTDI.StatusCode.OK) As Boolean

        Dim DeviceCount As UInt32
        GetDeviceList = False
        ' DeviceList is always replaced with a new list, so on any failure or with no devices the
        ' caller gets an empty list, not its old one.
        DeviceList = New List(Of DeviceInfo)

        'Get the number of attached devices
        If GetNumberAttachedDevices(DeviceCount, StatusCode) Then

            ' With zero devices the function returns False even though the count query succeeded,
            ' so False does not by itself mean an error.
            If DeviceCount > 0 Then

                'List all the attached devices
                Dim TempDeviceInfoArray(CInt(DeviceCount) - 1) As DeviceInfo
                ' The array is sized from the count, e.g. 3 devices give upper bound 2 and three
                ' slots for the driver to fill.
                StatusCode = FTDI.FT_GetDeviceInfoList(TempDeviceInfoArray)
                If StatusCode = FTDI.StatusCode.OK Then
                    DeviceList.AddRange(TempDeviceInfoArray)
                    GetDeviceList = True
                End If

            End If

        End If

    End Function

    Public Shared Function FindByID(ByVal USB_VID_PID As UInt32, ByRef Device As DeviceInfo) As Boolean

        Dim TempDeviceInfo As DeviceInfo
        Dim DeviceList As List(Of DeviceInfo) = New List(Of DeviceInfo)
        Device = Nothing

        Dim SC As StatusCode = FTDI.StatusCode.OTHER_ERROR
        ' The status is discarded, so a failed enumeration and a missing device both return False
        ' with Device set to Nothing.
        If GetDeviceList(DeviceList, SC) Then
            If DeviceList.Count > 0 Then
                ' Returns the first match in driver list order; later devices with the same ID are
                ' ignored.
                For Each TempDeviceInfo In DeviceList
                    If TempDeviceInfo.ID = USB_VID_PID Then
                        Device = TempDeviceInfo
                        Exit For
                    End If
                Next
            End If
        End If

        Return (Device Is Nothing) = False

    End Function

    Public Shared Function FindByDescription(ByVal USB_Description As String, ByRef Device As DeviceInfo) As Boolean

        Dim TempDeviceInfo As DeviceInfo
        Dim DeviceList As List(Of DeviceInfo) = New List(Of DeviceInfo)
        Device = Nothing

        Dim SC As StatusCode = FTDI.StatusCode.OTHER_ERROR
        If GetDeviceList(DeviceList, SC) Then
            If DeviceList.Count > 0 Then
                For Each TempDeviceInfo In DeviceList
                    ' Case-insensitive: "Dp120" matches "DP120".
                    If String.Compare(TempDeviceInfo.Description, USB_Description, True) = 0 Then
                        Device = TempDeviceInfo
                        Exit For
                    End If
                Next
            End If
        End If

        Return (Device Is Nothing) = False

    End Function

#End Region

#Region " Connectivity Methods "

    Public Sub Connect(ByVal Location As UInt32)
        ' Success is judged by a non-zero handle here, whereas the serial-number overload judges
        ' it by an OK status.
        m_LastStatusCode = FTDI.OpenByLocation(Location, m_Handle)
        m_IsConnected = (m_Handle <> IntPtr.Zero)
        If m_IsConnected Then

            m_MonitorHasData = New AutoResetEvent(True)
            ' Registering the event before starting the thread means the monitor's first wait
            ' already sees driver signals.
            Dim NotifyStatus As StatusCode = FT_SetEventNotification(m_Handle, FT_EVENT_RXCHAR, m_MonitorHasData)
            m_Thread = New Thread(AddressOf MonitorEvents)
            ' Naming the thread makes it identifiable in a debugger's thread list.
            m_Thread.Name = NameOf(FTDIUSBPort) & "_MonitorEvents"
            m_Thread.Start()

        End If
    End Sub

    Public Sub Connect(ByVal SerialNumber As String)
        m_LastStatusCode = OpenBySerialNumber(SerialNumber, m_Handle)
        ' Connected only when the open reports OK; the handle is then used for notification and
        ' the monitor thread exactly as in the location overload.
        m_IsConnected = (m_LastStatusCode = StatusCode.OK)
        If m_IsConnected Then

            m_MonitorHasData = New AutoResetEvent(True)
            FT_SetEventNotification(m_Handle, FT_EVENT_RXCHAR, m_MonitorHasData)
            m_Thread = New Thread(AddressOf MonitorEvents)
            m_Thread.Name = NameOf(FTDIUSBPort) & "_MonitorEvents"
            m_Thread.Start()

        End If
    End Sub

    Public Sub Disconnect()
        'STOP threads
        m_IsTransitioning = True
        ' The flag alone would end the loop, but Abort and Join make sure the thread is gone
        ' before the handle it polls is closed.
        If m_Thread IsNot Nothing Then
            If m_Thread.IsAlive Then
                m_Thread.Abort()
                m_Thread.Join()
            End If
        End If
        ' Runs whether or not the monitor thread was alive, once it has ended. A successful close
        ' clears the handle, so IsConnected then reports False.
        Dim CloseStatus As StatusCode = FTDI.Close(m_Handle)
    End Sub

    ''' <summary>
    ''' Unlike the Get/Set wrappers these purge and line-setup methods do not check IsConnected; the
    ''' outcome shows only in LastStatusCode.
    ''' </summary>
    Public Sub DiscardOutBuffer()
        m_LastStatusCode = FT_Purge(m_Handle, FT_PURGE_TX)
    End Sub

    Public Sub DiscardInBuffer()
        m_LastStatusCode = FT_Purge(m_Handle, FT_PURGE_RX)
    End Sub

    Public Function SetBaudRate(ByVal BaudRate As UInt32) As Boolean
        m_LastStatusCode = FT_SetBaudRate(m_Handle, BaudRate)
        Return (m_LastStatusCode = StatusCode.OK)
    End Function

    Public Function SetDataCharacteristics(ByVal dataBits As Data_Bits, ByVal stopBits As Stop_Bits, ByVal parity As Parity) As Boolean
        ' The enum values are narrowed with CByte, which throws OverflowException for a value
        ' above 255 before the driver is called.
        m_LastStatusCode = FT_SetDataCharacteristics(m_Handle, CByte(dataBits), CByte(stopBits), CByte(parity))
        Return (m_LastStatusCode = StatusCode.OK)
    End Function

    Public Function SetFlowControl(ByVal flowControl As Flow_Control, ByVal Xon As Byte, ByVal Xoff As Byte) As Boolean
        m_LastStatusCode = FT_SetFlowControl(m_Handle, CUShort(flowControl), Xon, Xoff)
        Return (m_LastStatusCode = StatusCode.OK)
    End Function

#End Region

#Region " Read/Write Methods "

    ''' <summary>
    ''' One byte per character under ASCII encoding, so the byte count equals text.Length;
    ''' characters outside ASCII are sent as '?'. The number of bytes actually written is not
    ''' returned.
    ''' </summary>
    Public Sub Write(text As String)

        If Not IsConnected Then Throw New InvalidOperationException("Not Connected")
        If text Is Nothing Then Throw New ArgumentNullException("text")

        If text.Length <> 0 Then
            Dim TransferBuffer() As Byte = System.Text.Encoding.ASCII.GetBytes(text)
            Dim NumBytes As UInt32
            m_LastStatusCode = FT_Write(m_Handle, TransferBuffer, TransferBuffer.Length, NumBytes)
        End If

    End Sub

    Public Sub Write(buffer() As Byte, offset As Integer, count As Integer)

        If Not IsConnected Then Throw New InvalidOperationException("Not Connected")
        If buffer Is Nothing Then Throw New ArgumentNullException("buffer", "Buffer cannot be null.")
        If offset < 0 Then Throw New ArgumentOutOfRangeException("offset", "Non-negative number required.")
        If count < 0 Then Throw New ArgumentOutOfRangeException("count", "Non-negative number required.")
        ' Example: with a buffer of length 8, offset 6 and count 3, only 2 bytes remain, so this
        ' throws.
        If buffer.Length - offset < count Then Throw New ArgumentException("Invalid offset and count.")

        Dim NumBytes As UInt32

        If buffer.Length <> 0 Then

            ' The subset replaces the local reference only; the caller's array is not reassigned,
            ' and count gives the length passed to FT_Write.
            buffer = ArrayEx.GetSubset(buffer, offset, count)

            m_LastStatusCode = FT_Write(m_Handle, buffer, count, NumBytes)

        End If

    End Sub

    Public Function Read(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer) As Integer

        If Not IsConnected Then Throw New InvalidOperationException("Not Connected")
        If buffer Is Nothing Then Throw New ArgumentNullException("buffer", "Buffer cannot be null.")
        If offset < 0 Then Throw New ArgumentOutOfRangeException("offset", "Non-negative number required.")
        If count < 0 Then Throw New ArgumentOutOfRangeException("count", "Non-negative number required.")
        If buffer.Length - offset < count Then Throw New ArgumentException("Invalid offset and count.")

        Dim NumBytes As UInt32 = 0
        Dim BytesAvailable As UInt32

        ' Never blocks on data: it reads only what is already queued, so a call can return fewer
        ' than count bytes or zero.
        m_LastStatusCode = FT_GetQueueStatus(m_Handle, BytesAvailable)
        Dim BytesRead As UInt32
        If BytesAvailable >= 0 Then
            ' Example: 10 bytes queued and count 4 reads 4; 0 queued creates an empty array and
            ' asks for 0 bytes.
            NumBytes = Math.Min(BytesAvailable, CUInt(count))
            Dim TransferBuffer(CInt(NumBytes) - 1) As Byte
            m_LastStatusCode = FT_Read(m_Handle, TransferBuffer, NumBytes, BytesRead)
            If m_LastStatusCode = StatusCode.OK Then
                ' Copies only when the read reports OK, and only the bytes read.
                System.Buffer.BlockCopy(TransferBuffer, 0, buffer, offset, CInt(BytesRead))
            End If
        End If

        ' Returns 0 on any failure, which a caller cannot tell apart from an empty queue without
        ' checking LastStatusCode.
        Return If(m_LastStatusCode = StatusCode.OK, CInt(BytesRead), 0)

    End Function

#End Region

    ''' <summary>
    ''' From here down each wrapper throws InvalidOperationException when not connected, then
    ''' forwards to the driver and returns True only for OK.
    ''' </summary>
    Public Function CyclePort() As Boolean
        If Not IsConnected Then Throw New InvalidOperationException("Not Connected")
        m_LastStatusCode = FTDI.CyclePort(m_Handle)
        Return (m_LastStatusCode = StatusCode.OK)
    End Function

#Region " Get Methods "

    ''' <summary>
    ''' The ByRef outputs are filled by the driver call; on a False result their contents come from
    ''' that call, not from this class.
    ''' </summary>
    Public Function GetCOMPort(ByRef COMPort As String) As Boolean
        If Not IsConnected Then Throw New InvalidOperationException("Not Connected")
        m_LastStatusCode = FT_GetCOMPort(m_Handle, COMPort)
        Return (m_LastStatusCode = StatusCode.OK)
    End Function

    Public Function GetDescription(ByRef Description As String) As Boolean
        If Not IsConnected Then Throw New InvalidOperationException("Not Connected")
        m_LastStatusCode = FT_GetDescription(m_Handle, Description)
        Return (m_LastStatusCode = StatusCode.OK)
    End Function

    Public Function GetDeviceID(ByRef DeviceID As UInt32) As Boolean
        If Not IsConnected Then Throw New InvalidOperationException("Not Connected")
        m_LastStatusCode = FT_GetDeviceID(m_Handle, DeviceID)
        Return (m_LastStatusCode = StatusCode.OK)
    End Function

    Public Function GetChipID(ByRef ChipID As UInt32) As Boolean
        If Not IsConnected Then Throw New InvalidOperationException("Not Connected")
        m_LastStatusCode = FTDI.GetChipID(m_Handle, ChipID)
        Return (m_LastStatusCode = StatusCode.OK)
    End Function

    Public Function GetDeviceType(ByRef DeviceType As ChipType) As Boolean
        If Not IsConnected Then Throw New InvalidOperationException("Not Connected")
        m_LastStatusCode = FT_GetDeviceType(m_Handle, DeviceType)
        Return (m_LastStatusCode = StatusCode.OK)
    End Function

    Public Function GetDriverVersion(ByRef DriverVersion As UInt32) As Boolean
        If Not IsConnected Then Throw New InvalidOperationException("Not Connected")
        m_LastStatusCode = FT_GetDriverVersion(m_Handle, DriverVersion)
        Return (m_LastStatusCode = StatusCode.OK)
    End Function

    Public Function GetEventType(ByRef EventType As UInt32) As Boolean
        If Not IsConnected Then Throw New InvalidOperationException("Not Connected")
        m_LastStatusCode = FT_GetEventStatus(m_Handle, EventType)
        Return (m_LastStatusCode = StatusCode.OK)
    End Function

    Public Function GetLatency(ByRef Latency As Byte) As Boolean
        If Not IsConnected Then Throw New InvalidOperationException("Not Connected")
        m_LastStatusCode = FT_GetLatencyTimer(m_Handle, Latency)
        Return (m_LastStatusCode = StatusCode.OK)
    End Function

    Public Function GetLineStatus(ByRef LineStatus As Byte) As Boolean
        If Not IsConnected Then Throw New InvalidOperationException("Not Connected")
        m_LastStatusCode = FT_GetLineStatus(m_Handle, LineStatus)
        Return (m_LastStatusCode = StatusCode.OK)
    End Function

    Public Function GetModemStatus(ByRef ModemStatus As Byte) As Boolean
        If Not IsConnected Then Throw New InvalidOperationException("Not Connected")
        m_LastStatusCode = FT_GetModemStatus(m_Handle, ModemStatus)
        Return (m_LastStatusCode = StatusCode.OK)
    End Function

    Public Function GetPinStates(ByRef BitMode As Byte) As Boolean
        If Not IsConnected Then Throw New InvalidOperationException("Not Connected")
        m_LastStatusCode = FT_GetBitMode(m_Handle, BitMode)
        Return (m_LastStatusCode = StatusCode.OK)
    End Function

    Public Function GetSerialNumber(ByRef SerialNumber As String) As Boolean
        If Not IsConnected Then Throw New InvalidOperationException("Not Connected")
        m_LastStatusCode = FT_GetSerialNumber(m_Handle, SerialNumber)
        Return (m_LastStatusCode = StatusCode.OK)
    End Function

    ''' <summary>
    ''' Fills TxQueue through FT_GetStatus, so the output is the value the driver puts in that
    ''' single parameter.
    ''' </summary>
    Public Function GetTxBytesWaiting(ByRef TxQueue As UInt32) As Boolean
        If Not IsConnected Then Throw New InvalidOperationException("Not Connected")
        m_LastStatusCode = FT_GetStatus(m_Handle, TxQueue)
        Return (m_LastStatusCode = StatusCode.OK)
    End Function

#End Region

#Region " Set Methods "

    ''' <summary>
    ''' ResetDevice, ResetPort and CyclePort act on the open handle, and none of them restart the
    ''' monitor thread or change IsConnected.
    ''' </summary>
    Public Function ResetDevice() As Boolean
        If Not IsConnected Then Throw New InvalidOperationException("Not Connected")
        m_LastStatusCode = FT_ResetDevice(m_Handle)
        Return (m_LastStatusCode = StatusCode.OK)
    End Function

    Public Function ResetPort() As Boolean
        If Not IsConnected Then Throw New InvalidOperationException("Not Connected")
        m_LastStatusCode = FT_ResetPort(m_Handle)
        Return (m_LastStatusCode = StatusCode.OK)
    End Function

    Public Function RestartInTask() As Boolean
        If Not IsConnected Then Throw New InvalidOperationException("Not Connected")
        m_LastStatusCode = FT_RestartInTask(m_Handle)
        Return (m_LastStatusCode = StatusCode.OK)
    End Function

    Public Function SetDeadmanTimeout(ByVal DeadmanTimeout As UInt32) As Boolean
        If Not IsConnected Then Throw New InvalidOperationException("Not Connected")
        m_LastStatusCode = FT_SetDeadmanTimeout(m_Handle, DeadmanTimeout)
        Return (m_LastStatusCode = StatusCode.OK)
    End Function

    Public Function SetDTR(ByVal Enable As Boolean) As Boolean
        If Not IsConnected Then Throw New InvalidOperationException("Not Connected")
        m_LastStatusCode = FT_SetDtr(m_Handle, Enable)
        Return (m_LastStatusCode = StatusCode.OK)
    End Function

    ''' <summary>
    ''' Only one transfer size is passed to FT_SetUSBParameters, so only the receive direction is
    ''' set by this method.
    ''' </summary>
    Public Function SetInTransferSize(ByVal TransferSize As UInt32) As Boolean
        If Not IsConnected Then Throw New InvalidOperationException("Not Connected")
        m_LastStatusCode = FT_SetUSBParameters(m_Handle, TransferSize)
        Return (m_LastStatusCode = StatusCode.OK)
    End Function

    Public Function SetLatency(ByVal Latency As Byte) As Boolean
        If Not IsConnected Then Throw New InvalidOperationException("Not Connected")
        m_LastStatusCode = FT_SetLatencyTimer(m_Handle, Latency)
        Return (m_LastStatusCode = StatusCode.OK)
    End Function

    Public Function SetResetPipeRetryCount(ByVal ResetPipeRetryCount As UInt32) As Boolean
        If Not IsConnected Then Throw New InvalidOperationException("Not Connected")
        m_LastStatusCode = FT_SetResetPipeRetryCount(m_Handle, ResetPipeRetryCount)
        Return (m_LastStatusCode = StatusCode.OK)
    End Function

    Public Function SetRTS(ByVal Enable As Boolean) As Boolean
        If Not IsConnected Then Throw New InvalidOperationException("Not Connected")
        m_LastStatusCode = FT_SetRts(m_Handle, Enable)
        Return (m_LastStatusCode = StatusCode.OK)
    End Function

    ''' <summary>
    ''' Both timeouts are set in one call, so changing one means passing the current value of the
    ''' other.
    ''' </summary>
    Public Function SetTimeouts(ByVal ReadTimeout As UInt32, ByVal WriteTimeout As UInt32) As Boolean
        If Not IsConnected Then Throw New InvalidOperationException("Not Connected")
        m_LastStatusCode = FT_SetTimeouts(m_Handle, ReadTimeout, WriteTimeout)
        Return (m_LastStatusCode = StatusCode.OK)
    End Function

    Public Function StopInTask() As Boolean
        If Not IsConnected Then Throw New InvalidOperationException("Not Connected")
        m_LastStatusCode = FT_StopInTask(m_Handle)
        Return (m_LastStatusCode = StatusCode.OK)
    End Function

#End Region

#Region " Event Monitor "

    ''' <remarks>This function is called in a separate thread.</remarks>
    Private Sub MonitorEvents()

        ' Each pass takes the event without waiting, so the loop keeps cycling without blocking
        ' until the flag is set.
        Dim BytesAvailable As UInt32
        Dim Status As StatusCode

        'default to not stopped
        m_IsTransitioning = False

        'main loop for thread
        Do While m_IsTransitioning = False

            ' A wait of zero returns immediately; because the event auto-resets, one signal leads
            ' to one queue check even if several notifications arrived.
            If m_MonitorHasData.WaitOne(0, False) Then

                SyncLock New Object
                    ' The locked object is created on each pass, so this lock excludes no other
                    ' thread.
                    Status = FT_GetQueueStatus(m_Handle, BytesAvailable)
                End SyncLock

                'does status indicate success
                'and is data available?
                If Status = StatusCode.OK AndAlso
                   BytesAvailable >= m_RxByteThreshold Then
                    'signal thread
                    OnDataReceived(BytesAvailable)
                End If

            End If

        Loop

    End Sub

    Private Sub OnDataReceived(ByVal RxBytes As UInt32)
        ' Raising with no subscribers does nothing; with subscribers the loop waits until every
        ' handler returns, so slow handlers delay the next check.
        RaiseEvent DataReceived(Me, RxBytes)
    End Sub

#End Region

#End Region

#Region " IDisposable Support "

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' A second Dispose, or one called with disposing False, does not call Disconnect, and
        ' m_IsDisposed ends True either way.
        If Not m_IsDisposed Then
            If disposing Then
                ' Dispose managed state (managed objects).
                Disconnect()
            End If
        End If
        m_IsDisposed = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        ' Nothing shown in this class overrides Finalize, so the call only affects a finalizer
        ' declared elsewhere.
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
