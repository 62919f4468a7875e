Option Strict On
Option Explicit On

Imports RenleTro.Logger

''' <summary>
''' Connection to a device through an FTDI USB serial port. It keeps the port settings and
''' reapplies them on every successful connect. Received bytes are passed to the shared
''' ByteStreamIO layer through BufferDataReceived.
''' </summary>
Public Class FTDIUSBConnection
  Inherits Communications.ByteStreamIO


#Region "Constructors"

  ''' <summary>
  ''' Defaults are 2400 baud, 8 data bits, no parity, 1 stop bit and no flow control. With no
  ''' serial number set, Connect() opens by location, which defaults to 0.
  ''' </summary>
  Sub New()

    mSerialNumber = Nothing
    mBaudRate = 2400
    mDataBits = FTDI.Data_Bits.BITS_8
    mParity = FTDI.Parity.NONE
    mStopBits = FTDI.Stop_Bits.STOP_BIT_1
    mFlowControl = FTDI.Flow_Control.NONE

  End Sub

  ''' <summary>
  ''' Wraps a port that already exists. Settings and the receive handler are applied only if that
  ''' port is already connected; otherwise Connected stays unchanged until Connect() succeeds.
  ''' </summary>
  Sub New(ByVal USBPort As FTDIUSBPort, ByVal BaudRate As UInteger, ByVal DataBits As FTDI.Data_Bits, ByVal Parity As FTDI.Parity, ByVal StopBits As FTDI.Stop_Bits)

    mSerialNumber = Nothing
    mBaudRate = 9600
    mDataBits = FTDI.Data_Bits.BITS_8
    mParity = FTDI.Parity.NONE
    mStopBits = FTDI.Stop_Bits.STOP_BIT_1
    mFlowControl = FTDI.Flow_Control.NONE

    mFTDIStream = USBPort
    mBaudRate = BaudRate
    mDataBits = DataBits
    mParity = Parity
    mStopBits = StopBits
    mFlowControl = FlowControl

    ' The same steps and order as Connect(): baud rate, framing, flow control, timeouts, then
    ' the receive handler, with Connected set last.
    If IsConnected Then

      ' Set the Baud Rate to the Desired
      mFTDIStream.SetBaudRate(CUInt(mBaudRate))

      ' Set the Desired Com Settings
      mFTDIStream.SetDataCharacteristics(mDataBits, mStopBits, mParity)

      ' Set the Desired Flow Control
      mFTDIStream.SetFlowControl(mFlowControl, &H11, &H13)

      ' Set the Read and Write Timeouts
      mFTDIStream.SetTimeouts(CUInt(mTimoutReadTime), CUInt(mTimeoutWriteTime))

      ' Add A Recieve Data Delegate
      AddHandler mFTDIStream.DataReceived, AddressOf OnPortDataReceived

      Connected = True

    End If

  End Sub

  Sub New(ByVal Location As UInteger, ByVal BaudRate As UInteger, ByVal DataBits As FTDI.Data_Bits, ByVal Parity As FTDI.Parity, ByVal StopBits As FTDI.Stop_Bits)
    Me.New(Location, BaudRate, DataBits, Parity, StopBits, FTDI.Flow_Control.NONE)
  End Sub

  ''' <summary>
  ''' Only stores the settings. No port is opened until Connect() is called.
  ''' </summary>
  Sub New(ByVal Location As UInteger, ByVal BaudRate As UInteger, ByVal DataBits As FTDI.Data_Bits, ByVal Parity As FTDI.Parity, ByVal StopBits As FTDI.Stop_Bits, ByVal FlowControl As FTDI.Flow_Control)

    mSerialNumber = Nothing
    mBaudRate = 2400
    mDataBits = FTDI.Data_Bits.BITS_8
    mParity = FTDI.Parity.NONE
    mStopBits = FTDI.Stop_Bits.STOP_BIT_1
    mFlowControl = FTDI.Flow_Control.NONE

    mSerialNumber = Nothing
    mLocation = Location
    mBaudRate = BaudRate
    mDataBits = DataBits
    mParity = Parity
    mStopBits = StopBits
    mFlowControl = FlowControl

  End Sub

  Sub New(ByVal SerialNumber As String, ByVal BaudRate As UInteger, ByVal DataBits As FTDI.Data_Bits, ByVal Parity As FTDI.Parity, ByVal StopBits As FTDI.Stop_Bits)
    Me.New(SerialNumber, BaudRate, DataBits, Parity, StopBits, FTDI.Flow_Control.NONE)
  End Sub

  ''' <summary>
  ''' Location is reset to 0 here. Connect() opens by serial number whenever it is non-empty, so
  ''' the location is then ignored.
  ''' </summary>
  Sub New(ByVal SerialNumber As String, ByVal BaudRate As UInteger, ByVal DataBits As FTDI.Data_Bits, ByVal Parity As FTDI.Parity, ByVal StopBits As FTDI.Stop_Bits, ByVal FlowControl As FTDI.Flow_Control)

    mSerialNumber = Nothing
    mBaudRate = 2400
    mDataBits = FTDI.Data_Bits.BITS_8
    mParity = FTDI.Parity.NONE
    mStopBits = FTDI.Stop_Bits.STOP_BIT_1
    mFlowControl = FTDI.Flow_Control.NONE

    mLocation = 0
    mSerialNumber = SerialNumber
    mBaudRate = BaudRate
    mDataBits = DataBits
    mParity = Parity
    mStopBits = StopBits
    mFlowControl = FlowControl

  End Sub

#End Region


  ''' <summary>
  ''' Read and write timeouts passed to SetTimeouts on every successful connect.
  ''' </summary>
  Private Const mTimoutReadTime As Integer = 1000
  Private Const mTimeoutWriteTime As Integer = 1500

  Private mFTDIStream As FTDIUSBPort
  Private mSerialNumber As String
  ''' <summary>
  ''' Stored as Long but converted with CUInt when opening. A negative value or one above
  ''' UInteger.MaxValue throws OverflowException inside Connect's Try, which gives a logged False.
  ''' </summary>
  Private mLocation As Long
  Private mHandle As Integer
  Private mBaudRate As Long
  Private mDataBits As FTDI.Data_Bits
  Private mParity As FTDI.Parity
  Private mStopBits As FTDI.Stop_Bits
  Private mFlowControl As FTDI.Flow_Control


  ''' <summary>
  ''' Gets the Connection Status of the Communication Port
  ''' </summary>
  Public Overrides ReadOnly Property IsConnected() As Boolean
    Get
      ' Check to see if we're Connected to the USB Port
      If mFTDIStream Is Nothing Then
        ' False until a port object exists, so a new instance reads as disconnected.
        Return False
      Else
        Return mFTDIStream.IsConnected
      End If

    End Get
  End Property


  ''' <summary>
  ''' Gets or Sets the Serial Number of the USB Port
  ''' </summary>
  Public Property SerialNumber() As String
    Get
      Return mSerialNumber
    End Get
    Set(ByVal Value As String)
      mSerialNumber = Value
    End Set
  End Property

  ''' <summary>
  ''' Gets or Sets the Location of the USB Port
  ''' </summary>
  Public Property Location() As Long
    Get
      Return mLocation
    End Get
    Set(ByVal Value As Long)
      mLocation = Value
    End Set
  End Property

  ''' <summary>
  ''' Gets or Sets the Baud Rate
  ''' </summary>
  Public Property BaudRate() As Long
    Get
      Return mBaudRate
    End Get
    Set(ByVal Value As Long)
      mBaudRate = Value
    End Set
  End Property

  ''' <summary>
  ''' Gets or Sets the Number of DataBits per Frame
  ''' </summary>
  Public Property DataBits() As FTDI.Data_Bits
    Get
      Return mDataBits
    End Get
    Set(ByVal Value As FTDI.Data_Bits)
      mDataBits = Value
    End Set
  End Property

  ''' <summary>
  ''' Gets or Sets the Parity of the Communications Port
  ''' </summary>
  Public Property Parity() As FTDI.Parity
    Get
      Return mParity
    End Get
    Set(ByVal Value As FTDI.Parity)
      mParity = Value
    End Set
  End Property

  ''' <summary>
  ''' Gets or Sets the number of Stop Bits per Frame
  ''' </summary>
  Public Property StopBits() As FTDI.Stop_Bits
    Get
      Return mStopBits
    End Get
    Set(ByVal Value As FTDI.Stop_Bits)
      mStopBits = Value
    End Set
  End Property

  ''' <summary>
  ''' Gets or Sets the Flow Control to be used when Connected
  ''' </summary>
  Public Property FlowControl() As FTDI.Flow_Control
    Get
      Return mFlowControl
    End Get
    Set(ByVal Value As FTDI.Flow_Control)
      mFlowControl = Value
    End Set
  End Property

  ''' <summary>
  ''' Gets the stream for the USB Port
  ''' </summary>
  ''' <value>The FTDI USB Port</value>
  ''' <returns>A reference to the FTDI USB Port</returns>
  ''' <remarks></remarks>
  Public ReadOnly Property FTDIStream() As FTDIUSBPort
    Get
      Return mFTDIStream
    End Get
  End Property


  ''' <summary>
  ''' Attempt a Connection to the Com Port
  ''' </summary>
  ''' <returns>True if the USB Connection was Made, False otherwise</returns>
  ''' <remarks>Requires either the Serial Number of the Location to be set.</remarks>
  Public Overrides Function Connect() As Boolean

    ' Is the USB Port Already Connected
    If mFTDIStream IsNot Nothing Then

      ' Check to see if we're Connected to the USB Port
      If mFTDIStream.IsConnected Then

        ' Set the Baud Rate to the Desired
        mFTDIStream.SetBaudRate(CUInt(mBaudRate))

        ' Set the Desired Com Settings
        mFTDIStream.SetDataCharacteristics(mDataBits, mStopBits, mParity)

        ' Set the Desired Flow Control
        mFTDIStream.SetFlowControl(mFlowControl, &H11, &H13)

        ' Set the Read and Write Timeouts
        mFTDIStream.SetTimeouts(CUInt(mTimoutReadTime), CUInt(mTimeoutWriteTime))

        ' Add A Recieve Data Delegate
        AddHandler mFTDIStream.DataReceived, AddressOf OnPortDataReceived

        ' A port that is already open is reconfigured in place and no new port is opened. These
        ' CUInt conversions sit outside the Try, so an overflowing baud rate throws to the
        ' caller here.
        Connected = True

        ' we are connected
        Return True

      End If

    End If

    ' Check to ensure that we have the needed ports
    If String.IsNullOrEmpty(mSerialNumber) AndAlso mLocation < 0 Then

      ' We don't have the appropriate port information, throw an error
      Throw New Exception("Could not Complete the Connection Due to no Serial Number or Location being INVALID")

    ElseIf mBaudRate < 0 Then

      ' we don't have the appropriate com settings, throw an error
      Throw New Exception("Could not complete the Connection Due to Baud Rate being INVALID")

    End If

    ' The two validation exceptions above propagate to the caller. From here on, failures only
    ' log and return False.
    Try
      ' The serial number takes priority. The location is used only when the serial number is
      ' null or empty, so with neither set the port at location 0 is tried.
      If Not String.IsNullOrEmpty(mSerialNumber) Then

        ' Create a New USBPort Object
        mFTDIStream = New FTDIUSBPort()

        ' Open the USB Port Via Serial Number
        mFTDIStream.Connect(mSerialNumber)

      Else

        ' Create a New USBPort Object
        mFTDIStream = New FTDIUSBPort()

        ' Open the USB Port Via Location
        mFTDIStream.Connect(CUInt(mLocation))

      End If

      ' Check to see if we're Connected to the USB Port
      If mFTDIStream.IsConnected Then

        ' Set the Baud Rate to the Desired
        mFTDIStream.SetBaudRate(CUInt(mBaudRate))

        ' Set the Desired Com Settings
        mFTDIStream.SetDataCharacteristics(mDataBits, mStopBits, mParity)

        ' Set the Desired Flow Control
        mFTDIStream.SetFlowControl(mFlowControl, &H11, &H13)

        ' Set the Read and Write Timeouts
        mFTDIStream.SetTimeouts(CUInt(mTimoutReadTime), CUInt(mTimeoutWriteTime))

        ' Add A Recieve Data Delegate
        AddHandler mFTDIStream.DataReceived, AddressOf OnPortDataReceived

        ' Connected is set only after every setting and the receive handler have been applied.
        Connected = True

        ' we are connected
        Return True

      End If


    Catch ex As Exception

      ' Failures to create, open or configure the port are logged at DEBUG and reported only as
      ' a False return. A port that opens but reports not connected returns False without a log
      ' entry.
      Log(LogLevel.DEBUG, "An Exception occurred in FTDIUSBConnection.Connect(). Exception: {0}", ex.Message)

    End Try

    ' We are Not Connected
    Return False

  End Function

  ''' <summary>
  ''' Attempts a Connection to the Com Port
  ''' </summary>
  ''' <param name="FTDIUSB">The USB Port to Use</param>
  ''' <returns>True is Connected, False otherwise</returns>
  ''' <remarks>If the Port is not Connected, Attempts a Connection.</remarks>
  Public Overloads Function Connect(ByVal FTDIUSB As FTDIUSBPort) As Boolean

    ' A connected port passed in becomes this connection's port and is set up by Connect(). If it
    ' is not connected, Connect() uses this object's own serial number or location.
    If FTDIUSB Is Nothing Then Return False
    If Not FTDIUSB.IsConnected Then Return Connect()

    mFTDIStream = FTDIUSB
    Return Connect()

  End Function

  ''' <summary>
  ''' Attempts a Connection to the Com Port
  ''' </summary>
  ''' <param name="Location">The Location of the USB Port</param>
  ''' <param name="BaudRate">The Baud Rate of the USB Port</param>
  ''' <param name="DataBits">The Data Bits Per Frame Setting</param>
  ''' <param name="Parity">The Parity for the USB Port</param>
  ''' <param name="StopBits">The Number of Bits Per Frame</param>
  ''' <returns>True if Connected, False Otherwise</returns>
  ''' <remarks>Setups the Components to Connect to the USB Port via the Location Number and Attempts a Connection</remarks>
  Public Overloads Function Connect(ByVal Location As UInteger, ByVal BaudRate As UInteger, ByVal DataBits As FTDI.Data_Bits, ByVal Parity As FTDI.Parity, ByVal StopBits As FTDI.Stop_Bits) As Boolean

    Return Connect(Location, BaudRate, DataBits, Parity, StopBits, FTDI.Flow_Control.NONE)

  End Function

  ''' <summary>
  ''' Attempts a Connection to the Com Port
  ''' </summary>
  ''' <param name="Location">The Location of the USB Port</param>
  ''' <param name="BaudRate">The Baud Rate of the USB Port</param>
  ''' <param name="DataBits">The Data Bits Per Frame Setting</param>
  ''' <param name="Parity">The Parity for the USB Port</param>
  ''' <param name="StopBits">The Number of Bits Per Frame</param>
  ''' <param name="FlowControl">The Flow Control of the USB Port</param>
  ''' <returns>True if Connected, False Otherwise</returns>
  ''' <remarks>Setups the Components to Connect to the USB Port via the Location Number and Attempts a Connection</remarks>
  Public Overloads Function Connect(ByVal Location As UInteger, ByVal BaudRate As UInteger, ByVal DataBits As FTDI.Data_Bits, ByVal Parity As FTDI.Parity, ByVal StopBits As FTDI.Stop_Bits, ByVal FlowControl As FTDI.Flow_Control) As Boolean

    ' Reinitialize the SerialNumber, Location, BaudRate, DataBits, Parity, StopBits, and FlowControl
    mSerialNumber = Nothing
    ' The serial number was cleared above so that Connect() takes the location path. If a port
    ' is already open, Connect() applies these settings to it instead of opening this location.
    mLocation = Location
    mBaudRate = BaudRate
    mDataBits = DataBits
    mParity = Parity
    mStopBits = StopBits
    mFlowControl = FlowControl

    ' Process the Connection
    Return Connect()

  End Function


  ''' <summary>
  ''' Attempts a Connection to the Com Port
  ''' </summary>
  ''' <param name="SerialNumber">The Serial Number of the USB Port</param>
  ''' <param name="BaudRate">The Baud Rate of the USB Port</param>
  ''' <param name="DataBits">The Data Bits Per Frame Setting</param>
  ''' <param name="Parity">The Parity for the USB Port</param>
  ''' <param name="StopBits">The Number of Bits Per Frame</param>
  ''' <returns>True if Connected, False Otherwise</returns>
  ''' <remarks>Setups the Components to Connect to the USB Port via the Serial Number of the USB Port and Attempts a Connection</remarks>
  Public Overloads Function Connect(ByVal SerialNumber As String, ByVal BaudRate As UInteger, ByVal DataBits As FTDI.Data_Bits, ByVal Parity As FTDI.Parity, ByVal StopBits As FTDI.Stop_Bits) As Boolean

    Return Connect(SerialNumber, BaudRate, DataBits, Parity, StopBits, FTDI.Flow_Control.NONE)

  End Function

  ''' <summary>
  ''' Attempts a Connection to the Com Port
  ''' </summary>
  ''' <param name="SerialNumber">The Serial Number of the USB Port</param>
  ''' <param name="BaudRate">The Baud Rate of the USB Port</param>
  ''' <param name="DataBits">The Data Bits Per Frame Setting</param>
  ''' <param name="Parity">The Parity for the USB Port</param>
  ''' <param name="StopBits">The Number of Bits Per Frame</param>
  ''' <param name="FlowControl">The Flow Control of the USB Port</param>
  ''' <returns>True if Connected, False Otherwise</returns>
  ''' <remarks>Setups the Components to Connect to the USB Port via the Serial Number of the USB Port and Attempts a Connection</remarks>
  Public Overloads Function Connect(ByVal SerialNumber As String, ByVal BaudRate As UInteger, ByVal DataBits As FTDI.Data_Bits, ByVal Parity As FTDI.Parity, ByVal StopBits As FTDI.Stop_Bits, ByVal FlowControl As FTDI.Flow_Control) As Boolean

    ' Reinitialize the Location, SerialNumber, BaudRate, DataBits, Parity, StopBits, and FlowControl
    mLocation = 0
    ' An empty serial number falls through to the location path with location 0.
    mSerialNumber = SerialNumber
    mBaudRate = BaudRate
    mDataBits = DataBits
    mParity = Parity
    mStopBits = StopBits
    mFlowControl = FlowControl

    ' Process the Connection
    Return Connect()

  End Function


  ''' <summary>
  ''' Connected is cleared first, so the state reads false even if Close or Destroy throws.
  ''' Exceptions, including the one raised when no port was ever created, are logged at DEBUG and
  ''' not rethrown.
  ''' </summary>
  Public Overrides Sub Disconnect()

    Try

      Connected = False

      ' Close the USB Port
      mFTDIStream.Disconnect()

      ' Destroy the USB Port
      mFTDIStream.Dispose()

    Catch ex As Exception

      Log(LogLevel.DEBUG, "An Exception occurred in FTDIUSBConnection.Disconnect(). Exception: {0}", ex.Message)

    End Try

  End Sub


#Region "Data"

  ''' <summary>
  ''' Writes a Block of Data to the Com Port
  ''' </summary>
  ''' <param name="Buffer">The Buffer to Retrieve Data From</param>
  ''' <param name="Size">The Number of Bytes to Send</param>
  ''' <returns>True if the Data was Written, False otherwise</returns>
  Public Overrides Function Send(ByVal Buffer As Byte(), ByVal Size As Integer) As Boolean

    Try

      ' Buffers are purged before every write, so any data still held in them is dropped before
      ' this block goes out.
      mFTDIStream.DiscardInBuffer()
      mFTDIStream.DiscardOutBuffer()

      ' Writes Size bytes starting at offset 0, so Size must not exceed Buffer.Length. For
      ' example, a 10-byte buffer with Size 4 sends only the first 4 bytes.
      mFTDIStream.Write(Buffer, 0, Size)

      Return True


    Catch ex As Exception

      ' Logged at WARNING, unlike the other handlers here. The caller sees only the False
      ' return.
      Log(LogLevel.WARNING, "An Exception occurred in FTDIUSBConnection.Send(). Exception: {0}", ex.Message)

    End Try

    Return False

  End Function

  ''' <summary>
  ''' Reads from the USB Port and Pushes Data to Subscribers
  ''' </summary>
  ''' <param name="sender">The USB Port that has Performed the Event</param>
  ''' <param name="Length">The Length of Data to Read</param>
  ''' <remarks>Used when Data is Available at the Serial Port</remarks>
  Private Sub OnPortDataReceived(ByVal sender As FTDIUSBPort, ByVal Length As UInteger)

    ' Runs from the port's data-received callback. Exceptions are caught so they do not
    ' propagate back into that callback.
    Try
      ' A Length above Integer.MaxValue makes CInt throw OverflowException, which is logged. A
      ' Length of 0 reads nothing and raises no notification.
      Dim DataLength As Integer = CInt(Length)

      ' Is the Length Greater Than Zero?
      If DataLength > 0 Then

        ' Allocate a Buffer for the Recieved Data
        Dim Buffer As Byte() = New Byte(DataLength - 1) {}

        ' Read in the Data from the USB Port
        Dim BytesRead As Integer = mFTDIStream.Read(Buffer, 0, DataLength)

        ' Notify the Buffer of Recieved Data
        BufferDataReceived(Me, Buffer, BytesRead)

      End If

    Catch ex As Exception

      ' The received data for this callback is dropped after the log entry, and nothing retries
      ' the read.
      Log(LogLevel.DEBUG, "An Exception occurred in FTDIUSBConnection.OnPortDataReceived(). Exception: {0}", ex.Message)

    End Try

  End Sub

#End Region


End Class
