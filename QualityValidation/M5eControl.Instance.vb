Imports System.Threading
Imports RenleTro.FTDI
Imports RenleTro.RFID.ThingMagic
Imports RenleTro.Logger

Namespace QualityValidation
Partial Public Class M5eControl

    Private Shared mInstance As M5eControl
    Private Shared ReadOnly mInstanceLock As New Object

    ''' <summary>
    ''' The program's one reader control, made on first use.
    ''' </summary>
    Public Shared ReadOnly Property Instance() As M5eControl
        Get
            SyncLock mInstanceLock
                If mInstance Is Nothing Then mInstance = New M5eControl()
                Return mInstance
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Stops the reader and releases the shared instance; the next Instance is a new control.
    ''' </summary>
    Public Sub ClearInstance()
        Disconnect(True)
    End Sub

    ''' <summary>
    ''' The COM port or USB serial number the reader is reached through.
    ''' </summary>
    Public ReadOnly Property PortName() As String
        Get
            Return If(String.IsNullOrEmpty(mSerialNumber), mComPort, mSerialNumber)
        End Get
    End Property

    ''' <summary>
    ''' Uses CurrentReader: the serial number of an attached FTDI USB reader, or else a COM port.
    ''' </summary>
    Public Sub ApplyConfiguration(ByVal CurrentReader As String)
        Dim Devices As List(Of FTDI.DeviceInfo) = Nothing
        Try
            FTDIUSBPort.GetDeviceList(Devices)
        Catch ex As Exception
            LogMessage(LogLevel.Warn, "No FTDI driver: {0}", ex.Message)
        End Try
        If Devices IsNot Nothing AndAlso Devices.Exists(Function(Device) Device.SerialNumber = CurrentReader) Then
            SerialNumber = CurrentReader
        Else
            ComPort = CurrentReader
        End If
    End Sub

    ''' <summary>
    ''' The read power in dBm, sent to the reader when the next read starts.
    ''' </summary>
    Public Sub SetReadPower(ByVal Power_dBm As Double)
        TxPower = Power_dBm
    End Sub

    Public ReadOnly Property ReaderInfo() As ReaderInformation
        Get
            Return mMercuryComm.ReaderInfo
        End Get
    End Property

    ''' <summary>
    ''' Starts the worker, which connects to the reader and keeps it connected.
    ''' </summary>
    Public Function Connect() As Boolean
        Start()
        Return True
    End Function

    ''' <summary>
    ''' Ends the worker and waits until it has disconnected the reader. Release also releases the
    ''' shared instance.
    ''' </summary>
    Public Function Disconnect(ByVal Release As Boolean) As Boolean
        Disconnect = [Stop](Timeout.Infinite)
        If Release Then
            SyncLock mInstanceLock
                If mInstance Is Me Then mInstance = Nothing
            End SyncLock
        End If
    End Function

    ''' <summary>
    ''' Reads tags until StopReading, or for Timeout_ms when that is not 0.
    ''' </summary>
    Public Sub StartReading(ByVal Timeout_ms As Integer)
        StartReadTag(If(Timeout_ms = 0, Timeout.Infinite, Timeout_ms))
    End Sub

    ''' <summary>
    ''' Stops reading; with a Timeout_ms other than 0, waits up to that long for the read to stop.
    ''' </summary>
    Public Function StopReading(ByVal Timeout_ms As Integer) As Boolean
        If Timeout_ms = 0 Then
            StopReadTag()
            Return True
        End If
        Return StopReadTagWithWait(Timeout_ms)
    End Function

End Class
End Namespace
