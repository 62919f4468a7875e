' Wraps a native FTDI driver library in shared functions that open a device by location or serial
' number, read its chip ID, close or cycle its port, and read its EEPROM user area. Each function
' takes the shared lock, checks that the library handle and the function pointers it needs are
' nonzero, turns those pointers into delegates, and calls them. The handle from an open call is
' passed to the other functions, and Close and CyclePort set it to zero through ByRef once a close
' succeeds. Every function starts from OtherError and returns it when a guard stops it before any
' native call.
Option Explicit On
Option Infer Off
Option Compare Binary
Option Strict On

Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.ComponentModel
Imports System.Windows.Forms
Imports System


Partial Public Class FTDI
    '************************************************************************

#Region "Private Variables"

    '************************************************************************

    ' Used to ensure thread-safety of the class
    Protected Shared mLockObject As Object

    ' Used to retrieve the handle to the FTD2XX.DLL
    Protected Shared hFTD2XXDLL As IntPtr

    ' Function Pointers to each function in the FTD2XX.DLL
    Protected Shared ReadOnly pFT_Close As IntPtr
    ''' <summary>
    ''' These pointers are ReadOnly Shared, so only a shared constructor or initializer can assign
    ''' them; a zero value marks a function that the code below refuses to call.
    ''' </summary>
    Protected Shared ReadOnly pFT_CyclePort As IntPtr
    Protected Shared ReadOnly pFT_EE_UARead As IntPtr
    Protected Shared ReadOnly pFT_EE_UASize As IntPtr
    Protected Shared ReadOnly pFT_OpenEx As IntPtr
    Protected Shared ReadOnly pFT_SetBaudRate As IntPtr
    Protected Shared ReadOnly pFT_SetDataCharacteristics As IntPtr
    Protected Shared ReadOnly pFT_SetFlowControl As IntPtr

#End Region

    '************************************************************************

#Region "Support Functions"

    '************************************************************************

    <DllImport("FTChipID.dll")> Private Shared Function FTID_GetChipIDFromHandle(ByVal hndl As IntPtr, ByRef ID As UInteger) As StatusCode
    End Function

#End Region

    '************************************************************************

#Region "Open and Close"

    '************************************************************************

    Public Shared Function OpenByLocation(ByVal location As UInteger, ByRef ftHandle As IntPtr) As StatusCode
        ' This stays the result when the library handle is zero or a needed pointer is missing.
        Dim ftStatus As StatusCode = StatusCode.OtherError

        ' One shared lock serialises every call in the class, so two threads never drive the
        ' driver at the same time.
        SyncLock mLockObject
            If hFTD2XXDLL <> IntPtr.Zero Then
                ' Opening needs all four pointers. If any setup function is missing, the device is
                ' not opened at all, so a handle is never returned without the default settings
                ' being tried.
                If pFT_OpenEx <> IntPtr.Zero And pFT_SetDataCharacteristics <> IntPtr.Zero And pFT_SetFlowControl <> IntPtr.Zero And pFT_SetBaudRate <> IntPtr.Zero Then

                    ' Delegates are built on each call from the raw pointers. The delegate type
                    ' fixes the native signature, so it must match the exported function exactly.
                    Dim ftOpenEx As OpenExDelegate = CType(Marshal.GetDelegateForFunctionPointer(pFT_OpenEx, GetType(OpenExDelegate)), OpenExDelegate)
                    Dim ftSetDataCharacteristics As SetDataCharacteristicsDelegate = CType(Marshal.GetDelegateForFunctionPointer(pFT_SetDataCharacteristics, GetType(SetDataCharacteristicsDelegate)), SetDataCharacteristicsDelegate)
                    Dim ftSetFlowControl As SetFlowControlDelegate = CType(Marshal.GetDelegateForFunctionPointer(pFT_SetFlowControl, GetType(SetFlowControlDelegate)), SetFlowControlDelegate)
                    Dim ftSetBaudRate As SetBaudRateDelegate = CType(Marshal.GetDelegateForFunctionPointer(pFT_SetBaudRate, GetType(SetBaudRateDelegate)), SetBaudRateDelegate)
                    ' The handle is reset to zero before opening, so if the open fails without
                    ' writing it, the check below sees zero and skips setup.
                    ftHandle = New IntPtr
                    ' The OpenProc flag tells the native function how to read its first argument.
                    ' Here it is the numeric location; OpenBySerialNumber passes a string to the
                    ' same pointer.
                    ftStatus = ftOpenEx(location, OpenProc.BY_LOCATION, ftHandle)
                    If ftHandle <> IntPtr.Zero Then
                        ' Initialise the device and set up all the default driver settings.
                        ' Each setup call overwrites ftStatus, so the caller sees only the
                        ' baud-rate status. An earlier failure is lost when the last call
                        ' succeeds.
                        ftStatus = ftSetDataCharacteristics(ftHandle, Data_Bits.BITS_8, Stop_Bits.STOP_BITS_1, Parity.NONE)

                        ' The XON and XOFF characters, which the driver uses only in XON/XOFF
                        ' mode. With flow control disabled they are zero.
                        ftStatus = ftSetFlowControl(ftHandle, Flow_Control.NONE, 0, 0)

                        ' Every device opened here starts at 9600 baud, 8 data bits, one stop bit
                        ' and no parity. A caller needing other settings must change them after
                        ' opening.
                        ftStatus = ftSetBaudRate(ftHandle, BaudRates.FT_BAUD_9600)
                    End If

                    ' Returning from inside SyncLock still releases the lock.
                    Return ftStatus
                Else
                    ' Each missing pointer gets its own message box, so one call can show up to
                    ' four boxes before falling through to return OtherError.
                    If pFT_OpenEx = IntPtr.Zero Then
                        MessageBox.Show(My.Resources.FT_AppendString(1803))
                    End If

                    If pFT_SetDataCharacteristics = IntPtr.Zero Then
                        MessageBox.Show(My.Resources.FT_AppendString(1872))
                    End If

                    If pFT_SetFlowControl = IntPtr.Zero Then
                        MessageBox.Show(My.Resources.FT_AppendString(1973))
                    End If

                    If pFT_SetBaudRate = IntPtr.Zero Then
                        MessageBox.Show(My.Resources.FT_AppendString(2058))
                    End If
                End If
            End If
        End SyncLock

        ' Reached only when the library handle is zero or a pointer is missing, so the value is
        ' OtherError.
        Return ftStatus
    End Function
    ''' <summary>
    ''' Follows the same open-then-configure sequence as OpenByLocation, but identifies the device
    ''' by its serial number string.
    ''' </summary>
    Public Shared Function OpenBySerialNumber(ByVal serialnumber As String, ByRef ftHandle As IntPtr) As StatusCode
        Dim ftStatus As StatusCode = StatusCode.OtherError

        SyncLock mLockObject
            If hFTD2XXDLL <> IntPtr.Zero Then
                If pFT_OpenEx <> IntPtr.Zero And pFT_SetDataCharacteristics <> IntPtr.Zero And pFT_SetFlowControl <> IntPtr.Zero And pFT_SetBaudRate <> IntPtr.Zero Then
                    ' The same pointer is viewed through a delegate whose first parameter is a
                    ' string, marshalled as that delegate declares.
                    Dim ftOpenEx As OpenExSerialDelegate = CType(Marshal.GetDelegateForFunctionPointer(pFT_OpenEx, GetType(OpenExSerialDelegate)), OpenExSerialDelegate)
                    Dim ftSetDataCharacteristics As SetDataCharacteristicsDelegate = CType(Marshal.GetDelegateForFunctionPointer(pFT_SetDataCharacteristics, GetType(SetDataCharacteristicsDelegate)), SetDataCharacteristicsDelegate)
                    Dim ftSetFlowControl As SetFlowControlDelegate = CType(Marshal.GetDelegateForFunctionPointer(pFT_SetFlowControl, GetType(SetFlowControlDelegate)), SetFlowControlDelegate)
                    Dim ftSetBaudRate As SetBaudRateDelegate = CType(Marshal.GetDelegateForFunctionPointer(pFT_SetBaudRate, GetType(SetBaudRateDelegate)), SetBaudRateDelegate)
                    ftHandle = New IntPtr
                    ftStatus = ftOpenEx(serialnumber, OpenProc.BY_SERIAL_NUMBER, ftHandle)
                    If ftHandle <> IntPtr.Zero Then
                        ' Initialise the device and set up all the default driver settings.
                        ftStatus = ftSetDataCharacteristics(ftHandle, Data_Bits.BITS_8, Stop_Bits.STOP_BITS_1, Parity.NONE)
                        ' As in OpenByLocation, only the status of the last setup call reaches the
                        ' caller.
                        ftStatus = ftSetFlowControl(ftHandle, Flow_Control.NONE, 0, 0)
                        ftStatus = ftSetBaudRate(ftHandle, BaudRates.FT_BAUD_9600)
                    End If
                    Return ftStatus
                Else
                    If pFT_OpenEx = IntPtr.Zero Then
                        MessageBox.Show(My.Resources.FT_AppendString(1803))
                    End If

                    If pFT_SetDataCharacteristics = IntPtr.Zero Then
                        MessageBox.Show(My.Resources.FT_AppendString(1872))
                    End If

                    If pFT_SetFlowControl = IntPtr.Zero Then
                        MessageBox.Show(My.Resources.FT_AppendString(1973))
                    End If

                    If pFT_SetBaudRate = IntPtr.Zero Then
                        MessageBox.Show(My.Resources.FT_AppendString(2058))
                    End If
                End If
            End If
        End SyncLock

        Return ftStatus
    End Function
    ' Reads the chipID of an opened device
    Public Shared Function GetChipID(ByVal ftHandle As IntPtr, ByRef ChipID As UInt32) As StatusCode
        ' Unlike the other functions, this one needs neither the library handle nor a function
        ' pointer. It calls a DllImport function, which the runtime resolves on first use; a
        ' missing library throws an exception rather than returning a status.
        Dim ftStatus As StatusCode = StatusCode.OtherError

        SyncLock mLockObject
            ' A zero handle skips the call, leaving ChipID unchanged and returning OtherError.
            If ftHandle <> IntPtr.Zero Then
                ftStatus = FTID_GetChipIDFromHandle(ftHandle, ChipID)
            End If
        End SyncLock

        Return ftStatus
    End Function

    ''' <summary>
    ''' The handle is ByRef so it can be zeroed in the caller's variable. On failure it keeps its
    ''' value, so the caller can still retry or inspect it.
    ''' </summary>
    Public Shared Function Close(ByRef ftHandle As IntPtr) As StatusCode
        Dim ftStatus As StatusCode = StatusCode.OtherError

        SyncLock mLockObject
            If hFTD2XXDLL <> IntPtr.Zero Then
                If pFT_Close <> IntPtr.Zero Then
                    Dim ftClose As CloseDelegate = CType(Marshal.GetDelegateForFunctionPointer(pFT_Close, GetType(CloseDelegate)), CloseDelegate)
                    ftStatus = ftClose(ftHandle)
                    ' Only a confirmed close clears the handle, so a zero handle after this call
                    ' means the device was closed.
                    If (ftStatus = StatusCode.OK) Then
                        ftHandle = IntPtr.Zero
                    End If
                    Return ftStatus
                Else
                    If pFT_Close = IntPtr.Zero Then
                        MessageBox.Show(My.Resources.FT_AppendString(2202))
                    End If
                End If
            End If
        End SyncLock

        Return ftStatus
    End Function

#End Region

    '************************************************************************

#Region "CyclePort"

    '************************************************************************

    Public Shared Function CyclePort(ByRef ftHandle As IntPtr) As StatusCode
        ' Cycles the port, then closes the handle, so the caller must open the device again
        ' afterwards.
        Dim ftStatus As StatusCode = StatusCode.OtherError

        SyncLock mLockObject
            If hFTD2XXDLL <> IntPtr.Zero Then
                ' Both pointers are checked up front, because the close step must be available
                ' before the port is cycled.
                If pFT_CyclePort <> IntPtr.Zero And pFT_Close <> IntPtr.Zero Then
                    Dim ftCyclePort As CyclePortDelegate = CType(Marshal.GetDelegateForFunctionPointer(pFT_CyclePort, GetType(CyclePortDelegate)), CyclePortDelegate)
                    Dim ftClose As CloseDelegate = CType(Marshal.GetDelegateForFunctionPointer(pFT_Close, GetType(CloseDelegate)), CloseDelegate)
                    ' A zero handle makes no native call and returns OtherError.
                    If ftHandle <> IntPtr.Zero Then
                        ftStatus = ftCyclePort(ftHandle)
                        ' If cycling fails, the handle is neither closed nor zeroed, and the
                        ' caller gets the cycle status.
                        If (ftStatus <> StatusCode.OK) Then
                            Return ftStatus
                        End If
                        ' The close status becomes the result. The handle is zeroed only when this
                        ' close succeeds.
                        ftStatus = ftClose(ftHandle)
                        If (ftStatus = StatusCode.OK) Then
                            ftHandle = IntPtr.Zero
                        End If
                    End If
                    Return ftStatus
                Else
                    If pFT_CyclePort = IntPtr.Zero Then
                        MessageBox.Show(My.Resources.FT_AppendString(2269))
                    End If
                    If pFT_Close = IntPtr.Zero Then
                        MessageBox.Show(My.Resources.FT_AppendString(2202))
                    End If
                End If
            End If
        End SyncLock

        Return ftStatus
    End Function

#End Region

    '************************************************************************

#Region "EEROM Read and Write"

    '************************************************************************

    Public Shared Function EEReadUserArea(ByVal ftHandle As IntPtr, ByVal UserAreaDataBuffer() As Byte, ByRef numBytesRead As UInteger) As StatusCode
        ' Holds the user-area size queried before reading; the caller never sees it.
        Dim ftStatus As StatusCode = StatusCode.OtherError
        Dim ftnumBytes As UInt32

        ' The buffer is filled in place. A Nothing buffer throws at its Length check instead of
        ' returning a status.
        SyncLock mLockObject
            If hFTD2XXDLL <> IntPtr.Zero Then
                If pFT_EE_UASize <> IntPtr.Zero And pFT_EE_UARead <> IntPtr.Zero Then
                    Dim ftEE_UASize As EEUserAreaSizeDelegate = CType(Marshal.GetDelegateForFunctionPointer(pFT_EE_UASize, GetType(EEUserAreaSizeDelegate)), EEUserAreaSizeDelegate)
                    Dim ftEE_UARead As EEUserAreaReadDelegate = CType(Marshal.GetDelegateForFunctionPointer(pFT_EE_UARead, GetType(EEUserAreaReadDelegate)), EEUserAreaReadDelegate)
                    If ftHandle <> IntPtr.Zero Then
                        ftnumBytes = 0
                        ' The size is queried first so an undersized buffer is never handed to the
                        ' read.
                        ftStatus = ftEE_UASize(ftHandle, ftnumBytes)
                        ' Example: if the user area is 64 bytes and the buffer holds 32, the read
                        ' is skipped and the size query's status is returned, with numBytesRead
                        ' unchanged. A 100-byte buffer passes.
                        If UserAreaDataBuffer.Length >= ftnumBytes Then
                            ' The whole buffer length is passed as the capacity, not the user-area
                            ' size. With a 100-byte buffer the driver is told 100, and
                            ' numBytesRead reports what it actually read.
                            ftStatus = ftEE_UARead(ftHandle, UserAreaDataBuffer, UserAreaDataBuffer.Length, numBytesRead)
                        End If
                    End If
                    ' The result is the read status when the read ran, and otherwise the size
                    ' status or OtherError.
                    Return ftStatus
                Else
                    If pFT_EE_UASize = IntPtr.Zero Then
                        MessageBox.Show(My.Resources.FT_AppendString(2344))
                    End If
                    If pFT_EE_UARead = IntPtr.Zero Then
                        MessageBox.Show(My.Resources.FT_AppendString(2419))
                    End If
                End If
            End If
        End SyncLock

        Return ftStatus
    End Function

    ''' <summary>
    ''' Exposes the same size query that EEReadUserArea uses, so a caller can size its buffer before
    ''' reading.
    ''' </summary>
    Public Shared Function EEUserAreaSize(ByVal ftHandle As IntPtr, ByRef UASize As UInteger) As StatusCode
        Dim ftStatus As StatusCode = StatusCode.OtherError

        SyncLock mLockObject
            If hFTD2XXDLL <> IntPtr.Zero Then
                If pFT_EE_UASize <> IntPtr.Zero Then
                    Dim ftEE_UASize As EEUserAreaSizeDelegate = CType(Marshal.GetDelegateForFunctionPointer(pFT_EE_UASize, GetType(EEUserAreaSizeDelegate)), EEUserAreaSizeDelegate)
                    ' A zero handle leaves UASize unchanged and returns OtherError.
                    If ftHandle <> IntPtr.Zero Then

                        ftStatus = ftEE_UASize(ftHandle, UASize)
                    End If
                    Return ftStatus
                Else
                    If pFT_EE_UASize = IntPtr.Zero Then
                        MessageBox.Show(My.Resources.FT_AppendString(2344))
                    End If
                End If
            End If
        End SyncLock

        Return ftStatus
    End Function

#End Region

End Class
