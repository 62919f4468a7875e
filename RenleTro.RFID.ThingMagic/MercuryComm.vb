Imports RenleTro.RFID
Imports RenleTro.RFID.ThingMagic
Imports RenleTro.RFID.ThingMagic.C1G2
Imports RenleTro.Utility
Imports RenleTro.Logger
Imports System.IO.Ports
Namespace RenleTro.RFID.ThingMagic
''' <summary>
''' Driver for one reader on one link held in mProtocol. Each command method builds a
''' MercuryCmdFrame payload, sends it through TxCmdRxRsp and returns True only when a response
''' arrived with STATUS_SUCCESS. Apart from argument checks and a closed link, failures are logged
''' and returned as False rather than thrown.
''' </summary>
Partial Public Class MercuryComm
    Implements IDisposable

    ''' <summary>
    ''' Milliseconds to wait for a response. Commands that carry their own reader-side timeout wait
    ''' that timeout plus this value: for example Timeout_ms 1000 gives a host wait of 3500 ms.
    ''' </summary>
    Private CONST DEFAULTTIMEOUT As Integer = 2500

    Public Const FTDIUSB_PID As UInt32 = &H403A629UI

#Region "Members"
    ''' The communications channel to use, i.e., SerialResponseFrameHandlers, USB, etc...
    ''' Things will change when we start working with smaller devices...
    Protected mProtocol As New MercuryProtocol
    ''' Keep track of the name of the port
    Protected mPortName As String
    ''' Holds the BaudRate
    Protected mBaudRate As Integer
    ''' Hold the Parity
    Protected mParity As Parity
    ''' Hold the StopBits
    Protected mStopBits As StopBits
    ''' Hold the DataBits
    Protected mDataBits As Integer
    ''' Hold the HandShake
    Protected mHandShake As Handshake
    ''' Hold the OEM Program Code
    Protected mCurrentRunningProgram As ProgramCodes = ProgramCodes.None
    ''' Keep track of our address
    Protected mAddress As Byte
    ''' Is the connection good
    Protected mConnectionStatus As Boolean = False
    ''' Filled out by GetBootLoaderVersion
    Protected mReaderInformation As ReaderInformation
    ''' Keep track of the most status code from the last command/response
    Protected mLastStatus As StatusCode
    ''' Hold the error code from the reader
    Protected mLastErrorCode As Byte

#End Region

    ''' <summary>
    ''' Parameterless Constructor. 
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        ' These defaults are 9600 baud, 8 data bits, no parity, one stop bit and no handshake.
        ' Connect() without arguments uses them unless Config or a property replaced them.
        mBaudRate = 9600
        mParity = Parity.None
        mDataBits = 8
        mStopBits = StopBits.One
        mHandShake = Handshake.None
    End Sub

    ''' <summary>
    ''' The information read from the reader
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ReaderInfo As ReaderInformation
        Get
            Return mReaderInformation
        End Get
    End Property

    ''' <summary>
    ''' BootLoaderVersion
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property BootLoaderVersion As String
        Get
            ' Every version property returns an empty string until GetBootLoaderVersion has
            ' succeeded once, so callers need no null check.
            If mReaderInformation Is Nothing Then Return ""
            Return mReaderInformation.BootloaderVersion
        End Get
    End Property

    Public ReadOnly Property HardwareVersion As String
        Get
            If mReaderInformation Is Nothing Then Return ""
            ' Trailing NUL padding is removed before the value is shown.
            Return TrimTrailingZeros(mReaderInformation.HardwareVersion, NUL)
        End Get
    End Property

    ''' <summary>
    ''' The Application Firmware Compiled date
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ApplicationFWDate As String
        Get
            If mReaderInformation Is Nothing Then Return ""
            Return TrimTrailingZeros(mReaderInformation.ApplicationFWDate, NUL)
        End Get
    End Property

    ''' <summary>
    ''' The Application Version of the firmware
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ApplicationFWVersion As String
        Get
            If mReaderInformation Is Nothing Then Return ""
            Return mReaderInformation.ApplicationFWVersion
        End Get
    End Property

    ''' <summary>
    ''' The protocols supported
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property SupportedProtocols As String
        Get
            If mReaderInformation Is Nothing Then Return ""
            Return TrimTrailingZeros(mReaderInformation.SupportedProtocols, NUL)
        End Get
    End Property

    ''' <summary>
    ''' Return the Last Status code off the last command/response
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property LastStatusCode As UInt16
        Get
            ' Set at the start of every receive, so it describes the most recent command only.
            Return mLastStatus
        End Get
    End Property

    Public ReadOnly Property LastStatusMessage As String
        Get
            ' Enum.ToString gives the member name, or the number when the value is not defined in
            ' StatusCode.
            Return mLastStatus.ToString
        End Get
    End Property
#Region "Serial Port Properties"
    ''' <summary>
    ''' Return or Set the port name used in the communications
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property PortName As String
        Get
            Return mPortName
        End Get
        Set(ByVal value As String)
            ' Only stored. The open link is not changed until the next Connect.
            mPortName = value
        End Set
    End Property

    ''' <summary>
    ''' Return or Set the BaudRate of the reader
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property BaudRate As Integer
        Get
            Return mBaudRate
        End Get
        Set(ByVal value As Integer)
            mBaudRate = value
        End Set
    End Property

    ''' <summary>
    ''' Return or Set the Registers Parity
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Parity As Parity
        Get
            Return mParity
        End Get
        Set(ByVal value As Parity)
            mParity = value
        End Set
    End Property

    ''' <summary>
    ''' Return or Set the RFID Readers DataBits
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property DataBits As Integer
        Get
            Return mDataBits
        End Get
        Set(ByVal value As Integer)
            mDataBits = value
        End Set
    End Property

    ''' <summary>
    ''' Return or Set the Readers StopBits
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property StopBits As StopBits
        Get
            Return mStopBits
        End Get
        Set(ByVal value As StopBits)
            mStopBits = value
        End Set
    End Property

    ''' <summary>
    ''' Is the port open
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property IsConnected As Boolean
        Get
            ' All three checks must hold. mConnectionStatus falls to False after a failed send or
            ' a missing response, so this can read False while the port is still open.
            If mProtocol Is Nothing Then Return False
            If Not mProtocol.IsConnected Then Return False
            If mConnectionStatus = False Then Return False
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Set the Readers Configuration
    ''' </summary>
    ''' <param name="BaudRate">Reader BaudRate</param>
    ''' <param name="Parity">Reader Partiy</param>
    ''' <param name="DataBits">Reader DataBits</param>
    ''' <param name="StopBits">Reader StopBits</param>
    ''' <remarks></remarks>
    Public Sub Config(ByVal BaudRate As Integer, ByVal Parity As Parity, ByVal DataBits As Integer, ByVal StopBits As StopBits, ByVal HandShaking As Handshake)
        ' Values are only stored here. An open link is not changed until the next Connect.
        mBaudRate = BaudRate
        mParity = Parity
        mDataBits = DataBits
        mStopBits = StopBits
        mHandShake = HandShaking
    End Sub

    ''' <summary>
    ''' Connect to whatever I am given
    ''' </summary>
    ''' <remarks></remarks>
    Private Function ConnectStartFW() As Boolean

        If mProtocol.IsConnected Then
            ' Adds a fixed 100 ms pause between opening the link and the first query.
            System.Threading.Thread.Sleep(100)
            ' One query both checks that the reader answers with these port settings and learns
            ' which program is running. Its result is the first value of mConnectionStatus.
            mConnectionStatus = GetCurrentProgram(mCurrentRunningProgram)
            If mConnectionStatus Then
                ' When the application program is running, BootFirmware is sent and its result is
                ' ignored. If the reader sends no reply, the receive times out after
                ' DEFAULTTIMEOUT and marks the link as failed until the next exchange succeeds.
                If mCurrentRunningProgram = ProgramCodes.App Then
                    Dim temp_b = BootFirmware()
                End If
                ' This fills mReaderInformation for the version properties. Its outcome also sets
                ' the final mConnectionStatus, because it is the last exchange of the connect
                ' sequence.
                Dim temp_b2 = GetBootLoaderVersion()
            Else
                ' Had issues connecting to the reader.  Can't determine the state.  Must have wrong baud rate, parity, etc...
                mProtocol.Disconnect()
            End If
        Else
            ' If the link did not open, nothing is sent and the connect reports False.
            mConnectionStatus = False
        End If

        ' mConnectionStatus is rewritten by every send and receive, so the value returned here is
        ' the outcome of the last exchange in the steps above. On the normal path that is
        ' GetBootLoaderVersion, not only the GetCurrentProgram check.
        Return mConnectionStatus

    End Function

    Public Sub Connect(ByVal ByteStreamObject As RenleTro.Communications.ByteStreamIO)
        ' There is no already-connected check on this path. The connect result is discarded, so
        ' callers read IsConnected afterwards.
        mProtocol.Connect(ByteStreamObject)
        ConnectStartFW()
    End Sub

    Public Sub ConnectEthernet(ByVal IPAddress As String, Port As Integer)
        ' The connect result is discarded, so callers read IsConnected afterwards.
        mProtocol.ConnectEthernet(IPAddress, Port)
        Dim b = ConnectStartFW()
    End Sub

    ''' <summary>
    ''' Attempt to connect to the last connection or the one that is set up
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Connect()
        ' Throws only when IsConnected is True. An open link whose last exchange failed does not
        ' count as connected, so the link is opened again.
        If IsConnected Then Throw New Exception(ALREADY_CONNECTED_ERROR)

        ' The stored handshake setting is not among the arguments passed to ConnectSerial.
        mProtocol.ConnectSerial(mPortName, mBaudRate, mParity, mDataBits, mStopBits)
        ConnectStartFW()

    End Sub

    ''' <summary>
    ''' Connect via a Serial connection to the Reader
    ''' </summary>
    ''' <param name="PortName">Which PortName to connect to</param>
    ''' <remarks></remarks>
    Public Sub Connect(ByVal PortName As String)
        ' The new port name is kept for later parameterless Connect calls. The other serial
        ' settings stay as they were.
        mPortName = PortName
        Connect()
    End Sub

    ''' <summary>
    ''' Connect via a Serial connection to the Reader
    ''' </summary>
    ''' <param name="PortName">Name of the Serial Port I should connect to</param>
    ''' <param name="BaudRate">The Baud rate to use for the communications</param>
    ''' <remarks>No extra paramters are used.  Such as Parity, StopBits, etc..</remarks>
    Public Sub Connect(ByVal PortName As String, ByVal BaudRate As Integer)
        mPortName = PortName
        mBaudRate = BaudRate
        Connect()
    End Sub

    ''' <summary>
    ''' Connect via a Serial connection to the Reader
    ''' </summary>
    ''' <param name="PortName">Name of the Serial Port I should connect to</param>
    ''' <param name="BaudRate">The Baud rate to use for the communications</param>
    ''' <param name="Parity">How the parity is set</param>
    ''' <param name="DataBits">The number of data bits</param>
    ''' <param name="StopBits">The number of stop bits to use.</param>
    ''' <remarks></remarks>
    Public Sub Connect(ByVal PortName As String, ByVal BaudRate As Integer, ByVal Parity As Parity, ByVal DataBits As Integer, ByVal StopBits As StopBits, ByVal HandShaking As Handshake)
        ' The settings are stored before Connect(PortName) runs, so they are the ones used to open
        ' the port.
        Config(BaudRate, Parity, DataBits, StopBits, HandShaking)
        Connect(PortName)
    End Sub

    ''' <summary>
    ''' Disconnect from the last configuration
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Disconnect()
        Try
            ' Any exception from the break or close is swallowed, so this may be called when
            ' already disconnected.
            mProtocol.Disconnect()
            mProtocol.Disconnect()
        Catch ex As Exception
        End Try

    End Sub


#End Region

#Region "Direct Messages"

    Public Function ReadFlash(ByVal Sector As FlashMemorySector,
                              ByVal StartAddress As UInt32,
                              ByVal NumWords As Byte,
                              ByRef Data() As UInt16) As Boolean


        Dim Success As Boolean = False
        Dim Cmd As MercuryCmdFrame
        Cmd = New MercuryCmdFrame(MercuryCmdFrame.OP_DIRECT_MSG_READ_FLASH_CODE)
        Dim Rsp As MercuryRspFrame = Nothing

        Dim bw As ByteWriter = New ByteWriter(False)
        ' Request layout is a 32-bit start address, one sector byte and one word-count byte, so at
        ' most 255 words can be requested at once.
        bw.WriteUInt32(StartAddress)
        bw.WriteByte(Sector)
        bw.WriteByte(NumWords)
        Cmd.Payload = bw.ToBytes

        'Go and send the message
        If TxCmdRxRsp(Cmd, Rsp) AndAlso Rsp.Payload IsNot Nothing Then
            ' Data is replaced only when the payload holds exactly NumWords words. A short or long
            ' response returns False and leaves Data unchanged.
            If Rsp.Payload.Length() = NumWords * MercuryCmdFrame.UWORDBYTES Then
                Dim br As New ByteReader(Rsp.Payload)
                Data = br.ReadUWordArray(NumWords)
                Success = True
            End If
        End If

        'Return the data to the caller
        Return Success

    End Function

    ''' <summary>
    'Purpose: To allow the OEM to retrieve the bootloader version text
    'from reader flash. 
    'Notes: No notes.
    'Response Type: Data Frame
    'Parameters: None
    ''' Response:
    '(p)MercuryCmdFrame.OP_DIRECT_MSG_GET_BOOTLDR_VER_FLAG uByte   bootVerLen;
    '(p)MercuryCmdFrame.OP_DIRECT_MSG_GET_BOOTLDR_VER_FLAG byte[] bootVerData;
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>Parse what was returned into mReaderInformation</remarks>
    Public Function GetBootLoaderVersion() As Boolean
        Dim Success As Boolean = False

        Dim Cmd As MercuryCmdFrame
        Cmd = New MercuryCmdFrame(MercuryCmdFrame.OP_DIRECT_MSG_GET_BOOTLDR_VER_FLAG)
        Dim Rsp As MercuryRspFrame = Nothing

        'Go and send the message
        If TxCmdRxRsp(Cmd, Rsp) Then
            ' The fields must be read in this fixed order: bootloader version, hardware version,
            ' firmware date, firmware version, supported protocols, each four bytes. Any payload
            ' whose length differs from the expected size is ignored.
            If Rsp.Payload IsNot Nothing AndAlso Rsp.Payload.Length = MercuryRspFrame.SIZE_DIRECT_MSG_GET_FILE_VER_RSP Then
                Dim br As New ByteReader(Rsp.Payload)
                ' A new ReaderInformation is created only after the length check passes. A failed
                ' or short response keeps whatever earlier information was stored, or Nothing
                ' before the first success.
                mReaderInformation = New ReaderInformation
                Dim Value As UInt32 = br.ReadUInt32
                ' TrimTrailingZeros gives the text form of the 32-bit field, and underscores go in
                ' after every two characters. With eight characters, "01020304" becomes
                ' "01_02_03_04". Text shorter than six characters makes String.Insert throw
                ' ArgumentOutOfRangeException, which is not caught in this method.
                mReaderInformation.BootloaderVersion = TrimTrailingZeros(Value, NUL).Insert(2, UNDERSCORE).Insert(5, UNDERSCORE).Insert(8, UNDERSCORE)
                mReaderInformation.HardwareVersion = br.ReadUInt32
                Value = br.ReadUInt32
                ' Underscores go in after the fourth and sixth characters, so "YYYYMMDD" becomes
                ' "YYYY_MM_DD". Text shorter than six characters makes Insert throw. Trim then
                ' drops surrounding spaces.
                mReaderInformation.ApplicationFWDate = Trim(TrimTrailingZeros(Value, NUL).Insert(4, UNDERSCORE).Insert(7, UNDERSCORE))
                Value = br.ReadUInt32
                ' Same formatting as the bootloader version: eight characters give four pairs
                ' joined by underscores.
                mReaderInformation.ApplicationFWVersion = TrimTrailingZeros(Value, NUL).Insert(2, UNDERSCORE).Insert(5, UNDERSCORE).Insert(8, UNDERSCORE)
                mReaderInformation.SupportedProtocols = br.ReadUInt32
                Success = True

            End If
        End If

        Return Success

    End Function

    ''' <summary>
    '"Purpose: To execute the bootloader.
    '"Notes: If a boot request is successfully sent, the reader will shut down
    '" the application firmware without sending a response back. After reboot,
    '" the Bootloader command is used by the host to place the reader into
    '" bootloader so that the host can perform a firmware upgrade.
    '"Response Type: No Response

    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function BootFirmware() As Boolean
        Dim Success As Boolean = False

        Dim Cmd As MercuryCmdFrame
        Cmd = New MercuryCmdFrame(MercuryCmdFrame.OP_DIRECT_MSG_BOOTFW_FLAG)
        Dim Rsp As MercuryRspFrame = Nothing

        'Go and send the message
        If TxCmdRxRsp(Cmd, Rsp) Then
            ' If the reader sends no reply, this returns False after DEFAULTTIMEOUT and the link
            ' is marked as failed.
            Success = MercuryRspFrame.STATUS_SUCCESS = Rsp.Status
        End If

        Return Success

    End Function

    ''' <summary>
    'Purpose: To set reader baud rate.
    'Notes: This command does not persist across resets or power break. To
    '" make it persistent, is it recommended that the user integrate the
    '" Store Flash command with this command.
    '"Response Type: No Payload
    '"Parameters:
    '(p)MercuryCmdFrame.OP_DIRECT_MSG_SET_BAUDRATE byte[3] baudRate
    '"Where baudRate should have one of the values given in section 11 (page 133)
    '" of the M5e-Compact Technical Reference Manual.
    ''' </summary>
    ''' <param name="BaudRate">Baud Rate to set the System to</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SetBaudRate(ByVal BaudRate As UInt32) As Boolean
        Dim Success As Boolean = False

        Dim Cmd As MercuryCmdFrame
        Cmd = New MercuryCmdFrame(MercuryCmdFrame.OP_DIRECT_MSG_SET_BAUDRATE)
        Dim Rsp As MercuryRspFrame = Nothing

        ' Only values defined in BaudRates pass, and the check runs before any traffic. mBaudRate
        ' is not updated here, so the host link keeps its current rate until Connect is called
        ' again.
        If [Enum].IsDefined(GetType(BaudRates), BaudRate) = False Then Throw New ArgumentException("Invalid baud rate", "BaudRate")

        Dim bw As ByteWriter = New ByteWriter(False)
        bw.WriteUInt32(BaudRate)
        Cmd.Payload = bw.ToBytes

        'Go and send the message
        If TxCmdRxRsp(Cmd, Rsp) Then
            Success = MercuryRspFrame.STATUS_SUCCESS = Rsp.Status
        End If

        Return Success

    End Function

    ''' <summary>
    '"Purpose: To verify the CRC of the data in the image
    '"Notes: This command can be used to ensure that the image stored on the reader
    '" is indeed not corrupted. The reader directly computes the CRC of
    '" the data in the image and compares the computed CRC against the one
    '" that is stored in the image.
    '"Response Type: Data Frame
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>Computes if the CRC is good or bad</remarks>
    Public Function VerifyImageCRC() As Boolean
        ' False means a failed exchange or a non-success status. LastStatusCode tells the two
        ' apart, since a timeout leaves it at CommandOK.
        Dim Success As Boolean = False

        Dim Cmd As MercuryCmdFrame
        Cmd = New MercuryCmdFrame(MercuryCmdFrame.OP_DIRECT_MSG_VERIFYIMAGECRC_FLAG)
        Dim Rsp As MercuryRspFrame = Nothing

        'Go and send the message
        If TxCmdRxRsp(Cmd, Rsp) Then
            Success = (MercuryRspFrame.STATUS_SUCCESS = Rsp.Status)
        End If

        Return Success

    End Function

    ''' <summary>
    '"Purpose: Factory Command - To start M3-Bootloader execution.
    '"Notes: If a boot request is successfully sent, the reader will shut down i
    '" the Boot firmware without sending a response back. After reboot,
    '" the Bootloader command places the reader into bootloader so that
    '" the host can communicate to M3-Bootloader.
    '"Response Type: No Response.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function StartBootloader() As Boolean
        Dim Success As Boolean = False

        Dim Cmd As MercuryCmdFrame
        Cmd = New MercuryCmdFrame(MercuryCmdFrame.OP_DIRECT_MSG_BOOTLDR_FLAG)
        Dim Rsp As MercuryRspFrame = Nothing

        'Go and send the message
        If TxCmdRxRsp(Cmd, Rsp) Then
            ' If the reader sends no reply, this returns False after DEFAULTTIMEOUT and the link
            ' is marked as failed.
            Success = (MercuryRspFrame.STATUS_SUCCESS = Rsp.Status)
        End If

        Return Success

    End Function

    ''' <summary>
    '"Purpose: Factory Command - To get the current program in flash memory.
    '"Notes: This command should be called after the start up of the reader to
    '" verify that the reader boots in the Boot firmware. If it boots into
    '" the Application Firmware, perform the Boot Firmware command before
    '" beginning the sector writes.
    '"Response Type: Data frame
    ''' </summary>
    ''' <param name="ProgCode">The program that is currently booted</param>
    ''' <returns>True if communication was successful</returns>
    ''' <remarks>Doesn't configure the reader.  Just returns what the reader says.</remarks>
    Public Function GetCurrentProgram(ByRef ProgCode As ProgramCodes) As Boolean
        Dim Success As Boolean = False

        Dim Cmd As MercuryCmdFrame
        Cmd = New MercuryCmdFrame(MercuryCmdFrame.OP_DIRECT_MSG_GET_CURRENT_PROGRAM_FLAG)
        Dim Rsp As MercuryRspFrame = Nothing

        'Go and send the message
        If TxCmdRxRsp(Cmd, Rsp) Then
            If Rsp IsNot Nothing Then
                ' ProgCode is written only when the payload has the expected size. Success depends
                ' on the status alone, so True can come back with ProgCode still holding the
                ' caller's value.
                If Rsp.Payload.Length = MercuryRspFrame.SIZE_DIRECT_MSG_GET_CURRENT_PROGRAM_RSP Then
                    ProgCode = Rsp.Payload(MercuryRspFrame.CURRENT_PROGRAM_CODE)
                End If
            End If
            ' When a response arrives with an error status, this returns False but still leaves
            ' Rsp, and LastStatusCode, describing it.
            Success = (MercuryRspFrame.STATUS_SUCCESS = Rsp.Status)
        End If

        Return Success

    End Function

    ''' <summary>
    '"Purpose: Factory Command - To program the flash sectors that contain boot firmware.
    '"Notes: To reprogram the Boot Firmware sectors, call Get Current Program
    '" and Boot Firmware (if the reader boots into the Application Firmware)
    '" to verify that the reader boots in the Boot Firmware. Call Start
    '" Bootloader to place the reader into M3-Bootloader.
    '"Response Type: No Payload
    ''' </summary>
    ''' <param name="StartAddress"></param>
    ''' <param name="Sector"></param>
    ''' <param name="Data"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function WriteFlashSector(ByVal Password As UInt32,
                                     ByVal StartAddress As UInt32,
                                     ByVal Sector As FlashMemorySector,
                                     ByVal Data() As Byte) As Boolean
        Dim Success As Boolean = False

        Dim Cmd As MercuryCmdFrame
        Cmd = New MercuryCmdFrame(MercuryCmdFrame.OP_DIRECT_MSG_FAC_CMD_WRITE_FLASH_SECS)
        Dim Rsp As MercuryRspFrame = Nothing

        With Sector
            ' Only sectors C and D are accepted. Anything else throws before any traffic, so no
            ' write command reaches the reader for other sectors.
            If Sector <> FlashMemorySector.FIRMWARE_SECTOR_C AndAlso Sector <> FlashMemorySector.FIRMWARE_SECTOR_D Then
                Throw New ArgumentException(INVALID_PARAMETER_ERROR, "Sector")
            End If
        End With

        ' Put together our payload
        Dim bw As New ByteWriter(False) ' Big Endian
        ' Payload order is password, start address, sector byte, then the raw data bytes, with no
        ' length prefix. The reader takes the data length from the frame length.
        bw.WriteUInt32(Password)
        bw.WriteUInt32(StartAddress)
        bw.WriteByte(Sector)
        bw.WriteBytes(Data)
        Cmd.Payload = bw.ToBytes

        'Go and send the message
        If TxCmdRxRsp(Cmd, Rsp) Then
            Success = (MercuryRspFrame.STATUS_SUCCESS = Rsp.Status)
        End If

        Return Success

    End Function

    ''' <summary>
    '"Purpose: Factory Command - To get the sector size of the provided sector number
    '"Notes: Get Current Program is called to verify that the reader boots in the
    '" Application Firmware. If it boots into the Boot Firmware, call Start
    '" Application before beginning the sector reads.
    '"Response Type: Data frame
    ''' </summary>
    ''' <param name="Sector"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetSectorSize(ByVal Sector As FlashMemorySector, ByRef SectorSize As UInt32?) As Boolean
        Dim Success As Boolean = False

        Dim Cmd As MercuryCmdFrame
        Cmd = New MercuryCmdFrame(MercuryCmdFrame.OP_DIRECT_MSG_FAC_CMD_GET_SECTOR_SIZE)
        Dim Rsp As MercuryRspFrame = Nothing
        ' SectorSize starts as Nothing and is set only when a response of the checked length
        ' arrives. A True result can therefore still carry Nothing.
        SectorSize = Nothing

        Dim bw As New ByteWriter(False)
        bw.WriteByte(Sector)
        Cmd.Payload = bw.ToBytes

        'Go and send the message
        If TxCmdRxRsp(Cmd, Rsp) Then
            If Rsp IsNot Nothing AndAlso Rsp.Payload.Length = MercuryRspFrame.SIZE_DIRECT_MSG_FAC_CMD_GET_SECTOR_SIZE_RSP Then
                Dim br As New ByteReader(Rsp.Payload)
                SectorSize = br.ReadUInt32
            End If
            Success = (MercuryRspFrame.STATUS_SUCCESS = Rsp.Status)
        End If

        Return Success

    End Function

    ''' <summary>
    '"Purpose: Factory Command - To erase the flash sector as specified by
    '" the starting address and the sector number.
    '"Notes: To reprogram the Application Firmware run on the Application Area,
    '" it is recommended that the host follow the flash programming process as
    '" outlined in the M5 Firmware Installation and Configuration Guide.
    '"Response Type: No Payload.
    ''' </summary>
    ''' <param name="StartAddress"></param>
    ''' <param name="Sector"></param>
    ''' <param name="Data"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ModifyFlashSector(ByVal Password As UInt32,
                                      ByVal StartAddress As UInt32,
                                      ByVal Sector As FlashMemorySector,
                                      ByVal Data() As Byte) As Boolean
        Dim Success As Boolean = False

        Dim Cmd As MercuryCmdFrame
        Cmd = New MercuryCmdFrame(MercuryCmdFrame.OP_DIRECT_MSG_FAC_CMD_ERASE_FLASH_SECTOR)
        Dim Rsp As MercuryRspFrame = Nothing

        With Sector
            ' Same sector restriction as WriteFlashSector, checked before anything is sent.
            If Sector <> FlashMemorySector.FIRMWARE_SECTOR_C AndAlso Sector <> FlashMemorySector.FIRMWARE_SECTOR_D Then
                Throw New ArgumentException(INVALID_PARAMETER_ERROR, "Sector")
            End If
        End With

        ' Password, start address and sector byte, as in WriteFlashSector
        Dim bw As New ByteWriter(False) ' Big Endian
        bw.WriteUInt32(Password)
        bw.WriteUInt32(StartAddress)
        bw.WriteByte(Sector)
        Cmd.Payload = bw.ToBytes

        'Go and send the message
        If TxCmdRxRsp(Cmd, Rsp) Then
            Success = (MercuryRspFrame.STATUS_SUCCESS = Rsp.Status)
        End If

        Return Success

    End Function


    ''' <summary>
    '"Purpose: Forces the reader to clear the tag message queue
    '"Notes: This command can be used to optimize memory capacity.
    '"Response Type: No Payload
    '"Parameters:
    '(p)MercuryCmdFrame.OP_DIRECT_MSG_CLEAR_TAG_BUFFER_FLAG
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ClearTagBuffer() As Boolean
        Dim Success As Boolean = False
        Dim Cmd As MercuryCmdFrame
        Cmd = New MercuryCmdFrame(MercuryCmdFrame.OP_DIRECT_MSG_CLEAR_TAG_BUFFER_FLAG)
        Dim Rsp As MercuryRspFrame = Nothing

        'Go and send the message
        If TxCmdRxRsp(Cmd, Rsp) Then
            Success = (MercuryRspFrame.STATUS_SUCCESS = Rsp.Status)
        End If

        Return Success

    End Function

    ''' <summary>
    '"Purpose: Used to retrieve a single tag from the tag buffer and returns the lowest
    '" density data. The high density tag data shall be retrieved using
    '" Get Tags in Buffer. The reader can store up to 180 tag message data as a
    '" buffer. The host sends the Read Tag Single command with an indication of
    '" the timeout for the CE of the reader to return with a Tag Single Response
    '" message.
    '"Notes: This command can be used for sending a single read cycle or multi-cycle
    '" of a Single Target. If Multiple targets are configured on the reader then
    '" more than one tag data will be returned.
    '"Response Type: Tag Single Response
    ' Byte Position          Bit Position  Length in bytes   Parameter Name                          Allowed Values
    '   0                    7-0           1                 Protocol ID                             MSG_ID_RESPONSE_READ_TAG_SINGLE
    '   1-2                  15-0          2                 Status                                  Status Codes (Table 8-1)
    ' Response Type: Tag Single Response
    ' Byte Position          Bit Position  Length in bytes   Parameter Name                          Allowed Values
    ' 3.4                    15-0          2                 Metadata Flags                          See Metadata Flags
    '  5                     7-0           1                 Read Count                              Number of times the tag is read 0-255 
    '  6                     7-0           1                 RSSI                                    Signal Strength Indication
    '  7                     7-0           1                 Antenna ID                              Antenna ID
    '  8.9                   15-0          2                 Frequency KHz                           Frequency KHz of the Carrier under which the tag is eminated
    '  10..13                31-0          4                 Timestamp                               Timestamp based on RTC of the reader
    '  14..15                15-0          2                 Protocol                                Protocol Code of the specific protocol on the tag
    '  16..17                15-0          2                 Tag Data Length                         Tag Data Length in bytes
    '  18..n                 n-18          n-18              Tag Data                                Tag Data of length Tag Data Length
    '  Element Name          Element Type  Size              Description
    '  EPC                   byte[]        n-2               EPC ID for one or multiple tags any number oftags can be returned by this command
    '  EPPCRC                uint16        2                 EPC CRC of the population returned- mandatory field - part of EPC ID
    ''' </summary>
    ''' <param name="EPCTagData">What is returned from the Reader</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ReadTagSingle(ByRef EPCTagData As C1G2.RFIDTag, ByVal Timeout_ms As UInt16) As Boolean
        'Sends a read tag single command and returns the data
        Dim Success As Boolean = False
        Dim Cmd As MercuryCmdFrame
        Cmd = New MercuryCmdFrame(MercuryCmdFrame.OP_DIRECT_MSG_READ_TAG_SINGLE_PROTOCOL_FLAG)
        Dim Rsp As MercuryRspFrame = Nothing
        Dim Flags As UInt16
        Flags = C1G2.MF_HEX

        Dim bw As New RenleTro.Utility.ByteWriter(False) ' Big Endian
        bw.WriteUInt16(Timeout_ms)
        bw.WriteByte(OemTransportStatisticsControlCodes.GET_CLEAR_TRANSPORT_STATISTICS)
        bw.WriteUInt16(Flags)
        Cmd.Payload = bw.ToBytes

        ' Timeout_ms is UInt16 and DEFAULTTIMEOUT is Integer, so the sum cannot overflow. The
        ' largest wait is 65535 + 2500 = 68035 ms.
        If TxCmdRxRsp(Cmd, Rsp, Timeout_ms + DEFAULTTIMEOUT) Then
            If Rsp IsNot Nothing Then
                If Rsp.Status = MercuryRspFrame.STATUS_SUCCESS Then
                    Dim br As New ByteReader(Rsp.Payload)
                    Dim ProtocolID As Byte = br.ReadByte
                    ' The metadata flags read from the response, not the ones sent, decide which
                    ' optional fields follow. Flags is reused for that purpose.
                    Flags = br.ReadUInt16

                    ' EPCTagData is replaced only when the status is STATUS_SUCCESS. Otherwise the
                    ' caller's object is left as it was, while Success below still follows the
                    ' status.
                    EPCTagData = New C1G2.RFIDTag

                    ' The optional fields must be taken in this order: read count, RSSI, antenna,
                    ' frequency, timestamp, burst count, protocol, tag data. Reordering these
                    ' checks shifts every following read.
                    If (Flags And C1G2.MF_READCOUNT_mask) = C1G2.MF_READCOUNT Then
                        EPCTagData.ReadCount = br.ReadByte
                    End If
                    If (Flags And C1G2.MF_RSSI_mask) = C1G2.MF_RSSI Then
                        EPCTagData.RSSI = br.ReadSByte
                    End If
                    If (Flags And C1G2.MF_ANTENNAID_mask) = C1G2.MF_ANTENNAID Then
                        EPCTagData.AntennaId = br.ReadByte
                    End If
                    If (Flags And C1G2.MF_FREQUENCY_mask) = C1G2.MF_FREQUENCY Then
                        EPCTagData.Frequency = br.ReadUInt16
                    End If
                    If (Flags And C1G2.MF_TIMESTAMP_mask) = C1G2.MF_TIMESTAMP Then
                        EPCTagData.TimeStamp = br.ReadUInt32
                    End If
                    ' The burst count is read and thrown away only to keep the reader positioned
                    ' on the following fields.
                    If (Flags And C1G2.MF_BURSTCOUNT_mask) = C1G2.MF_BURSTCOUNT Then
                        ' BurstCount is no longer part of the C1G2.RFIDTag
                        br.ReadUInt16()
                    End If
                    If (Flags And C1G2.MF_PROTOCOL_mask) = C1G2.MF_PROTOCOL Then
                        EPCTagData.ProtocolID = br.ReadByte
                    End If
                    Dim NumWords As Integer
                    If (Flags And C1G2.MF_DATA_mask) = C1G2.MF_DATA Then
                        ' Need at least two data bytes for each tag
                        EPCTagData.TagDataLength = br.ReadUInt16
                        Dim num As Integer
                        ' TagDataLength is in bytes and integer division turns it into words. When
                        ' UWORDBYTES is 2, a length of 6 reads 3 words, and a length of 7 also
                        ' reads 3, leaving one byte unread.
                        num = EPCTagData.TagDataLength \ C1G2.RFIDTag.UWORDBYTES
                        EPCTagData.TagData = br.ReadUWordArray(num)
                    End If
                    If (Flags And C1G2.MF_GEN2_Q_mask) = C1G2.MF_GEN2_Q Then
                    End If

                    ' The EPC word count comes from the total payload length minus the fixed
                    ' READ_TAG_SINGLE_TAG_DATA_LENGTH. When UWORDSIZE is 2 and the payload is 14
                    ' bytes longer than that constant, 7 words are read. The final 16-bit value is
                    ' the EPC CRC.
                    NumWords = (Rsp.DataLength - MercuryRspFrame.READ_TAG_SINGLE_TAG_DATA_LENGTH) \ MercuryRspFrame.UWORDSIZE
                    EPCTagData.EPC = br.ReadUWordArray(NumWords)
                    EPCTagData.EPCCRC = br.ReadUInt16()
                End If

            End If
            Success = (MercuryRspFrame.STATUS_SUCCESS = Rsp.Status)
        End If

        Return Success

    End Function

    ''' <summary>
    '"Purpose: Used to start the multiple read cycle. The reaed cycle is stopped on
    '" reaching timeout configured by the user or if the host stops the read cycle.
    '"Notes: All tags read in the read cycle will be stored in the tag buffer.
    '"Response Type: No Response or Good Response. After the completion of the
    '" read cycle (due to Timeout or User Stop), tag read information can be
    '" retrieved using the Get Tag In Buffer -
    'Return Values (Response Type for Good Response):
    '' values returned:
    '' uByte   tagCount;
    '      where tagCount is the number of tags read in the read cycle
    ''For no response, tagCount is set to NUL
    ' Byte Position          Bit Position  Length in bytes   Parameter Name                          Allowed Values
    '   0                    7-0           1                 Protocol ID                             MSG_ID_RESPONSE_READ_TAG_SINGLE
    '   1-2                  15-0          2                 Status                                  Status Codes (Table 8-1)
    ' Response Type: Tag Single Response
    ' Byte Position          Bit Position  Length in bytes   Parameter Name                          Allowed Values
    ' 3                      7-0           1                 Number of Tags Read                     0-180 
    ''' </summary>
    ''' <param name="Timeout_ms"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ReadTagMultiple(ByRef NumTagsRead As Byte, ByVal Timeout_ms As UInt16) As Boolean

        Dim Success As Boolean = False
        Dim Cmd As MercuryCmdFrame
        Cmd = New MercuryCmdFrame(MercuryCmdFrame.OP_DIRECT_MSG_READ_TAG_MUL_PROTOCOL_FLAG)
        Dim Rsp As MercuryRspFrame = Nothing

        ' The count is zeroed first, so any failure reports 0 tags.
        NumTagsRead = 0

        Dim bw As New RenleTro.Utility.ByteWriter(False) ' Big Endian
        ' The request starts with a 16-bit value taken from the response-flag constant, followed
        ' by the reader-side timeout.
        bw.WriteUInt16(MercuryRspFrame.OP_DIRECT_MSG_READ_TAG_MUL_RSP_FLAG)
        bw.WriteUInt16(Timeout_ms)
        Cmd.Payload = bw.ToBytes

        If TxCmdRxRsp(Cmd, Rsp, Timeout_ms + DEFAULTTIMEOUT) Then
            If Rsp IsNot Nothing Then
                ' The tag count is read only when the payload length matches exactly. Any other
                ' length returns False, whatever the status.
                If Rsp.Payload.Length() = MercuryRspFrame.SIZE_DIRECT_MSG_RD_TAG_MULT_RSP_FLAG Then
                    NumTagsRead = Rsp.Payload(MercuryRspFrame.RD_TAG_MULT_TAG_COUNT) ' index of the byte    user GetNumTagsInBuffer to retrieve all tags.
                    ' A tag CRC error status is treated as success here, and the tag count is
                    ' still returned.
                    Success = (Rsp.Status = MercuryRspFrame.STATUS_SUCCESS OrElse Rsp.Status = MercuryRspFrame.ERR_TAG_ID_CRC_ERROR)
                ElseIf Rsp.Status = MercuryRspFrame.ERR_READ_CYCLE_IN_PROGRESS Then
                    'Read cycle alreay in progress
                    Success = False
                Else
                    Success = False
                End If
            End If
        End If

        Return Success

    End Function

    ''' <summary>
    '"Purpose: Used to start a multiple read cycle. The read cycle is stopped on
    '" reaching timeout configured by the user or if the host stops the read cycle.
    '"Notes:
    '"Response Type: No Response or Good Response. After the completion of the
    '" read cycle (due to Timeout or gpiTrigger), tag read information can
    '" be retrieved using the Tag Buffer commands.
    '" If gpiTrigger is enabled then read will be performed only if the gpiTrigger is
    '" high.
    'Response 
    ' Byte Position   Bit Position    Length in bytes   Parameter Name    Allowed Values
    '1               7-0              1                 Protocol ID       MSG_ID_RESPONSE_READ_TAG_SINGLE
    '2-3             15-0             2                 Status            Status Codes (See Table 8-1)
    '4-5             15-0             2                 MoreFlag          Number of tags read so far, See Table 10-3
    'Response Type: Tag Single Response
    ' Byte Position   Bit Position    Length in bytes   Parameter Name    Allowed Values
    '6               7-0              1                 Number of Tags Read    0-180
    ''' </summary>
    ''' <param name="Timeout_ms"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ReadTagMultipleWithData(ByVal Membank As C1G2.MemoryBank, ByVal WordPtr As UInt32, ByVal WordCount As Byte, ByRef NumTagsRead As Byte, ByVal Timeout_ms As UInt16) As Boolean

        Dim Success As Boolean = False
        Dim Cmd As MercuryCmdFrame
        Cmd = New MercuryCmdFrame(MercuryCmdFrame.OP_DIRECT_MSG_READ_TAG_MUL_PROTOCOL_WITH_DATA_FLAG)
        Dim Rsp As MercuryRspFrame = Nothing

        ' The embedded read command follows the outer header. Membank, WordPtr and WordCount are
        ' its last three fields, written in that order.
        Dim bw As New RenleTro.Utility.ByteWriter(False) ' Big Endian
        bw.WriteByte(0) ' Option
        bw.WriteUInt16(0) ' Search flags
        bw.WriteUInt16(Timeout_ms) ' Timeout
        bw.WriteByte(1) ' Embedded command count
        bw.WriteByte(9) ' Embedded command length
        bw.WriteByte(&H28) ' Embedded command: read tag data
        bw.WriteUInt16(0) ' Embedded command timeout
        bw.WriteByte(0) ' Embedded command option
        bw.WriteByte(Membank)
        bw.WriteUInt32(WordPtr)
        bw.WriteByte(WordCount)
        Cmd.Payload = bw.ToBytes

        ' As in ReadTagMultiple, the host waits Timeout_ms plus DEFAULTTIMEOUT.
        If TxCmdRxRsp(Cmd, Rsp, Timeout_ms + DEFAULTTIMEOUT) Then
            If Rsp IsNot Nothing Then
                ' Longer payloads are accepted and only the tag count byte is read from them.
                ' NumTagsRead is not reset first, so it keeps the caller's value on failure.
                If Rsp.Payload.Length() >= MercuryRspFrame.SIZE_RD_TAG_MULT_DATA_RSP_FLAG Then
                    NumTagsRead = Rsp.Payload(MercuryRspFrame.READ_TAG_DATA_NUM_TAGS_READ) ' index of the byte    user GetNumTagsInBuffer to retrieve all tags.
                    Success = (Rsp.Status = MercuryRspFrame.STATUS_SUCCESS OrElse Rsp.Status = MercuryRspFrame.ERR_TAG_ID_CRC_ERROR)
                ElseIf Rsp.Status = MercuryRspFrame.ERR_READ_CYCLE_IN_PROGRESS Then
                    'Read cycle alreay in progress
                    Success = False
                Else
                    Success = False
                End If
            End If
        End If
        Return Success

    End Function

    ''' <summary>
    '"Purpose: Used to perform a Read action on a Single tag. The tag that is
    '" read is the one that matches the EPC configured for reading using
    '" Set Filter commands to the reader.
    '"Notes: No notes.
    '"Response Type: Tag Single Response Message
    '" Byte Position          Bit Position  Length in bytes   Parameter Name                          Allowed Values
    '   0                    7-0           1                 Protocol ID                             MSG_ID_RESPONSE_READ_TAG_SINGLE
    '   1-2                  15-0          2                 Status                                  Status Codes (Table 8-1)
    ''' </summary>
    ''' <param name="MemBank">Which bank to read from</param>
    ''' <param name="WordPointer">The Word Pointer</param>
    ''' <param name="WordCount">How many words to read</param>
    ''' <param name="AccessPassword">The Password</param>
    ''' <param name="Data">What was returned from the Reader</param>
    ''' <returns>True if communication was successful</returns>
    ''' <remarks>Sends the data.</remarks>
    Public Function ReadTagData(ByVal MemBank As C1G2.MemoryBank,
                                ByVal WordPointer As UInt32,
                                ByVal WordCount As Byte,
                                ByVal AccessPassword As UInt32,
                                ByRef Data() As UInt16) As Boolean

        Dim Success As Boolean = False
        Dim Cmd As MercuryCmdFrame
        Cmd = New MercuryCmdFrame(MercuryCmdFrame.OP_DIRECT_MSG_READ_TAG_DATA_FLAG)
        Dim Rsp As MercuryRspFrame = Nothing

        Dim bw As New RenleTro.Utility.ByteWriter(False) ' Big Endian
        ' Request layout is the 16-bit metadata flags, bank byte, 32-bit word pointer,
        ' word-count byte and 32-bit access password.
        bw.WriteUInt16(C1G2.MF_HEX)
        bw.WriteByte(MemBank)
        bw.WriteUInt32(WordPointer)
        bw.WriteByte(WordCount)
        bw.WriteUInt32(AccessPassword)
        Cmd.Payload = bw.ToBytes

        If TxCmdRxRsp(Cmd, Rsp) Then
            If Rsp IsNot Nothing Then
                ' Data is replaced only when the payload holds exactly WordCount words. Success
                ' still follows the status, so True can come back with Data unchanged.
                If Rsp.Payload.Length() = WordCount * MercuryCmdFrame.UWORDBYTES Then
                    Dim br As New ByteReader(Rsp.Payload)
                    Data = br.ReadUWordArray(WordCount)
                End If
            End If
            Success = (MercuryRspFrame.STATUS_SUCCESS = Rsp.Status)
        End If

        Return Success

    End Function

    ''' <summary>
    '"Purpose: Used to get the number of tags in the buffer. The maximum number of
    '" tag reads that can be stored in the buffer is 180 tag reads. The actual number
    '" of tags stored in the buffer may be less than 180 if the length of the buffer
    '" is insufficient to store 180 maximum length tag reads.
    '"Notes: No notes.
    '"Response Type: Data Frame
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetNumberTagsInBuffer(ByRef ReadIndex As UInt16, ByRef WriteIndex As UInt16) As Boolean
        Dim Success As Boolean = False
        Dim Cmd As MercuryCmdFrame
        Cmd = New MercuryCmdFrame(MercuryCmdFrame.OP_DIRECT_MSG_GET_NO_OF_TAGS_BUFFER_FLAG)
        Dim Rsp As MercuryRspFrame = Nothing

        'Go and send the message
        If TxCmdRxRsp(Cmd, Rsp) Then
            If Rsp IsNot Nothing Then
                ' Both indexes stay as the caller passed them unless the payload has the expected
                ' size.
                If Rsp.Payload.Length() = MercuryRspFrame.SIZE_DIRECT_MSG_GET_NO_OF_TAGS_BUFFER_FLAG Then
                    Dim br As New ByteReader(Rsp.Payload)
                    ReadIndex = br.ReadUInt16
                    WriteIndex = br.ReadUInt16
                End If
            End If
            Success = (MercuryRspFrame.STATUS_SUCCESS = Rsp.Status)
        End If

        Return Success

    End Function

    ''' <summary>
    'Purpose: To allow the OEM to retrieve all the recent tag messages from the buffer without
    'having to iterate through the EPC list.
    'Notes: This command can be called multiple times after performing an Inventory command.
    'Alternatively, this command can be called to obtain parts of the tags read. So, if
    '100 tags were read but the OEM wanted to pull 16 tags per Get Tags call, then
    'the last 84 tags (less any tags that can fit in the buffer as a result of a
    'simultaneously ongoing read cycle) would be retrieved in subsequent calls.
    'Response Type: Data Frame
    '"Return Values (Response Type for Good Response)
    '" If command is successful then values returned:
    '"   list of tag reads, starting with next desired tag read.
    ''' </summary>
    ''' <param name="TagList"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetTagsInBuffer(ByVal Flags As MetaDataFlags, ByRef TagList As List(Of C1G2.RFIDTag)) As Boolean
        Dim Success As Boolean = False
        Dim Cmd As MercuryCmdFrame
        Cmd = New MercuryCmdFrame(MercuryCmdFrame.OP_DIRECT_MSG_GET_TAGS_BUFFER_FLAG)
        Dim Rsp As MercuryRspFrame = Nothing
        ' TagList is always a new list, even when the exchange fails, so callers never get Nothing
        ' back.
        TagList = New List(Of C1G2.RFIDTag)

        Dim bw As New RenleTro.Utility.ByteWriter(False) ' Big Endian
        bw.WriteUInt16(Flags)
        ' Request layout is the 16-bit metadata flags followed by one zero byte.
        bw.WriteByte(0)
        Cmd.Payload = bw.ToBytes

        If TxCmdRxRsp(Cmd, Rsp) Then
            If Rsp IsNot Nothing Then
                If Rsp.Payload.Length >= MercuryRspFrame.SIZE_DIRECT_MSG_GET_TAGS_BUFFER_FLAG Then
                    Dim br As New ByteReader(Rsp.Payload)
                    Dim ReadIndex As UInt16
                    Dim WriteIndex As Byte
                    Dim NumTagsInStream As Byte

                    ' Response header: a 16-bit read index, an 8-bit write index, then the number
                    ' of tags in this response.
                    ReadIndex = br.ReadUInt16
                    WriteIndex = br.ReadByte
                    NumTagsInStream = br.ReadByte
                    ' The tag count only decides whether any records are parsed. The loop itself
                    ' runs until the reader reaches the end of the payload, not for that many
                    ' records.
                    If NumTagsInStream > 0 Then
                        Dim Tag As C1G2.RFIDTag
                        While Not br.IsEOS
                            Tag = New C1G2.RFIDTag

                            ' Each record is parsed using the flags this call requested, in the
                            ' same field order as ReadTagSingle. The response must carry exactly
                            ' those fields for every record.
                            If (Flags And C1G2.MF_READCOUNT_mask) = C1G2.MF_READCOUNT Then
                                Tag.ReadCount = br.ReadByte
                            End If
                            If (Flags And C1G2.MF_RSSI_mask) = C1G2.MF_RSSI Then
                                Tag.RSSI = br.ReadSByte
                            End If
                            If (Flags And C1G2.MF_ANTENNAID_mask) = C1G2.MF_ANTENNAID Then
                                Tag.AntennaId = br.ReadByte
                            End If

                            If (Flags And C1G2.MF_FREQUENCY_mask) = C1G2.MF_FREQUENCY Then
                                Tag.Frequency = br.ReadUInt16
                            End If

                            If (Flags And C1G2.MF_TIMESTAMP_mask) = C1G2.MF_TIMESTAMP Then
                                Tag.TimeStamp = br.ReadUInt32
                            End If

                            If (Flags And C1G2.MF_BURSTCOUNT_mask) = C1G2.MF_BURSTCOUNT Then
                                ' BurstCount is no longer part of the C1G2.RFIDTag
                                Dim Temp As UInt16
                                ' The burst count is read only to move past its two bytes.
                                Temp = br.ReadUInt16
                            End If

                            If (Flags And C1G2.MF_PROTOCOL_mask) = C1G2.MF_PROTOCOL Then
                                Tag.ProtocolID = br.ReadByte
                            End If

                            If (Flags And C1G2.MF_DATA_mask) = C1G2.MF_DATA Then
                                Tag.TagDataLength = br.ReadUInt16
                                Dim num As Integer
                                ' TagData is in Words
                                num = Tag.TagDataLength \ C1G2.RFIDTag.UWORDBYTES
                                Tag.TagData = br.ReadUWordArray(num)
                            End If

                            Dim WholePacketLength As Integer
                            ' After the optional fields, each record has a 16-bit length, the PC
                            ' word, the EPC words and a 16-bit EPC CRC.
                            WholePacketLength = br.ReadUInt16
                            Tag.Gen2PC = br.ReadUInt16

                            Dim num2 As Integer
                            ' EPC words are the record length minus
                            ' SIZE_DIRECT_MSG_GET_TAGS_BUFFER_FLAG_ELEMENT_OFFSET, divided into
                            ' words. If that difference is 12 and UWORDBYTES is 2, the EPC has 6
                            ' words.
                            num2 = (WholePacketLength - MercuryRspFrame.SIZE_DIRECT_MSG_GET_TAGS_BUFFER_FLAG_ELEMENT_OFFSET) \ C1G2.RFIDTag.UWORDBYTES
                            Tag.EPC = br.ReadUWordArray(num2)
                            Tag.EPCCRC = br.ReadUInt16

                            TagList.Add(Tag)
                        End While
                    End If
                End If
            End If
            ' Success follows the status only. A True result with an empty list means the reader
            ' reported success but returned no records.
            Success = (MercuryRspFrame.STATUS_SUCCESS = Rsp.Status)
        End If

        Return Success

    End Function

#End Region

#Region "C1G2 Type Specific Direct Messages"

    ''' <summary>
    '"Purpose: Used to perform a Write action on Single Tag. The tag that is
    '" written is the one that matches the EPC configured for writing using Set
    '" Filter commands to the reader.
    '"Notes: No notes.
    '"Response Type: Tag Single Response Message
    'Byte Position   Bit Position   Length in bytes   Parameter Name   Allowed Values
    ' 1                 7-0            1             Protocol ID      MSG_ID_RESPONSE_READ_TAG_SINGLE
    ' 2-3              15-0            2             Status           Status Codes (Table 8-1)
    '4-5               15-0            2             Metadata Flags   See Metadata Flags
    '6                  7-0            1             Read Count       Number of times the tag is read/written passed or failed  0-255
    '7                 7-0             1             RSSI             Signal Strength Indication
    '8                 7-0             1             Antenna ID       Antenna ID
    '9.10             15-0             2             Frequency KHz    Frequency KHz of the Carrier under which the tag is eminated
    '11-14  31-0 (Big endian)         4             Timestamp        Timestamp based on RTC of the reader
    '15-16   15-0 (Big endian)        2             Protocol         Protocol Code of the specific protocol on the tag
    '17-18   15-0 (Big endian)        2             Tag Data Length  Tag Data Length in bytes
    '19-(n)                         (n-16) bytes   Tag Data         Tag Data of length Tag Data Length
    ''' </summary>
    ''' <param name="WordPointer">What WordPointer to write to</param>
    ''' <param name="Bank">Which Membank to write to</param>
    ''' <param name="AccessPassword">The Access Password</param>
    ''' <param name="TagFilter">The Tag Filter to use</param>
    ''' <param name="Data">What data to write</param>
    ''' <returns>True if communication was successful</returns>
    ''' <remarks>Does not have to set the tagfilter, however, it should be set before here.  </remarks>
    Public Function C1G2WriteMemoryBank(ByVal WordPointer As UInt32, ByVal Bank As C1G2.MemoryBank, ByVal AccessPassword As UInt32, ByVal TagFilter As SelectFilter, ByVal Data() As UInt16) As Boolean
        ' An undefined bank value throws before anything is built or sent.
        If [Enum].IsDefined(GetType(C1G2.MemoryBank), Bank) = False Then Throw New ArgumentOutOfRangeException("Bank", PARAM_INVALID)

        Dim Success As Boolean = False
        Dim Cmd As MercuryCmdFrame
        Cmd = New MercuryCmdFrame(MercuryCmdFrame.OP_DIRECT_MSG_WRITE_TAG_DATA_FLAG)
        Dim Rsp As MercuryRspFrame = Nothing

        ' Put together our payload
        Dim bw As New ByteWriter()
        bw.WriteUInt16(C1G2.MF_HEX) ' unsigned short metaDataFlags. For Direct Messaging MF_HEX must be set
        ' The option byte is always sent. The filter bytes follow the password only when the
        ' filter asks for them. TagFilter must not be Nothing, since its members are read here.
        bw.WriteByte(TagFilter.SelectOptions) ' optionSelect
        bw.WriteUInt32(WordPointer)
        bw.WriteByte(Bank)
        bw.WriteUInt32(AccessPassword)
        If TagFilter.HasFrameData Then bw.WriteBytes(TagFilter.GetDataForFrame())
        ' The data words come last, with no count. The reader takes the word count from the frame
        ' length.
        bw.WriteUInt16(Data)
        Cmd.Payload = bw.ToBytes

        'Go and send the message
        If TxCmdRxRsp(Cmd, Rsp) Then
            Success = (MercuryRspFrame.STATUS_SUCCESS = Rsp.Status)
        End If

        Return Success

    End Function

    ''' <summary>
    '"Purpose: Used to perform a write action on a Single tag. The Single tag that
    ' Is written is the one that matches one of the following:
    ' 1. EPC configured for read using Set Filter commands to the reader.
    ' OR
    ' 2. Single tag which is configured as the only tag in the inventory list.
    ' OR
    ' 3. First tag the reader finds in its inventory list without regard to any
    ' specific tag id.
    '"Notes: No notes.
    '"Response Type: Tag Single Response Message
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function C1G2WriteMemoryBank(ByVal WordPointer As UInt32,
                                          ByVal Bank As C1G2.MemoryBank,
                                          ByVal AccessPassword As UInt32,
                                          ByVal Data() As UInt16) As Boolean

        If [Enum].IsDefined(GetType(C1G2.MemoryBank), Bank) = False Then Throw New ArgumentOutOfRangeException("Bank", PARAM_INVALID)

        Dim Success As Boolean = False
        Dim Cmd As MercuryCmdFrame
        Cmd = New MercuryCmdFrame(MercuryCmdFrame.OP_DIRECT_MSG_WRITE_TAG_DATA_WITH_SINGULATION_FLAG)
        Dim Rsp As MercuryRspFrame = Nothing

        ' Put together our payload
        Dim bw As New ByteWriter()
        bw.WriteUInt16(C1G2.MF_HEX) ' unsigned short metaDataFlags. For Direct Messaging MF_HEX must be set
        ' A zero option byte, and no filter bytes follow the password.
        bw.WriteByte(0)
        bw.WriteUInt32(WordPointer)
        bw.WriteByte(Bank)
        bw.WriteUInt32(AccessPassword)
        bw.WriteUInt16(Data)
        Cmd.Payload = bw.ToBytes

        'Go and send the message
        If TxCmdRxRsp(Cmd, Rsp) Then
            Success = (MercuryRspFrame.STATUS_SUCCESS = Rsp.Status)
        End If

        Return Success

    End Function

    ''' <summary>
    '"Purpose: Used to write a EPC and perform a Write action on a Single tag. The
    '" Single tag that is written is the one that matches one of the following:
    '" 1. EPC configured for read using Set Filter commands to the reader.
    '" OR
    '" 2. The tag whose CRC matches the CRC being written to.
    '" OR
    '" 3. First tag the reader encounters in its known tag list populated by the linkProfile.
    '"Notes: No notes.
    '"Response Type: Tag Single Response Message
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function C1G2WriteTagEPC(ByVal EPCData() As UInt16, ByVal Timeout_ms As UInt16) As Boolean
        Dim Success As Boolean = False
        Dim Cmd As MercuryCmdFrame
        Cmd = New MercuryCmdFrame(MercuryCmdFrame.OP_DIRECT_MSG_WRITE_TAG_EPC_FLAG)
        Dim Rsp As MercuryRspFrame = Nothing

        ' Put together our payload
        Dim bw As New ByteWriter()
        ' Unlike the memory-bank writes, the timeout comes first, before the metadata flags. The
        ' host waits this timeout plus DEFAULTTIMEOUT.
        bw.WriteUInt16(Timeout_ms) ' timeout 2 bytes
        bw.WriteUInt16(C1G2.MF_HEX) ' unsigned short metaDataFlags. For Direct Messaging MF_HEX must be set
        bw.WriteUInt16(EPCData)
        Cmd.Payload = bw.ToBytes

        'Go and send the message
        If TxCmdRxRsp(Cmd, Rsp, Timeout_ms + DEFAULTTIMEOUT) Then
            Success = (MercuryRspFrame.STATUS_SUCCESS = Rsp.Status)
        End If

        Return Success

    End Function

    ''' <summary>
    '"Purpose: Used to perform a Kill action on the Single Tag. The tag that is
    '" killed is the one that matches the EPC configured for killing using Set
    '" Filter commands to the reader.
    '"Notes: "For M5e-Compact, you must have at least one EPC in the Protocol
    '" Filter List.
    '"Response Type: Tag Single Response Message
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function C1G2KillTag(ByVal KillPassword As UInt32, ByVal TagFilter As SelectFilter) As Boolean
        Dim Success As Boolean = False
        Dim Cmd As MercuryCmdFrame
        Cmd = New MercuryCmdFrame(MercuryCmdFrame.OP_DIRECT_MSG_KILL_TAG_FLAG)
        Dim Rsp As MercuryRspFrame = Nothing

        ' Put together our payload
        Dim bw As New ByteWriter()
        bw.WriteUInt16(C1G2.MF_HEX) ' unsigned short metaDataFlags. For Direct Messaging MF_HEX must be set
        ' Order is flags, option byte, kill password, a reserved zero byte, then the optional
        ' filter bytes. TagFilter must not be Nothing.
        bw.WriteByte(TagFilter.SelectOptions)
        bw.WriteUInt32(KillPassword)
        bw.WriteByte(0) ' Reserved
        If TagFilter.HasFrameData Then bw.WriteBytes(TagFilter.GetDataForFrame())
        Cmd.Payload = bw.ToBytes

        'Go and send the message
        If TxCmdRxRsp(Cmd, Rsp) Then
            Success = (MercuryRspFrame.STATUS_SUCCESS = Rsp.Status)
        End If

        Return Success

    End Function

#End Region

#Region "Set Single Tag Direct Messages"

    ''' <summary>
    '* Purpose: To set the tx and rx antenna ports that will be used on operation on single tag
    '* singulation commands.
    '* Port enables are configured at host layers.This command gives the option of a mutually exclusive
    '* choice between ports in single tag operations like tag read, tag write and tag kill. Only one port can
    '* be selected at a time. If the host sets 2 or more antennas for the same port type in the same mode of
    '* operation the setting will be ignored.
    '* Notes : No Notes.
    '* Parameters:
    '* (p)MercuryCmdFrame.OP_DIRECT_MSG_SET_SINGLE_TAG_PROTOCOL uByte txPort;
    '* (p)MercuryCmdFrame.OP_DIRECT_MSG_SET_SINGLE_TAG_PROTOCOL uByte rxPort;
    ''' </summary>
    ''' <param name="TxPort"></param>
    ''' <param name="RxPort"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SetSingleTagAntennaPort(ByVal TxPort As Antennas, ByVal RxPort As Antennas) As Boolean

        Dim Success As Boolean = False
        Dim Cmd As MercuryCmdFrame
        Cmd = New MercuryCmdFrame(MercuryCmdFrame.OP_DIRECT_MSG_SET_SINGLE_ANT_PORT_FLAG)
        Dim Rsp As MercuryRspFrame = Nothing

        Dim bw As New RenleTro.Utility.ByteWriter(False) ' Big Endian
        ' A leading zero byte, then the transmit and receive ports, each as one byte.
        bw.WriteByte(0)
        bw.WriteByte(TxPort)
        bw.WriteByte(RxPort)
        Cmd.Payload = bw.ToBytes

        'Go and send the message
        If TxCmdRxRsp(Cmd, Rsp) Then
            Success = (Rsp.Status = MercuryRspFrame.STATUS_SUCCESS)
        End If

        Return Success

    End Function

    ''' <summary>
    '"Purpose: This command can be used for the host to select the TXPort and the
    '" RXPort for performing RF operations on multiple tags.
    '"Notes: No Notes.
    '" Parameters:
    '"MercuryCmdFrame.OP_DIRECT_MSG_SET_MULT_TAGS_PROTOCOL uByte txPort;
    ''" Speicifies the TXPort on which the Multiple Tag RF operations shall be performed.
    '"MercuryCmdFrame.OP_DIRECT_MSG_SET_MULT_TAGS_PROTOCOL uByte rxPort;
    ''' Specifies the RXPort on which the Multiple Tag RF operations shall be performed.
    ''' </summary>
    ''' <param name="TxPort"></param>
    ''' <param name="RxPort"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SetMultiTagAntennaPort(ByVal TxPort As Antennas, ByVal RxPort As Antennas) As Boolean

        Dim Success As Boolean = False
        Dim Cmd As MercuryCmdFrame
        Cmd = New MercuryCmdFrame(MercuryCmdFrame.OP_DIRECT_MSG_SET_MULT_TAGS_ANT_PORT_FLAG)
        Dim Rsp As MercuryRspFrame = Nothing

        Dim bw As New ByteWriter(False) ' Big Endian
        ' Same three-byte layout as SetSingleTagAntennaPort: a zero byte, then the transmit and
        ' receive ports.
        bw.WriteByte(0)
        bw.WriteByte(TxPort)
        bw.WriteByte(RxPort)
        Cmd.Payload = bw.ToBytes

        'Go and send the message
        If TxCmdRxRsp(Cmd, Rsp) Then
            Success = (Rsp.Status = MercuryRspFrame.STATUS_SUCCESS)
        End If

        Return Success

    End Function

    ''' <summary>
    '"Purpose: Used by the host to explicitly set the TX power level to be used
    '" during singulation of the Single Tag read. The Single tag that is read is 
    '" the one that matches the EPC configured for reading using Set Filter 
    '" commands to the reader.
    '"Notes: No notes.
    '"Response Type: No Response
    ''' </summary>
    ''' <param name="TxPower_cdBm"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SetReadTxPower(ByVal TxPower_cdBm As UInt16) As Boolean

        Dim Success As Boolean = False
        Dim Cmd As MercuryCmdFrame
        Cmd = New MercuryCmdFrame(MercuryCmdFrame.OP_DIRECT_MSG_SET_READ_TX_PWR_FLAG)
        Dim Rsp As MercuryRspFrame = Nothing

        Dim bw As New ByteWriter(False) ' Big Endian
        ' Sent as a 16-bit value without any range check on the host side.
        bw.WriteUInt16(TxPower_cdBm)
        Cmd.Payload = bw.ToBytes

        'Go and send the message
        If TxCmdRxRsp(Cmd, Rsp) Then
            Success = (Rsp.Status = MercuryRspFrame.STATUS_SUCCESS)
        End If

        Return Success

    End Function

    ''' <summary>
    '"Purpose: Used by the host to explicitly set the TX power level to be used
    '" during Singulation of the Single Tag Write.
    '"Notes: No notes.
    '"Response Type: No Response
    ''' </summary>
    ''' <param name="TxPower_cdBm"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SetWriteTxPower(ByVal TxPower_cdBm As UInt16) As Boolean

        Dim Success As Boolean = False
        Dim Cmd As MercuryCmdFrame
        Cmd = New MercuryCmdFrame(MercuryCmdFrame.OP_DIRECT_MSG_SET_WRITE_TX_PWR_FLAG)
        Dim Rsp As MercuryRspFrame = Nothing

        Dim bw As New ByteWriter(False) ' Big Endian
        bw.WriteUInt16(TxPower_cdBm)
        Cmd.Payload = bw.ToBytes

        'Go and send the message
        If TxCmdRxRsp(Cmd, Rsp) Then
            Success = (Rsp.Status = MercuryRspFrame.STATUS_SUCCESS)
        End If

        Return Success

    End Function

    ''' <summary>
    '"Purpose: Used by the host to set the select the RFID protocol upon which the
    '" host will perform the read and writes.
    '"Notes: "User can call Get Available Protocols to retrieve list of protocols
    '" available in the Reader.
    '"Response Type: No Response
    ''' </summary>
    ''' <param name="CurrentProtocol"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SetCurrentTagProtocol(ByVal CurrentProtocol As UInt16) As Boolean


        Dim Success As Boolean = False
        Dim Cmd As MercuryCmdFrame
        Cmd = New MercuryCmdFrame(MercuryCmdFrame.OP_DIRECT_MSG_SET_CURRENT_PROTOCOL)
        Dim Rsp As MercuryRspFrame = Nothing

        Dim bw As New ByteWriter(False) ' Big Endian
        bw.WriteUInt16(CurrentProtocol)
        Cmd.Payload = bw.ToBytes

        'Go and send the message
        If TxCmdRxRsp(Cmd, Rsp) Then
            Success = (Rsp.Status = MercuryRspFrame.STATUS_SUCCESS)
        End If

        Return Success

    End Function

#End Region
#Region "Set Global Direct Messages"

    ''' <summary>
    '"Purpose: Used to configure the Frequency Hop Sequence.
    '"Notes: No notes.
    '"Response Type: No Response
    '(p)MercuryCmdFrame.OP_DIRECT_MSG_SET_FREQ_HOP_TABLE uByte   hopTable[MercuryCmdFrame.HOP_TABLE_MAX_FREQS * MercuryCmdFrame.UWORDBYTES]
    '"where hopTable [index] specifies the kHz of the special hop table.
    '"Leftshift into hopTable started at index = 0.
    '"For specifications on length of hopTable see "Table 67: Reader Responses to Errors:
    '"Invalid Data", a well as Section 7.3 M5e_Compact RF Usage and Guidelines on 
    '"page 74.
    ''' </summary>
    ''' <param name="HopTable"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SetFrequencyHopTable(ByVal HopTable() As UInt32) As Boolean
        Dim Success As Boolean = False
        Dim Cmd As MercuryCmdFrame
        Cmd = New MercuryCmdFrame(MercuryCmdFrame.OP_DIRECT_MSG_SET_FREQ_HOP_TABLE)
        Dim Rsp As MercuryRspFrame = Nothing

        ' The length is checked before anything is sent, and an oversized table throws. An empty
        ' array passes and sends an empty payload. A Nothing table throws on .Length.
        If HopTable.Length > MercuryCmdFrame.HOP_TABLE_MAX_FREQS Then Throw New ArgumentOutOfRangeException("HopTable", HOP_TABLE_EXCEEDED)

        Dim bw As New ByteWriter(False) ' Big Endian
        ' Each frequency goes out as 4 bytes, so the payload is 4 bytes per entry.
        bw.WriteUInt32Array(HopTable)
        Cmd.Payload = bw.ToBytes

        'Go and send the message
        If TxCmdRxRsp(Cmd, Rsp) Then
            Success = (Rsp.Status = MercuryRspFrame.STATUS_SUCCESS)
        End If

        Return Success

    End Function

    ''' <summary>
    '"Purpose: Used to dictate how long the current frequency shall remain selected.
    '"Note: Applicable only for Hopping regions 4,6,7,8,9,11,12 and 15.
    ''' </summary>
    ''' <param name="RegulatoryHopTime_ms"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SetRegulatoryHopTime(ByVal RegulatoryHopTime_ms As UInt32) As Boolean

        Dim Success As Boolean = False
        Dim Cmd As MercuryCmdFrame
        Cmd = New MercuryCmdFrame(MercuryCmdFrame.OP_DIRECT_MSG_SET_LBT_TIME_FLAG)
        Dim Rsp As MercuryRspFrame = Nothing

        Dim bw As New ByteWriter(False) ' Big Endian
        ' A leading zero byte, then the 32-bit time.
        bw.WriteByte(0)
        bw.WriteUInt32(RegulatoryHopTime_ms)
        Cmd.Payload = bw.ToBytes

        'Go and send the message
        If TxCmdRxRsp(Cmd, Rsp) Then
            Success = (Rsp.Status = MercuryRspFrame.STATUS_SUCCESS)
        End If

        Return Success

    End Function

    ''' <summary>
    '"Purpose: Used to configure a specific General Purpose Output to either 1 or 0.
    '" Note that all pins are configured as general I/O pins.
    '"Notes: No notes.
    '"Response Type: No Response
    ''' </summary>
    ''' <param name="Output"></param>
    ''' <param name="Value"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SetUserGPOutputs(ByVal Output As GPOutput, ByVal Value As Boolean) As Boolean

        Dim Success As Boolean = False
        Dim Cmd As MercuryCmdFrame
        Cmd = New MercuryCmdFrame(MercuryCmdFrame.OP_DIRECT_MSG_SET_USER_GPIO_OUTPUTS)
        Dim Rsp As MercuryRspFrame = Nothing

        Dim bw As New ByteWriter(False) ' Big Endian
        bw.WriteByte(Output)
        ' One byte selects the output and the Boolean follows as its level.
        bw.WriteBoolean(Value)
        Cmd.Payload = bw.ToBytes

        'Go and send the message
        If TxCmdRxRsp(Cmd, Rsp) Then
            Success = (Rsp.Status = MercuryRspFrame.STATUS_SUCCESS)
        End If

        Return Success

    End Function

    ''' <summary>
    '"Purpose: Used to read the current state of the General Purpose Outputs.
    '" Note that all pins are configured as general I/O pins.
    '"Notes: No notes.
    ''' </summary>
    ''' <param name="Outputs"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetUserGPOutputs(ByRef Outputs() As Boolean) As Boolean

        Dim Success As Boolean = False
        Dim Cmd As MercuryCmdFrame
        Cmd = New MercuryCmdFrame(MercuryCmdFrame.OP_DIRECT_MSG_GET_USER_GPIO_OUTPUTS)
        Dim Rsp As MercuryRspFrame = Nothing

        'Go and send the message
        If TxCmdRxRsp(Cmd, Rsp) Then
            If Rsp IsNot Nothing Then
                If Rsp.Payload.Length = MercuryRspFrame.SIZE_DIRECT_MSG_GET_USER_GPIO_OUTPUTS_RSP Then
                    Dim br As New ByteReader(Rsp.Payload)
                    ' A new array is sized from the response-size constant. Only the PIN_GP_00 and
                    ' PIN_GP_01 entries are filled, in that read order, and any others stay False.
                    ReDim Outputs(MercuryRspFrame.SIZE_DIRECT_MSG_GET_USER_GPIO_OUTPUTS_RSP - 1)
                    Outputs(PIN_GP_00) = br.ReadBoolean
                    Outputs(PIN_GP_01) = br.ReadBoolean
                End If
            End If
            Success = (MercuryRspFrame.STATUS_SUCCESS = Rsp.Status)
        End If

        Return Success

    End Function

    ''' <summary>
    '"Purpose: Used for configuring the reader to use it within regions with
    '" different regulations and licensing terms.
    '"Notes: "Call Set Read Tx Power or Set Write Tx Power after inserting
    '" the Set Current Region command, with new power. The current region is
    '" also reset during reset.
    '" 
    '"Response Type: No Response
    ''' </summary>
    ''' <param name="Region"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SetCurrentRegion(ByVal Region As RegionCodes) As Boolean

        Dim Success As Boolean = False
        Dim Cmd As MercuryCmdFrame
        Cmd = New MercuryCmdFrame(MercuryCmdFrame.OP_DIRECT_MSG_SET_CURRENT_REGION_FLAG)
        Dim Rsp As MercuryRspFrame = Nothing

        Dim bw As New ByteWriter(False) ' Big Endian
        bw.WriteByte(Region)
        Cmd.Payload = bw.ToBytes

        'Go and send the message
        If TxCmdRxRsp(Cmd, Rsp) Then
            Success = (Rsp.Status = MercuryRspFrame.STATUS_SUCCESS)
        End If

        Return Success

    End Function

    ''' <summary>
    '''Purpose: Use the command to set the power state.
    '"Notes: By just checking the Short Range Mode to reduce the size of watt output.
    '" No Notes.
    '"Response Type: No Response
    ''' </summary>
    ''' <param name="PMode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SetPowerMode(ByVal PMode As PowerMode) As Boolean

        Dim Success As Boolean = False
        Dim Cmd As MercuryCmdFrame
        Cmd = New MercuryCmdFrame(MercuryCmdFrame.OP_DIRECT_MSG_SET_POWERMODE_FLAG)
        Dim Rsp As MercuryRspFrame = Nothing

        Dim bw As New ByteWriter(False) ' Big Endian
        bw.WriteByte(PMode)
        Cmd.Payload = bw.ToBytes

        'Go and send the message
        If TxCmdRxRsp(Cmd, Rsp) Then
            Success = (Rsp.Status = MercuryRspFrame.STATUS_SUCCESS)
        End If

        Return Success

    End Function

    ''' <summary>
    '"Purpose: Used to set the user mode of the Mercury Firmware.
    '"Notes: This can also be used to see if the reader is used in auto mode or Manual mode.
    '"Response Type: No Response
    ''' </summary>
    ''' <param name="Mode"></param>
    ''' <returns></returns>
    ''' <remarks>Tells the reader to set it's own configuration</remarks>
    Public Function SetUserMode(ByVal Mode As UserMode) As Boolean
        Dim Success As Boolean = False
        Dim Cmd As MercuryCmdFrame
        Cmd = New MercuryCmdFrame(MercuryCmdFrame.OP_DIRECT_MSG_SET_USER_MODE_FLAG)
        Dim Rsp As MercuryRspFrame = Nothing

        ' The deprecated mode is refused before anything is sent.
        If Mode = AUTO_MODE_DEPRECATED Then Throw New ArgumentException(DEPRECATED_MODE, "Mode")

        Dim bw As New ByteWriter(False) ' Big Endian
        bw.WriteByte(Mode)
        Cmd.Payload = bw.ToBytes

        'Go and send the message
        If TxCmdRxRsp(Cmd, Rsp) Then
            Success = (Rsp.Status = MercuryRspFrame.STATUS_SUCCESS)
        End If

        Return Success

    End Function

    ''' <summary>
    '"Purpose: Set Reader level configuration codes
    '"Notes: No notes.
    '"Response Type: No Response
    '' Value is actually defined based on the configuration code
    '' If the value sent to the configuration code is not valid, 
    '' the system shall send the response MSG_ID_RESPONSE_SET_READER_PARAMETER_FLAG 
    '' with the value 0x7F for the length of the valid value that the code accepts.
    '' If the code accepts null length value, then it shall be treated as 0-length. 
    ''' </summary>
    ''' <param name="ConfigCode"></param>
    ''' <param name="Value"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SetReaderConfiguration(ByVal ConfigCode As ReaderConfigCode, ByVal Value As Byte) As Boolean

        Dim Success As Boolean = False
        Dim Cmd As MercuryCmdFrame
        Cmd = New MercuryCmdFrame(MercuryCmdFrame.OP_DIRECT_MSG_SET_READER_PARAMETER_FLAG)
        Dim Rsp As MercuryRspFrame = Nothing

        Dim bw As New ByteWriter(False) ' Big Endian
        ' A leading zero byte, then the configuration code and its one-byte value.
        bw.WriteByte(0)
        bw.WriteByte(ConfigCode)
        bw.WriteByte(Value)
        Cmd.Payload = bw.ToBytes

        'Go and send the message
        If TxCmdRxRsp(Cmd, Rsp) Then
            Success = (Rsp.Status = MercuryRspFrame.STATUS_SUCCESS)
        End If

        Return Success

    End Function

    ''' <summary>
    '"Purpose: Set entries in lookup table in RAM for reader level and protocol level
    '" user configurable constants.
    '"Notes: No notes.
    '"Typical Usage: Set command is called with code, param and value to set the
    '" value at the location provided in the code.
    '"Parameters: To set a protocol value, use the set command as follows:
    '" code              param         value (if required)
    'Some Protocol value codes include:
    '' ISO18000_6B_EPC            params not needed                            values not needed
    '' ISO18000_6B_TAGTYPE        params not needed                            values not needed
    '' ISO18000_6B_READ           Read Start Address in Words (0-255)          Read Word Count (0-16)
    '' ISO18000_6B_WRITE          Write Start Address in Words (0-255)         Write Word Count (0-16)
    '' ISO18000_6B_LOCK           Address in Words (0-255)                     not needed
    '' EPC_G2_TARI                Reader State [ INVENTORY | READ/WRITE ]      Table 5.467 (Uplink Frequency)
    '' EPC_G2_UPLINKFREQ          Reader State [ INVENTORY | READ/WRITE ]      Table 5.466
    '' EPC_G2_MODULATION          Reader State [ INVENTORY | READ/WRITE ]      Table 5.464 Duty Cycle
    '' EPC_G2_MILLERM             Reader State [ INVENTORY | READ/WRITE ]      Table 5.465 Reader to Tag Link Rate
    '' EPC_G2_ACCESS_PASSWORD     params not needed                            4 Bytes (value & 0xFF value & 0xFF00value & 0xFF0000 value & 0xFF000000
    '' EPC_G2_Q_PARMS             Protocol parameter to be used for Q-param   
    '' EPC_G2_BLF                 Reader to Tag Link Rate
    '' EPC_G2_FORWARD_LINK_MOD_TYPE    0 – DSB-ASK   1 – SSB-ASK  2 – PR-ASK
    ''' </summary>
    ''' <param name="Protocol"></param>
    ''' <param name="Parameter"></param>
    ''' <param name="ParamOption"></param>
    ''' <param name="Value"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SetProtocolConfiguration(ByVal Protocol As ProtocolValue, ByVal Parameter As Byte, ByVal ParamOption As Byte?, ByVal Value As Byte?) As Boolean
        Dim Success As Boolean = False
        Dim Cmd As MercuryCmdFrame
        Cmd = New MercuryCmdFrame(MercuryCmdFrame.OP_DIRECT_MSG_SET_PROTOCOL_PARAM_FLAG)
        Dim Rsp As MercuryRspFrame = Nothing

        Dim bw As New ByteWriter(False) ' Big Endian
        bw.WriteByte(Protocol)
        bw.WriteByte(Parameter)
        ' Optional bytes are written only when present, and the reader sees only their position.
        ' With ParamOption Nothing and Value 5 the payload is Protocol, Parameter, 5, so 5 lands
        ' where an option would be.
        If ParamOption.HasValue Then
            bw.WriteByte(ParamOption.Value)
        End If
        If Value.HasValue Then
            bw.WriteByte(Value.Value)
        End If
        Cmd.Payload = bw.ToBytes

        'Go and send the message
        If TxCmdRxRsp(Cmd, Rsp) Then
            Success = (Rsp.Status = MercuryRspFrame.STATUS_SUCCESS)
        End If

        Return Success

    End Function


    ''' <summary>
    '"Purpose: This command is used by the OEM to retrieve the hardware version
    '" number.
    '"Notes: This command needs to be implemented for both the normal and the
    '" Mercury enhanced modes of the M5. This command can be called
    '" anytime by the OEM to get information about the reader revision and
    '" firmware version. If hardware or software changes are made, it is
    '" recommended that the OEM employ a master switch based on firmware
    '" revisions rather than hardware version numbers.
    '"Response Type: Data Frame
    '"Parameters:
    '(p)MercuryCmdFrame.OP_DIRECT_MSG_GET_READER_PARAMETER byte getConstParam = MercuryCmdFrame.GET_VERSION_PARAM;
    ''' </summary>
    ''' <param name="Data"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetHardwareVersion(ByRef Data As Byte()) As Boolean
        Dim Success As Boolean = False
        Dim Cmd As MercuryCmdFrame
        Cmd = New MercuryCmdFrame(MercuryCmdFrame.OP_DIRECT_MSG_GET_READER_PARAMETER_FLAG)
        Dim Rsp As MercuryRspFrame = Nothing

        Dim bw As New ByteWriter(False) ' Big Endian
        bw.WriteByte(0)
        bw.WriteByte(GET_VERSION_PARAM)
        Cmd.Payload = bw.ToBytes

        'Go and send the message
        If TxCmdRxRsp(Cmd, Rsp) Then
            ' The raw payload is returned unparsed, and it is assigned whenever a response
            ' arrived, even with an error status.
            Data = Rsp.Payload
            Success = (Rsp.Status = MercuryRspFrame.STATUS_SUCCESS)
        End If

        Return Success

    End Function

    ''' <summary>
    '"Purpose: To inform the OEM about the port connection, i.e., which TXPort
    '" and RXPort are selected.
    '"Notes: No Notes
    ''' </summary>
    ''' <param name="TxPort"></param>
    ''' <param name="RxPort"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetAntennaConfiguration(ByRef TxPort As Antennas, ByRef RxPort As Antennas) As Boolean
        Dim Success As Boolean = False
        Dim Cmd As MercuryCmdFrame
        Cmd = New MercuryCmdFrame(MercuryCmdFrame.OP_DIRECT_MSG_GET_READER_PARAMETER_FLAG)
        Dim Rsp As MercuryRspFrame = Nothing

        Dim bw As New ByteWriter(False) ' Big Endian
        bw.WriteByte(GET_CONNECTED_PORTS_PARAM)
        bw.WriteByte(TxPort)
        bw.WriteByte(RxPort)
        Cmd.Payload = bw.ToBytes

        'Go and send the message
        If TxCmdRxRsp(Cmd, Rsp) Then
            ' The reply holds the selected transmit and receive ports.
            If Rsp.Payload.Length = 2 Then
                TxPort = CType(Rsp.Payload(0), Antennas)
                RxPort = CType(Rsp.Payload(1), Antennas)
            End If
            Success = (Rsp.Status = MercuryRspFrame.STATUS_SUCCESS)
        End If

        Return Success

    End Function

    ''' <summary>
    '"Purpose: Used to get the Tx power used for the current session.
    '" Note not the current reading power when singulating the tag.       
    '"Notes: No notes.
    ''' </summary>
    ''' <param name="TxPower_cdBm"></param>
    ''' <returns></returns>
    ''' <remarks>Read Only</remarks>
    Public Function GetReadTxPower(ByRef TxPower_cdBm As UInt16) As Boolean

        Dim Success As Boolean = False
        Dim Cmd As MercuryCmdFrame
        Cmd = New MercuryCmdFrame(MercuryCmdFrame.OP_DIRECT_MSG_GET_READER_PARAMETER_FLAG)
        Dim Rsp As MercuryRspFrame = Nothing

        Dim bw As New ByteWriter(False) ' Big Endian
        bw.WriteByte(GET_READ_TX_POWER_PARAM)
        Cmd.Payload = bw.ToBytes

        'Go and send the message
        If TxCmdRxRsp(Cmd, Rsp) Then
            If Rsp IsNot Nothing Then
                If Rsp.Payload.Length = MercuryRspFrame.SIZE_DIRECT_MSG_GET_READER_PARAMETER_TXPOWER_RSP Then
                    Dim br As New ByteReader(Rsp.Payload)
                    ' The first byte is a parameter type. When it is CODE_DIAGNOSTIC_PARAMETER,
                    ' two 16-bit bounds follow, and they are read but not returned.
                    Dim ParamType As Byte = br.ReadByte
                    TxPower_cdBm = br.ReadUInt16
                    If ParamType = CODE_DIAGNOSTIC_PARAMETER Then
                        Dim LowBound = br.ReadUInt16
                        Dim HighBound = br.ReadUInt16
                    End If
                End If
            End If
            Success = (MercuryRspFrame.STATUS_SUCCESS = Rsp.Status)
        End If

        Return Success

    End Function

    ''' <summary>
    '"Purpose: Used to get the Tx power used for writing.
    '"Notes: No notes
    ''' </summary>
    ''' <param name="TxPower_cdBm"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetWriteTxPower(ByRef TxPower_cdBm As UInt16) As Boolean

        Dim Success As Boolean = False
        Dim Cmd As MercuryCmdFrame
        Cmd = New MercuryCmdFrame(MercuryCmdFrame.OP_DIRECT_MSG_GET_READER_PARAMETER_FLAG)
        Dim Rsp As MercuryRspFrame = Nothing

        Dim bw As New ByteWriter(False) ' Big Endian
        bw.WriteByte(GET_WRITE_TX_POWER_PARAM)
        Cmd.Payload = bw.ToBytes

        'Go and send the message
        If TxCmdRxRsp(Cmd, Rsp) Then
            If Rsp IsNot Nothing Then
                ' Longer payloads are accepted here, which leaves room for the diagnostic bounds
                ' after the power value.
                If Rsp.Payload.Length >= MercuryRspFrame.SIZE_DIRECT_MSG_GET_READER_PARAMETER_TXPOWER_RSP Then
                    Dim br As New ByteReader(Rsp.Payload)
                    Dim ParamType As Byte = br.ReadByte
                    TxPower_cdBm = br.ReadUInt16
                    If ParamType = CODE_DIAGNOSTIC_PARAMETER Then
                        Dim LowBound = br.ReadUInt16
                        Dim HighBound = br.ReadUInt16
                    End If
                End If
            End If
            Success = (MercuryRspFrame.STATUS_SUCCESS = Rsp.Status)
        End If

        Return Success

    End Function

    ''' <summary>
    '"Purpose: Used to obtain the current tag protocol of the reader.
    '"Notes: No notes
    ''' </summary>
    ''' <param name="CurrentProtocol"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetCurrentTagProtocol(ByRef CurrentProtocol As ApplicationProtocol) As Boolean

        Dim Success As Boolean = False
        Dim Cmd As MercuryCmdFrame
        Cmd = New MercuryCmdFrame(MercuryCmdFrame.OP_DIRECT_MSG_GET_READER_PARAMETER_FLAG)
        Dim Rsp As MercuryRspFrame = Nothing
        Cmd.Payload = New Byte() {GET_CURRENT_PROTOCOL_PARAM}

        'Go and send the message
        If TxCmdRxRsp(Cmd, Rsp) Then
            If Rsp IsNot Nothing Then
                If Rsp.Payload.Length = MercuryRspFrame.SIZE_DIRECT_MSG_GET_READER_PARAMETER_PROTO_RSP Then
                    Dim br As New ByteReader(Rsp.Payload)
                    ' The first 16 bits are taken as the protocol code. CurrentProtocol is
                    ' unchanged on a length mismatch.
                    CurrentProtocol = br.ReadUInt16
                End If
            End If
            Success = (MercuryRspFrame.STATUS_SUCCESS = Rsp.Status)
        End If

        Return Success

    End Function


    ''' <summary>
    '"Purpose: Used to obtain the current frequency hop table.
    '"Notes: No notes.
    '"where hopTable [index] specifies the kHz of the special hop table.
    ''' </summary>
    ''' <param name="HopTable"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetFrequencyHopTable(ByRef HopTable() As UInt32) As Boolean
        Dim Success As Boolean = False
        Dim Cmd As MercuryCmdFrame
        Cmd = New MercuryCmdFrame(MercuryCmdFrame.OP_DIRECT_MSG_GET_READER_PARAMETER_FLAG)
        Dim Rsp As MercuryRspFrame = Nothing

        ' HopTable is Nothing unless a response arrived.
        HopTable = Nothing

        'Go and send the message
        If TxCmdRxRsp(Cmd, Rsp) Then
            If Rsp IsNot Nothing Then
                '' Returns hopTable [index]
                Dim br As New ByteReader(Rsp.Payload)
                ' Each hop entry is 4 bytes and any remainder is dropped. A 50-byte payload gives
                ' 12 entries with 2 bytes unread.
                HopTable = br.ReadUInt32Array(Rsp.Payload.Length \ 4)
            End If
            Success = (MercuryRspFrame.STATUS_SUCCESS = Rsp.Status)
        End If

        Return Success

    End Function


    ''' <summary>
    '"Purpose: Used to get the LBT time of the reader.
    '"Notes: No notes.
    '"Response Type: No Response
    '(p)MercuryCmdFrame.OP_DIRECT_MSG_GET_READER_PARAMETER byte getConstParam = MercuryCmdFrame.GET_LBT_TIME_PARAM;
    ''' </summary>
    ''' <param name="RegulatoryHopTime_ms"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetRegulatoryHopTime(ByRef RegulatoryHopTime_ms As UInt32) As Boolean

        Dim Success As Boolean = False
        Dim Cmd As MercuryCmdFrame
        Cmd = New MercuryCmdFrame(MercuryCmdFrame.OP_DIRECT_MSG_GET_READER_PARAMETER_FLAG)
        Dim Rsp As MercuryRspFrame = Nothing

        Dim bw As New ByteWriter(False) ' Big Endian
        bw.WriteByte(GET_LBT_TIME_PARAM)
        Cmd.Payload = bw.ToBytes

        'Go and send the message
        If TxCmdRxRsp(Cmd, Rsp) Then
            If Rsp IsNot Nothing Then
                If Rsp.Payload.Length = SIZE_DIRECT_MSG_GET_LBT_TIME_RSP Then
                    Dim br As New ByteReader(Rsp.Payload)
                    ' The leading parameter-type byte is skipped. The following 32 bits are the
                    ' time.
                    Dim ParamType As Byte = br.ReadByte
                    RegulatoryHopTime_ms = br.ReadUInt32
                End If
            End If
            Success = (MercuryRspFrame.STATUS_SUCCESS = Rsp.Status)
        End If

        Return Success

    End Function

    ''' <summary>
    '"Purpose: Used by host to get the general purpose Input pins 1 & 2. Value 1 or 0
    '" can be obtained by executing the GET_USER_GPIO_INPUT_FLAG command.
    '"Response Type: No Response
    ''' </summary>
    ''' <param name="Input1"></param>
    ''' <param name="Input2"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetUserGPInputs(ByRef Input1 As Boolean, ByRef Input2 As Boolean) As Boolean

        Dim Success As Boolean = False
        Dim Cmd As MercuryCmdFrame
        Cmd = New MercuryCmdFrame(MercuryCmdFrame.OP_DIRECT_MSG_GET_USER_GPIO_INPUTS)
        Dim Rsp As MercuryRspFrame = Nothing

        ' Both inputs read False unless a response of the expected size arrives.
        Input1 = False
        Input2 = False

        'Go and send the message
        If TxCmdRxRsp(Cmd, Rsp) Then
            If Rsp IsNot Nothing Then
                If Rsp.Payload.Length = MercuryRspFrame.SIZE_DIRECT_MSG_GET_USER_GPIO_INPUTS_RSP Then
                    Dim br As New ByteReader(Rsp.Payload)
                    Input1 = br.ReadBoolean
                    Input2 = br.ReadBoolean
                End If
            End If
            Success = (MercuryRspFrame.STATUS_SUCCESS = Rsp.Status)
        End If

        Return Success

    End Function

    ''' <summary>
    '"Purpose: Used to obtain the current region setting in the reader.
    '"Notes: No notes.
    '"Response Type: No Response
    ''' </summary>
    ''' <param name="Region"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetCurrentRegion(ByRef Region As RegionCodes) As Boolean
        Dim Success As Boolean = False
        Dim Cmd As MercuryCmdFrame
        Cmd = New MercuryCmdFrame(MercuryCmdFrame.OP_DIRECT_MSG_GET_CURRENT_REGION_FLAG)
        Dim Rsp As MercuryRspFrame = Nothing

        'Go and send the message
        If TxCmdRxRsp(Cmd, Rsp) Then
            If Rsp IsNot Nothing Then
                If Rsp.Payload.Length = MercuryRspFrame.SIZE_DIRECT_MSG_GET_CURRENT_REGION_RSP Then
                    ' The first payload byte is cast to RegionCodes without a range check. Region
                    ' is unchanged on a length mismatch.
                    Region = Rsp.Payload(0)
                End If
            End If
            Success = (MercuryRspFrame.STATUS_SUCCESS = Rsp.Status)
        End If

        Return Success
    End Function

    ''' <summary>
    '"Purpose: Retrieves the current power mode of the reader.
    '" Notes: No notes.
    '"Response Type: No Response
    ''' </summary>
    ''' <param name="PMode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetPowerMode(ByRef PMode As PowerMode) As Boolean
        Dim Success As Boolean = False
        Dim Cmd As MercuryCmdFrame
        Cmd = New MercuryCmdFrame(MercuryCmdFrame.OP_DIRECT_MSG_GET_CURRENT_POWER_MODE_FLAG)
        Dim Rsp As MercuryRspFrame = Nothing

        'Go and send the message
        If TxCmdRxRsp(Cmd, Rsp) Then
            If Rsp IsNot Nothing Then
                If Rsp.Payload.Length = MercuryRspFrame.SIZE_DIRECT_MSG_GET_CUR_SETTING_RSP Then
                    ' The first payload byte is cast to PowerMode without a range check. PMode is
                    ' unchanged on a length mismatch.
                    PMode = Rsp.Payload(0)
                End If
            End If
            Success = (MercuryRspFrame.STATUS_SUCCESS = Rsp.Status)
        End If

        Return Success

    End Function

    ''' <summary>
    '"Purpose: Used to get the Reader to retrieve it's configuration
    '"Notes: No notes.
    '"Response Type: No Response
    ''' </summary>
    ''' <param name="Mode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetUserMode(ByRef Mode As UserMode) As Boolean


        Dim Success As Boolean = False
        Dim Cmd As MercuryCmdFrame
        Cmd = New MercuryCmdFrame(MercuryCmdFrame.OP_DIRECT_MSG_GET_CURRENT_USER_MODE_FLAG)
        Dim Rsp As MercuryRspFrame = Nothing

        'Go and send the message
        If TxCmdRxRsp(Cmd, Rsp) Then
            If Rsp IsNot Nothing Then
                If Rsp.Payload.Length = MercuryRspFrame.SIZE_DIRECT_MSG_GET_CUR_SETTING_RSP Then
                    ' The first payload byte is cast to UserMode without a range check. Mode is
                    ' unchanged on a length mismatch.
                    Mode = Rsp.Payload(0)
                End If
            End If
            Success = (MercuryRspFrame.STATUS_SUCCESS = Rsp.Status)
        End If

        Return Success

    End Function

    ''' <summary>
    '"Purpose: To inform the OEM about the port connection.
    '"Notes: No Notes.
    '" Response Type: No Response
    '"(p)MercuryCmdMsg.OP_DIRECT_MSG_GET_READER_PARAMETER_FLAG byte configCode
    '"(p)MercuryCmdMsg.OP_DIRECT_MSG_GET_READER_PARAMETER_FLAG byte value
    ''' </summary>
    ''' <param name="ConfigCode"></param>
    ''' <param name="Value"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetReaderConfiguration(ByVal ConfigCode As ReaderConfigCode, ByRef Value As Byte) As Boolean

        Dim Success As Boolean = False
        Dim Cmd As MercuryCmdFrame
        Cmd = New MercuryCmdFrame(MercuryCmdFrame.OP_DIRECT_MSG_GET_READER_PARAMETER_FLAG)
        Dim Rsp As MercuryRspFrame = Nothing

        Dim bw As New ByteWriter(False) ' Big Endian
        ' A leading zero byte, then the configuration code. The response supplies the value.
        bw.WriteByte(0)
        bw.WriteByte(ConfigCode)
        Cmd.Payload = bw.ToBytes

        'Go and send the message
        If TxCmdRxRsp(Cmd, Rsp) Then
            If Rsp IsNot Nothing Then
                If Rsp.Payload.Length = MercuryRspFrame.SIZE_DIRECT_MSG_GET_READER_PARAMETER_PROTO_RSP Then
                    ' Only the byte at OS_UNSIGNED_CODE is taken from the response. Value is
                    ' unchanged on a length mismatch.
                    Value = Rsp.Payload(OS_UNSIGNED_CODE)
                End If
            End If
            Success = (MercuryRspFrame.STATUS_SUCCESS = Rsp.Status)
        End If

        Return Success

    End Function

    ''' <summary>
    '"Purpose: To allow the user to access the protocol database in RAM.
    '"Notes: No notes.
    '"Response Type: No Response
    '"Parameters:
    '(p)MercuryCmdMsg.OP_DIRECT_MSG_GET_PROTOCOL_PARAM_FLAG byte getCode
    '(p)MercuryCmdMsg.OP_DIRECT_MSG_GET_PROTOCOL_PARAM_FLAG byte param
    ''' </summary>
    ''' <param name="Protocol"></param>
    ''' <param name="Parameter"></param>
    ''' <param name="Value"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetProtocolConfiguration(ByVal Protocol As ProtocolValue, ByVal Parameter As Byte, ByRef Value As Byte) As Boolean
        Dim Success As Boolean = False
        Dim Cmd As MercuryCmdFrame
        Cmd = New MercuryCmdFrame(MercuryCmdFrame.OP_DIRECT_MSG_GET_PROTOCOL_PARAM_FLAG)
        Dim Rsp As MercuryRspFrame = Nothing

        Dim bw As New ByteWriter(False) ' Big Endian
        bw.WriteByte(Protocol)
        bw.WriteByte(Parameter)
        Cmd.Payload = bw.ToBytes

        'Go and send the message
        If TxCmdRxRsp(Cmd, Rsp) Then
            If Rsp IsNot Nothing Then
                If Rsp.Payload.Length = MercuryRspFrame.SIZE_DIRECT_MSG_GET_READER_PARAMETER_PROTO_RSP Then
                    ' Only the byte at OS_UNSIGNED_CODE is taken from the response. Value is
                    ' unchanged on a length mismatch.
                    Value = Rsp.Payload(OS_UNSIGNED_CODE)
                End If
            End If
            Success = (MercuryRspFrame.STATUS_SUCCESS = Rsp.Status)
        End If

        Return Success

    End Function

    ''' <summary>
    '"Purpose: To retrieve statistics gathered by the reader to the user.
    '"Notes: This is also a good check of the firmware communicating without any error.
    '"Response Type: No Response
    '"(p)MercuryCmdMsg.OP_DIRECT_MSG_GET_READER_STATISTICS byte reqField   //Query field code
    ''' </summary>
    ''' <param name="RequestedStatFlag"></param>
    ''' <param name="Value"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetReaderStatistics(ByVal RequestedStatFlag As StatisticsFlag, ByRef Value As Byte) As Boolean
        Dim Success As Boolean = False
        Dim Cmd As MercuryCmdFrame
        Cmd = New MercuryCmdFrame(MercuryCmdFrame.OP_DIRECT_MSG_GET_READER_STATISTICS_FLAG)
        Dim Rsp As MercuryRspFrame = Nothing

        Dim bw As New ByteWriter(False) ' Big Endian
        bw.WriteByte(0)
        bw.WriteByte(RequestedStatFlag)
        Cmd.Payload = bw.ToBytes

        'Go and send the message
        If TxCmdRxRsp(Cmd, Rsp) Then
            ' The reply is option, flag and value; Value is unchanged on a length mismatch.
            If Rsp.Payload.Length = MercuryRspFrame.SIZE_DIRECT_MSG_GET_READER_PARAMETER_PROTO_RSP Then Value = Rsp.Payload(OS_UNSIGNED_CODE)
            Success = (MercuryRspFrame.STATUS_SUCCESS = Rsp.Status)
        End If

        Return Success

    End Function

    ''' <summary>
    '"Purpose: Used to obtain the list of protocols supported by the reader.
    '"Notes: No notes.
    '"Response Type: Data Frame
    'The rfid Protocol will be an array of uWord data with each bit representing the protocol 
    'codes from the table below. [Table 10.98]
    '"(p)MercuryCmdMsg.OP_DIRECT_MSG_GET_AVAILABLE_PROTOCOLS byte optionalParam
    ''' </summary>
    ''' <param name="AvailableProtocols"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetAvailableProtocols(ByRef AvailableProtocols() As ApplicationProtocol) As Boolean
        Dim Success As Boolean = False
        Dim Cmd As MercuryCmdFrame
        Cmd = New MercuryCmdFrame(MercuryCmdFrame.OP_DIRECT_MSG_GET_AVAILABLE_PROTOCOLS_FLAG)
        Dim Rsp As MercuryRspFrame = Nothing
        AvailableProtocols = Nothing

        'Go and send the message
        If TxCmdRxRsp(Cmd, Rsp) Then
            If Rsp IsNot Nothing Then
                If Rsp.Payload.Length >= MercuryRspFrame.SIZE_DIRECT_MSG_GET_AVAILABLE_PROTOCOLS_FLAG Then
                    Dim br As New ByteReader(Rsp.Payload)
                    ' The word array is reinterpreted as ApplicationProtocol() by the cast. This
                    ' works only while that enum's underlying type is UInt16; otherwise it throws
                    ' InvalidCastException. An odd trailing byte is not read.
                    AvailableProtocols = DirectCast(CObj(br.ReadUWordArray(Rsp.Payload.Length \ MercuryCmdFrame.UWORDBYTES)), ApplicationProtocol())
                End If
            End If
            Success = (MercuryRspFrame.STATUS_SUCCESS = Rsp.Status)
        End If

        Return Success

    End Function

    ''' <summary>
    '"Purpose: Used to obtain the list of regions supported by the reader.
    '"Notes: No notes.
    '"Response Type: Data Frame
    'Each of the following will be set when the reader responds within the Region Byte
    'OEM_REGIONCODE_UNSPEC - 0x00
    'OEM_REGIONCODE_NA - 0x01
    'OEM_REGIONCODE_EU - 0x02
    'OEM_REGIONCODE_IN - 0x03 India - 920.87 to 922.75 MHz frequency range
    'OEM_REGIONCODE_JP - 0x04
    'OEM_REGIONCODE_CN - 0x51
    '"(p)MercuryCmdMsg.OP_DIRECT_MSG_GET_AVAILABLE_REGIONS byte optionalParam
    ''' </summary>
    ''' <param name="AvailableRegions"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetAvailableRegions(ByRef AvailableRegions() As RegionCodes) As Boolean
        Dim Success As Boolean = False
        Dim Cmd As MercuryCmdFrame
        Cmd = New MercuryCmdFrame(MercuryCmdFrame.OP_DIRECT_MSG_GET_AVAILABLE_REGIONS_FLAG)
        Dim Rsp As MercuryRspFrame = Nothing
        AvailableRegions = Nothing

        'Go and send the message
        If TxCmdRxRsp(Cmd, Rsp) Then
            If Rsp IsNot Nothing Then
                If Rsp.Payload.Length >= MercuryRspFrame.SIZE_DIRECT_MSG_GET_AVAILABLE_REGIONS_FLAG Then
                    ' The payload byte array is cast directly to RegionCodes(), so the result
                    ' refers to the same array as Rsp.Payload. The cast needs RegionCodes to have
                    ' a one-byte underlying type.
                    AvailableRegions = DirectCast(CObj(Rsp.Payload), RegionCodes())
                End If
            End If
            Success = (MercuryRspFrame.STATUS_SUCCESS = Rsp.Status)
        End If

        Return Success

    End Function

    ''' <summary>
    '"Purpose: Used to get ambient temperature in Celcius.
    '"Notes: Operator should adjust the thermal cycle handling when going over 85
    '" or the reader may shutdown to prevent damage.
    '"Response Type: No Response
    ''' </summary>
    ''' <param name="TempDegreesC"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetCurrentTemperature(ByRef TempDegreesC As Byte) As Boolean

        Dim Success As Boolean = False
        Dim Cmd As MercuryCmdFrame
        Cmd = New MercuryCmdFrame(MercuryCmdFrame.OP_DIRECT_MSG_GET_CURR_TEMPERATURE_FLAG)
        Dim Rsp As MercuryRspFrame = Nothing

        'Go and send the message
        If TxCmdRxRsp(Cmd, Rsp) Then
            If Rsp IsNot Nothing Then
                If Rsp.Payload.Length = MercuryRspFrame.SIZE_DIRECT_MSG_GET_CURR_TEMPERATURE_FLAG Then
                    ' The temperature is one unsigned byte, so it runs 0 to 255 and cannot show
                    ' values below zero.
                    TempDegreesC = Rsp.Payload(0)
                End If
            End If
            Success = (MercuryRspFrame.STATUS_SUCCESS = Rsp.Status)
        End If

        Return Success

    End Function

#End Region

#Region "Communications sending and receiving"
    ''' <summary>
    ''' Send a request (Cmd) and get a response (Reply).  If everything is okay, then we are good.  Else, do somehting
    ''' </summary>
    ''' <param name="Cmd"></param>
    ''' <param name="Rsp"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Function TxCmdRxRsp(ByVal Cmd As MercuryCmdFrame, ByRef Rsp As MercuryRspFrame, Optional ByVal RspTimeOut_ms As Integer = DEFAULTTIMEOUT) As Boolean
        ' A closed link is the only case that throws to the caller. A failed send, a missing
        ' response or an exception during the exchange is logged and gives False. There is no
        ' retry.
        If Not mProtocol.IsConnected() Then Throw New Exception(NOT_CONNECTED_ERROR)

        TxCmdRxRsp = False

        Try
            If TxCmd(Cmd) Then
                ' Returns True whenever a response frame arrived, whatever its status. Callers
                ' must compare Rsp.Status with STATUS_SUCCESS themselves, and every command method
                ' here does.
                TxCmdRxRsp = RxRsp(Rsp, RspTimeOut_ms)
            End If
        Catch ex As Exception
            Log(LogLevel.Messages, "TxCmdRxRsp", New Object() {ex.Message})
        End Try

    End Function

    ''' <summary>
    ''' Send the Command
    ''' </summary>
    ''' <param name="Cmd">The Cmd to send</param>
    ''' <returns>True if sent good</returns>
    ''' <remarks></remarks>
    Protected Function TxCmd(ByVal Cmd As MercuryCmdFrame) As Boolean
        If Not mProtocol.IsConnected() Then Throw New Exception(NOT_CONNECTED_ERROR)
        TxCmd = False

        Try
            ' The command is logged before it is sent, so the log shows it even when the write
            ' fails.
            Log(LogLevel.Information, SENDING_CMD, Cmd)
            Dim Status = mProtocol.TxCommand(Cmd)
            If Status Then
                TxCmd = True
            Else
                'Bad!!!  Issue reading the serial port
                mConnectionStatus = False
                Log(LogLevel.Errors, FAILED_TO_WRITE_SERIAL, New Object() {Cmd.ToString})
            End If
        Catch ex As Exception
            Log(LogLevel.Errors, "TxCmd", New Object() {ex.Message})
        End Try

    End Function


    ''' <summary>
    ''' Sometimes the DoGetResponse has already been called.  But, we don't know that for sure.
    ''' We will attempt to get a response form the serial port.
    ''' </summary>
    ''' <param name="Rsp">The buffer to reply, if nothing, then nothing was returned.</param>
    ''' <param name="TimeOut_ms">How long to wait for a ret</param>
    ''' <remarks></remarks>
    Protected Function RxRsp(ByRef Rsp As MercuryRspFrame, ByVal TimeOut_ms As Integer) As Boolean
        If Not mProtocol.IsConnected() Then Throw New Exception(NOT_CONNECTED_ERROR)

        RxRsp = False

        ' The status is reset to CommandOK before waiting, so LastStatusCode never carries over
        ' the previous command's status. After a timeout it reads CommandOK even though this
        ' returns False.
        mLastStatus = CommandOK

        ' Rsp is Nothing on every False return from this function. Callers that get True from
        ' TxCmdRxRsp can rely on Rsp being set.
        Rsp = Nothing
        Try
            Rsp = MercuryRspFrame.TryCreate(mProtocol.RxResponse(TimeOut_ms))
            If Not Rsp Is Nothing Then
                ' Any frame, even one carrying an error status, marks the link as good again. This
                ' undoes a failure recorded by an earlier send or receive.
                mConnectionStatus = True ' Good Response so far

                Log(LogLevel.Information, RECEIVED_RSP, Rsp)
                RxRsp = True
                mLastStatus = Rsp.Status
            Else
                ' Bad!!!  Issue reading the serial port
                mConnectionStatus = False
                mLastStatus = CommandOK
                Log(LogLevel.Errors, FAILED_TO_READ_SERIAL, New Object() {})
            End If
        Catch ex As Exception
            ' An exception here leaves mConnectionStatus as it was and returns False. The frame,
            ' if any was assigned before the exception, is still in Rsp.
            Log(LogLevel.Errors, "TxCmdRxRsp", New Object() {ex.Message})
        End Try

    End Function

    Protected Shared Sub DebugPrintMePayload(ByVal Label As String, ByVal Frame As MercuryFrame)
    End Sub

#End Region

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The link is closed only on an explicit Dispose, and only once. Unlike Disconnect, no
        ' break is sent first.
        If Not Me.disposedValue Then
            If disposing Then
                If mProtocol IsNot Nothing Then
                    mProtocol.Disconnect()
                End If
            End If
        End If
        ' If Close throws, this line is not reached and a later Dispose tries to close again.
        Me.disposedValue = True
    End Sub


    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region


End Class
End Namespace
