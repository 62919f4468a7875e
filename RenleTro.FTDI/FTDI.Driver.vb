Option Explicit On
Option Strict On

Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading

Partial Public Class FTDI
    '************************************************************************

#Region "Driver Types"

    '************************************************************************

    ' FT_STATUS
    Public Enum StatusCode As Integer
        ''' <summary>
        ''' The values follow the driver's FT_STATUS numbering, since every declared export returns
        ''' its status directly as this enum; renumbering would misreport driver results.
        ''' </summary>
        OK = 0
        INVALID_HANDLE = 1
        DEVICE_NOT_FOUND = 2
        DEVICE_NOT_OPENED = 3
        IO_ERROR = 4
        INSUFFICIENT_RESOURCES = 5
        INVALID_PARAMETER = 6
        INVALID_BAUD_RATE = 7
        DEVICE_NOT_OPENED_FOR_ERASE = 8
        DEVICE_NOT_OPENED_FOR_WRITE = 9
        FAILED_TO_WRITE_DEVICE = 10
        EEPROM_READ_FAILED = 11
        EEPROM_WRITE_FAILED = 12
        EEPROM_ERASE_FAILED = 13
        EEPROM_NOT_PRESENT = 14
        EEPROM_NOT_PROGRAMMED = 15
        INVALID_ARGS = 16
        NOT_SUPPORTED = 17
        OTHER_ERROR = 18
        DEVICE_LIST_NOT_READY = 19
        ''' <summary>
        ''' An alias with the same value 18 as OTHER_ERROR, so both names compare equal and
        ''' Enum.ToString on 18 may give either name.
        ''' </summary>
        OtherError = OTHER_ERROR
    End Enum

    ' Flags of FT_OpenEx
    Public Enum OpenProc As UInteger
        ''' <summary>
        ''' Passed as the flags argument of FT_OpenEx to say how its first argument is read; each
        ''' value is a single bit.
        ''' </summary>
        BY_SERIAL_NUMBER = 1
        BY_DESCRIPTION = 2
        BY_LOCATION = 4
    End Enum

    ''' <summary>
    ''' Plain word lengths passed as the WordLength byte of FT_SetDataCharacteristics.
    ''' </summary>
    Public Enum Data_Bits As Byte
        BITS_7 = 7
        BITS_8 = 8
    End Enum

    Public Enum Stop_Bits As Byte
        ''' <summary>
        ''' STOP_BITS_2 is 2, not 1, because these bytes go unchanged to FT_SetDataCharacteristics;
        ''' STOP_BIT_1 is an alias of 0.
        ''' </summary>
        STOP_BITS_1 = 0
        STOP_BITS_2 = 2
        STOP_BIT_1 = STOP_BITS_1
    End Enum

    Public Enum Parity As Byte
        ''' <summary>
        ''' Passed as the Parity byte of FT_SetDataCharacteristics; PARITY_NONE is an alias of NONE
        ''' with value 0.
        ''' </summary>
        NONE = 0
        ODD = 1
        EVEN = 2
        MARK = 3
        SPACE = 4
        PARITY_NONE = NONE
    End Enum

    Public Enum Flow_Control As UShort
        ''' <summary>
        ''' The UShort values go as the FlowControl argument of FT_SetFlowControl; each mode is one
        ''' bit from bit 8 up, and NONE is zero.
        ''' </summary>
        NONE = &H0
        RTS_CTS = &H100
        DTR_DSR = &H200
        XON_XOFF = &H400
    End Enum

    Public Enum BaudRates As UInteger
        ''' <summary>
        ''' FT_SetBaudRate takes any UInteger; this is the only named rate.
        ''' </summary>
        FT_BAUD_9600 = 9600
    End Enum

    ' FT_DEVICE
    Public Enum ChipType As UInteger
        ''' <summary>
        ''' Numbering of the driver's FT_DEVICE type, filled ByRef by FT_GetDeviceInfo and
        ''' FT_GetDeviceInfoDetail.
        ''' </summary>
        FT_BM = 0
        FT_AM = 1
        FT_100AX = 2
        FT_UNKNOWN = 3
        FT_2232C = 4
        FT_232R = 5
        FT_2232H = 6
        FT_4232H = 7
        FT_232H = 8
        FT_X_SERIES = 9
    End Enum

    ''' <summary>
    ''' Mask bit for FT_SetEventNotification that asks for the event when characters are received.
    ''' </summary>
    Public Const FT_EVENT_RXCHAR As UInteger = 1
    ''' <summary>
    ''' Purge masks for FT_Purge; Or-ing them gives 3, which clears both queues.
    ''' </summary>
    Public Const FT_PURGE_RX As UInteger = 1
    Public Const FT_PURGE_TX As UInteger = 2

    ' One node of the driver's device list
    Public Class DeviceInfo
        ''' <summary>
        ''' Flags, LocId and ftHandle hold what the driver reports through FT_GetDeviceInfoList and
        ''' are not interpreted here.
        ''' </summary>
        Public Flags As UInteger
        Public Type As ChipType
        Public ID As UInteger          ' VID in the high word, PID in the low word
        Public LocId As UInteger
        Public SerialNumber As String
        Public Description As String
        Public ftHandle As IntPtr
    End Class

#End Region

    '************************************************************************

#Region "Loading FTD2XX.DLL"

    '************************************************************************

    Private Delegate Function OpenExDelegate(ByVal location As UInteger, ByVal flags As OpenProc, ByRef ftHandle As IntPtr) As StatusCode
    ''' <summary>
    ''' A second delegate shape for the same FT_OpenEx export, because its first argument is a
    ''' number when opening BY_LOCATION and a string when opening BY_SERIAL_NUMBER.
    ''' </summary>
    Private Delegate Function OpenExSerialDelegate(ByVal serialnumber As String, ByVal flags As OpenProc, ByRef ftHandle As IntPtr) As StatusCode
    Private Delegate Function SetDataCharacteristicsDelegate(ByVal ftHandle As IntPtr, ByVal wordLength As Byte, ByVal stopBits As Byte, ByVal parity As Byte) As StatusCode
    Private Delegate Function SetFlowControlDelegate(ByVal ftHandle As IntPtr, ByVal flowControl As UShort, ByVal xon As Byte, ByVal xoff As Byte) As StatusCode
    Private Delegate Function SetBaudRateDelegate(ByVal ftHandle As IntPtr, ByVal baudRate As UInteger) As StatusCode
    Private Delegate Function CloseDelegate(ByVal ftHandle As IntPtr) As StatusCode
    Private Delegate Function CyclePortDelegate(ByVal ftHandle As IntPtr) As StatusCode
    Private Delegate Function EEUserAreaSizeDelegate(ByVal ftHandle As IntPtr, ByRef UASize As UInteger) As StatusCode
    ''' <summary>
    ''' The byte array is pinned for the call and the driver writes into it; dwDataLen gives the
    ''' buffer size and lpdwBytesRead the count it read.
    ''' </summary>
    Private Delegate Function EEUserAreaReadDelegate(ByVal ftHandle As IntPtr, ByVal pucData() As Byte, ByVal dwDataLen As Integer, ByRef lpdwBytesRead As UInteger) As StatusCode

    ''' <summary>
    ''' Declare Ansi passes the strings as ANSI, which GetProcAddress needs for export names;
    ''' loading by hand makes a missing driver show up as zero pointers rather than an exception.
    ''' </summary>
    Private Declare Ansi Function LoadLibrary Lib "kernel32.dll" (ByVal lpFileName As String) As IntPtr
    Private Declare Ansi Function GetProcAddress Lib "kernel32.dll" (ByVal hModule As IntPtr, ByVal lpProcName As String) As IntPtr

    ' Without the driver every function returns OtherError
    Shared Sub New()
        ' Created first, so it exists even when loading the driver fails below.
        mLockObject = New Object
        Try
            ' LoadLibrary returns zero when the DLL cannot be found or loaded; the Catch also
            ' leaves zero, so the lookups below are skipped either way.
            hFTD2XXDLL = LoadLibrary("FTD2XX.DLL")
        Catch ex As Exception
            hFTD2XXDLL = IntPtr.Zero
        End Try
        If hFTD2XXDLL <> IntPtr.Zero Then
            ' GetProcAddress returns zero for an export the DLL lacks, so each pointer can be zero
            ' independently of the others.
            pFT_Close = GetProcAddress(hFTD2XXDLL, "FT_Close")
            pFT_CyclePort = GetProcAddress(hFTD2XXDLL, "FT_CyclePort")
            pFT_EE_UARead = GetProcAddress(hFTD2XXDLL, "FT_EE_UARead")
            pFT_EE_UASize = GetProcAddress(hFTD2XXDLL, "FT_EE_UASize")
            pFT_OpenEx = GetProcAddress(hFTD2XXDLL, "FT_OpenEx")
            pFT_SetBaudRate = GetProcAddress(hFTD2XXDLL, "FT_SetBaudRate")
            pFT_SetDataCharacteristics = GetProcAddress(hFTD2XXDLL, "FT_SetDataCharacteristics")
            pFT_SetFlowControl = GetProcAddress(hFTD2XXDLL, "FT_SetFlowControl")
        End If
    End Sub

#End Region

    '************************************************************************

#Region "FTD2XX.DLL Functions"

    '************************************************************************

    Friend Declare Function FT_Rescan Lib "FTD2XX.dll" () As StatusCode
    ''' <summary>
    ''' These Declare functions bind to FTD2XX.dll by name on first call, apart from the handle
    ''' loaded above; without the DLL a call throws DllNotFoundException instead of returning a
    ''' status.
    ''' </summary>
    Friend Declare Function FT_SetVIDPID Lib "FTD2XX.dll" (ByVal VID As UInteger, ByVal PID As UInteger) As StatusCode
    ''' <summary>
    ''' Bound under its driver name FT_CreateDeviceInfoList: besides returning the count it builds
    ''' the list that FT_GetDeviceInfoDetail reads by index, so it has to run before
    ''' FT_GetDeviceInfoList.
    ''' </summary>
    Friend Declare Function FT_GetNumberAttachedDevices Lib "FTD2XX.dll" Alias "FT_CreateDeviceInfoList" (ByRef NumDevs As UInteger) As StatusCode
    Friend Declare Function FT_GetQueueStatus Lib "FTD2XX.dll" (ByVal ftHandle As IntPtr, ByRef RxBytes As UInteger) As StatusCode
    Friend Declare Function FT_Purge Lib "FTD2XX.dll" (ByVal ftHandle As IntPtr, ByVal Mask As UInteger) As StatusCode
    Friend Declare Function FT_SetBaudRate Lib "FTD2XX.dll" (ByVal ftHandle As IntPtr, ByVal BaudRate As UInteger) As StatusCode
    Friend Declare Function FT_SetDataCharacteristics Lib "FTD2XX.dll" (ByVal ftHandle As IntPtr, ByVal WordLength As Byte, ByVal StopBits As Byte, ByVal Parity As Byte) As StatusCode
    Friend Declare Function FT_SetFlowControl Lib "FTD2XX.dll" (ByVal ftHandle As IntPtr, ByVal FlowControl As UShort, ByVal Xon As Byte, ByVal Xoff As Byte) As StatusCode
    ''' <summary>
    ''' BytesToWrite is taken as given, so it must not exceed Buffer.Length.
    ''' </summary>
    Friend Declare Function FT_Write Lib "FTD2XX.dll" (ByVal ftHandle As IntPtr, ByVal Buffer() As Byte, ByVal BytesToWrite As Integer, ByRef BytesWritten As UInteger) As StatusCode
    ''' <summary>
    ''' Out makes the marshaller copy the driver's bytes back into Buffer; BytesReturned can be less
    ''' than BytesToRead.
    ''' </summary>
    Friend Declare Function FT_Read Lib "FTD2XX.dll" (ByVal ftHandle As IntPtr, <[Out]()> ByVal Buffer() As Byte, ByVal BytesToRead As UInteger, ByRef BytesReturned As UInteger) As StatusCode
    Friend Declare Function FT_SetTimeouts Lib "FTD2XX.dll" (ByVal ftHandle As IntPtr, ByVal ReadTimeout As UInteger, ByVal WriteTimeout As UInteger) As StatusCode
    Friend Declare Function FT_GetDriverVersion Lib "FTD2XX.dll" (ByVal ftHandle As IntPtr, ByRef DriverVersion As UInteger) As StatusCode
    Friend Declare Function FT_GetLatencyTimer Lib "FTD2XX.dll" (ByVal ftHandle As IntPtr, ByRef Latency As Byte) As StatusCode
    Friend Declare Function FT_SetLatencyTimer Lib "FTD2XX.dll" (ByVal ftHandle As IntPtr, ByVal Latency As Byte) As StatusCode
    Friend Declare Function FT_GetBitMode Lib "FTD2XX.dll" (ByVal ftHandle As IntPtr, ByRef BitMode As Byte) As StatusCode
    Friend Declare Function FT_ResetDevice Lib "FTD2XX.dll" (ByVal ftHandle As IntPtr) As StatusCode
    Friend Declare Function FT_ResetPort Lib "FTD2XX.dll" (ByVal ftHandle As IntPtr) As StatusCode
    Friend Declare Function FT_RestartInTask Lib "FTD2XX.dll" (ByVal ftHandle As IntPtr) As StatusCode
    Friend Declare Function FT_StopInTask Lib "FTD2XX.dll" (ByVal ftHandle As IntPtr) As StatusCode
    Friend Declare Function FT_SetDeadmanTimeout Lib "FTD2XX.dll" (ByVal ftHandle As IntPtr, ByVal DeadmanTimeout As UInteger) As StatusCode
    Friend Declare Function FT_SetResetPipeRetryCount Lib "FTD2XX.dll" (ByVal ftHandle As IntPtr, ByVal Count As UInteger) As StatusCode
    Friend Declare Function FT_EE_UAWrite Lib "FTD2XX.dll" (ByVal ftHandle As IntPtr, ByVal pucData() As Byte, ByVal DataLen As Integer) As StatusCode

    ''' <summary>
    ''' Declare without Ansi or Unicode uses ANSI marshalling, so the StringBuilders receive
    ''' single-byte strings, and their capacity sets the buffer size handed to the driver.
    ''' </summary>
    Private Declare Function FT_GetDeviceInfoDetail Lib "FTD2XX.dll" (ByVal Index As UInteger, ByRef Flags As UInteger, ByRef Type As ChipType, ByRef ID As UInteger, ByRef LocId As UInteger, ByVal SerialNumber As StringBuilder, ByVal Description As StringBuilder, ByRef ftHandle As IntPtr) As StatusCode
    ''' <summary>
    ''' Dummy fills the last pointer argument; every wrapper below passes IntPtr.Zero.
    ''' </summary>
    Private Declare Function FT_GetDeviceInfo Lib "FTD2XX.dll" (ByVal ftHandle As IntPtr, ByRef Type As ChipType, ByRef ID As UInteger, ByVal SerialNumber As StringBuilder, ByVal Description As StringBuilder, ByVal Dummy As IntPtr) As StatusCode
    Private Declare Function FT_GetComPortNumber Lib "FTD2XX.dll" (ByVal ftHandle As IntPtr, ByRef ComPortNumber As Integer) As StatusCode
    Private Declare Function FT_GetStatus Lib "FTD2XX.dll" (ByVal ftHandle As IntPtr, ByRef RxBytes As UInteger, ByRef TxBytes As UInteger, ByRef EventStatus As UInteger) As StatusCode
    Private Declare Function FT_GetModemStatus Lib "FTD2XX.dll" (ByVal ftHandle As IntPtr, ByRef ModemStatus As UInteger) As StatusCode
    Private Declare Function FT_SetEventNotification Lib "FTD2XX.dll" (ByVal ftHandle As IntPtr, ByVal Mask As UInteger, ByVal Param As IntPtr) As StatusCode
    Private Declare Function FT_SetUSBParameters Lib "FTD2XX.dll" (ByVal ftHandle As IntPtr, ByVal InTransferSize As UInteger, ByVal OutTransferSize As UInteger) As StatusCode
    Private Declare Function FT_SetDtr Lib "FTD2XX.dll" (ByVal ftHandle As IntPtr) As StatusCode
    Private Declare Function FT_ClrDtr Lib "FTD2XX.dll" (ByVal ftHandle As IntPtr) As StatusCode
    Private Declare Function FT_SetRts Lib "FTD2XX.dll" (ByVal ftHandle As IntPtr) As StatusCode
    Private Declare Function FT_ClrRts Lib "FTD2XX.dll" (ByVal ftHandle As IntPtr) As StatusCode

    ' The driver's calls in the form FTDIUSBPort uses

    Friend Shared Function FT_GetDeviceInfoList(ByVal DeviceList() As DeviceInfo) As StatusCode
        ' Starts at OK, so an empty array returns OK without calling the driver.
        Dim ftStatus As StatusCode = StatusCode.OK
        ' Array index i reads node i of the driver's list, so the array length should match the
        ' count from FT_GetNumberAttachedDevices.
        For Index As Integer = 0 To DeviceList.Length - 1
            Dim Device As New DeviceInfo
            Dim Serial As New StringBuilder(16), Description As New StringBuilder(64)
            ftStatus = FT_GetDeviceInfoDetail(CUInt(Index), Device.Flags, Device.Type, Device.ID, Device.LocId, Serial, Description, Device.ftHandle)
            ' The loop stops at the first failure and returns that status; with 3 entries and a
            ' failure at index 1, only entry 0 is set and entries 1 and 2 keep what the caller put
            ' there.
            If ftStatus <> StatusCode.OK Then Exit For
            Device.SerialNumber = Serial.ToString()
            Device.Description = Description.ToString()
            DeviceList(Index) = Device
        Next
        Return ftStatus
    End Function

    Friend Shared Function FT_GetCOMPort(ByVal ftHandle As IntPtr, ByRef COMPort As String) As StatusCode
        ' Starts at -1, so a port number the driver does not set, or reports as -1, gives COMPort
        ' Nothing, while 3 gives "COM3"; COMPort is set even when the status is not OK.
        Dim PortNumber As Integer = -1
        Dim ftStatus As StatusCode = FT_GetComPortNumber(ftHandle, PortNumber)
        COMPort = If(PortNumber < 0, Nothing, "COM" & PortNumber)
        Return ftStatus
    End Function

    Friend Shared Function FT_GetDescription(ByVal ftHandle As IntPtr, ByRef Description As String) As StatusCode
        ' FT_GetDeviceInfo fills type, ID, serial and description in one call; this wrapper keeps
        ' only the description and sets it whatever the status.
        Dim Type As ChipType, ID As UInteger
        Dim Serial As New StringBuilder(16), Desc As New StringBuilder(64)
        Dim ftStatus As StatusCode = FT_GetDeviceInfo(ftHandle, Type, ID, Serial, Desc, IntPtr.Zero)
        Description = Desc.ToString()
        Return ftStatus
    End Function

    Friend Shared Function FT_GetSerialNumber(ByVal ftHandle As IntPtr, ByRef SerialNumber As String) As StatusCode
        ' Same call as FT_GetDescription, keeping the serial number instead.
        Dim Type As ChipType, ID As UInteger
        Dim Serial As New StringBuilder(16), Desc As New StringBuilder(64)
        Dim ftStatus As StatusCode = FT_GetDeviceInfo(ftHandle, Type, ID, Serial, Desc, IntPtr.Zero)
        SerialNumber = Serial.ToString()
        Return ftStatus
    End Function

    ''' <summary>
    ''' DeviceID is filled ByRef with VID in the high word and PID in the low word, so
    ''' &amp;H12345678 means VID &amp;H1234 and PID &amp;H5678; the StringBuilders are scratch
    ''' buffers the driver writes into.
    ''' </summary>
    Friend Shared Function FT_GetDeviceID(ByVal ftHandle As IntPtr, ByRef DeviceID As UInteger) As StatusCode
        Dim Type As ChipType
        Return FT_GetDeviceInfo(ftHandle, Type, DeviceID, New StringBuilder(16), New StringBuilder(64), IntPtr.Zero)
    End Function

    Friend Shared Function FT_GetDeviceType(ByVal ftHandle As IntPtr, ByRef DeviceType As ChipType) As StatusCode
        Dim ID As UInteger
        Return FT_GetDeviceInfo(ftHandle, DeviceType, ID, New StringBuilder(16), New StringBuilder(64), IntPtr.Zero)
    End Function

    ''' <summary>
    ''' Overload resolution picks the private four-argument declaration by its parameter count;
    ''' RxBytes and EventStatus are discarded and only TxBytes is returned.
    ''' </summary>
    Friend Shared Function FT_GetStatus(ByVal ftHandle As IntPtr, ByRef TxBytes As UInteger) As StatusCode
        Dim RxBytes, EventStatus As UInteger
        Return FT_GetStatus(ftHandle, RxBytes, TxBytes, EventStatus)
    End Function

    Friend Shared Function FT_GetEventStatus(ByVal ftHandle As IntPtr, ByRef EventStatus As UInteger) As StatusCode
        ' Same four-argument call, keeping only EventStatus.
        Dim RxBytes, TxBytes As UInteger
        Return FT_GetStatus(ftHandle, RxBytes, TxBytes, EventStatus)
    End Function

    ' The modem status is the low byte of the driver's value, the line status the next one
    Friend Shared Function FT_GetModemStatus(ByVal ftHandle As IntPtr, ByRef ModemStatus As Byte) As StatusCode
        Dim Status As UInteger
        ' The ByRef UInteger argument selects the private declaration over this Byte overload.
        Dim ftStatus As StatusCode = FT_GetModemStatus(ftHandle, Status)
        ' For a driver value &H6030 the modem status is &H30; the mask keeps CByte from
        ' overflowing on the higher bytes.
        ModemStatus = CByte(Status And &HFFUI)
        Return ftStatus
    End Function

    Friend Shared Function FT_GetLineStatus(ByVal ftHandle As IntPtr, ByRef LineStatus As Byte) As StatusCode
        Dim Status As UInteger
        Dim ftStatus As StatusCode = FT_GetModemStatus(ftHandle, Status)
        ' Shifting by 8 and then masking turns &H6030 into line status &H60.
        LineStatus = CByte((Status >> 8) And &HFFUI)
        Return ftStatus
    End Function

    Friend Shared Function FT_SetDtr(ByVal ftHandle As IntPtr, ByVal Enable As Boolean) As StatusCode
        ' This Boolean overload is told apart from the one-argument private FT_SetDtr by its
        ' parameter count; True raises DTR and False clears it.
        Return If(Enable, FT_SetDtr(ftHandle), FT_ClrDtr(ftHandle))
    End Function

    Friend Shared Function FT_SetRts(ByVal ftHandle As IntPtr, ByVal Enable As Boolean) As StatusCode
        ' Same pattern as FT_SetDtr, for RTS.
        Return If(Enable, FT_SetRts(ftHandle), FT_ClrRts(ftHandle))
    End Function

    Friend Shared Function FT_SetUSBParameters(ByVal ftHandle As IntPtr, ByVal TransferSize As UInteger) As StatusCode
        ' One size is used for both the IN and OUT transfer sizes.
        Return FT_SetUSBParameters(ftHandle, TransferSize, TransferSize)
    End Function

    ' Timers that set the notification events, by device handle
    Private Shared mEventTimers As New Dictionary(Of IntPtr, Timer)

    ''' <summary>
    ''' The driver signals the event when characters arrive. Mono cannot hand a .NET event to native
    ''' code, so the event is also set every 20 ms and the waiting side then checks the queue.
    ''' </summary>
    Friend Shared Function FT_SetEventNotification(ByVal ftHandle As IntPtr, ByVal Mask As UInteger, ByVal NotifyEvent As AutoResetEvent) As StatusCode
        ' The raw wait handle goes to the driver, so NotifyEvent must stay alive while
        ' notification is set; the status of this call is returned whatever the timer step does.
        Dim ftStatus As StatusCode = FT_SetEventNotification(ftHandle, Mask, NotifyEvent.SafeWaitHandle.DangerousGetHandle())
        ' The dictionary is shared by all ports, so the lookup and the replacement happen under
        ' one lock.
        SyncLock mEventTimers
            ' A second call for the same handle disposes the old timer first, so one timer at most
            ' sets a port's event.
            If mEventTimers.ContainsKey(ftHandle) Then mEventTimers(ftHandle).Dispose()
            ' The timer first fires after 20 ms and then every 20 ms, so a waiter wakes at least
            ' that often even when the driver never signals.
            mEventTimers(ftHandle) = New Timer(Sub() NotifyEvent.Set(), Nothing, 20, 20)
        End SyncLock
        Return ftStatus
    End Function

#End Region

End Class
