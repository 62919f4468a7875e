Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports RenleTro.Communications
Imports RenleTro.FTDI
Imports D2XX = RenleTro.FTDI.FTDI

'Runs on the D2XX stand-in (stubs/ftd2xx, loaded with LD_PRELOAD by .ci/run)
Public Class FTDITests

    ''' <summary>
    ''' The EEPROM user area of the second device is kept in this file, the fifth field of its
    ''' config line, so the test can read it straight from disk.
    ''' </summary>
    Private ReadOnly UserArea As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".ua")
    ''' <summary>
    ''' Port 0 lets the system pick a free loopback port, which goes into the config line below.
    ''' </summary>
    Private ReadOnly Peer As New TcpListener(IPAddress.Loopback, 0)

    Public Sub New()
        Peer.Start()
        ' Echoes every chunk back until Read returns 0 when the client closes. Count starts at 1
        ' only to enter the loop.
        Dim Echo As New Thread(Sub()
                                   Using Client As TcpClient = Peer.AcceptTcpClient()
                                       Dim Buffer(255) As Byte, Count As Integer = 1
                                       While Count > 0
                                           Count = Client.GetStream().Read(Buffer, 0, Buffer.Length)
                                           Client.GetStream().Write(Buffer, 0, Count)
                                       End While
                                   End Using
                               End Sub)
        Echo.IsBackground = True
        Echo.Start()
        Dim Config As String = Path.GetTempFileName()
        ' The fields are serial; description; location ID; device ID; user-area file; TCP peer, as
        ' the asserts below bear out (FindByID 0x04036015 yields LocId 0x2022). The first device
        ' has no peer.
        File.WriteAllLines(Config, {"FTA00001;Reader Cable;0x2021;0x04036001;/tmp/none.ua;",
                                    String.Format("FTB00002;Echo Cable;0x2022;0x04036015;{0};127.0.0.1:{1}", UserArea, CType(Peer.LocalEndpoint, IPEndPoint).Port)})
        ' xUnit builds a new instance for each test, so every test gets its own listener,
        ' user-area file and config.
        Environment.SetEnvironmentVariable("FTD2XX_CONFIG", Config)
    End Sub

    <Fact>
    Public Sub DevicesAreListedQueriedAndCarryBytesAndTheUserArea()
        Dim Count As UInt32, Devices As List(Of D2XX.DeviceInfo) = Nothing, Found As D2XX.DeviceInfo = Nothing
        Assert.True(FTDIUSBPort.GetNumberAttachedDevices(Count))
        Assert.Equal(2UI, Count)
        Assert.True(FTDIUSBPort.GetDeviceList(Devices))
        Assert.Equal({"FTA00001", "FTB00002"}, Devices.Select(Function(D) D.SerialNumber))
        Assert.True(FTDIUSBPort.FindByID(&H4036015UI, Found))
        Assert.Equal(&H2022UI, Found.LocId)
        ' "READER CABLE" matches "Reader Cable", so the description search ignores case.
        Assert.True(FTDIUSBPort.FindByDescription("READER CABLE", Found))
        Assert.Equal("FTA00001", Found.SerialNumber)

        Using Port As New FTDIUSBPort
            Port.Connect(&H2021UI)
            Assert.True(Port.IsConnected)
            Dim Serial As String = Nothing, Description As String = Nothing, ID As UInt32, Type As D2XX.ChipType, Latency, Modem, Line, Mode As Byte
            ' And, not AndAlso, so every getter runs and fills its out value even if an earlier
            ' one fails.
            Assert.True(Port.GetSerialNumber(Serial) And Port.GetDescription(Description) And Port.GetDeviceID(ID) And Port.GetDeviceType(Type))
            ' ToString("X") drops the leading zero of 0x04036001, giving "4036001".
            Assert.Equal({"FTA00001", "Reader Cable", "4036001", "FT_232R"}, {Serial, Description, ID.ToString("X"), Type.ToString()})
            Assert.True(Port.SetLatency(5) And Port.GetLatency(Latency) And Port.GetPinStates(Mode))
            Assert.Equal({5, 0}, {CInt(Latency), CInt(Mode)})
            Assert.True(Port.SetRTS(True) And Port.SetDTR(False) And Port.GetModemStatus(Modem) And Port.GetLineStatus(Line))
            ' 0x10 is the CTS bit of the D2XX modem status.
            Assert.Equal({&H10, 0}, {CInt(Modem), CInt(Line)})
            Assert.True(Port.SetBaudRate(115200) And Port.SetTimeouts(100, 100) And Port.ResetDevice())
            ' D2XX accepts only 7 or 8 data bits, so 6 fails and leaves INVALID_PARAMETER in
            ' LastStatusCode.
            Assert.False(Port.SetDataCharacteristics(6, D2XX.Stop_Bits.STOP_BIT_1, D2XX.Parity.NONE))
            Assert.Equal(D2XX.StatusCode.INVALID_PARAMETER, Port.LastStatusCode)
            Dim Given As New FTDIUSBConnection("FTA00001", 9600, D2XX.Data_Bits.BITS_8, D2XX.Parity.NONE, D2XX.Stop_Bits.STOP_BIT_1)
            ' Connect(Port) takes the port that is already open instead of opening the device
            ' again.
            Assert.True(Given.Connect(Port) And Given.Send({1}, 1))
        End Using

        Dim Connection As New FTDIUSBConnection("FTB00002", 9600, D2XX.Data_Bits.BITS_8, D2XX.Parity.EVEN, D2XX.Stop_Bits.STOP_BITS_2, D2XX.Flow_Control.XON_XOFF)
        Dim Reply As New List(Of Byte), Received As New AutoResetEvent(False)
        AddHandler Connection.OnDataRx, Sub(Link As ByteStreamIO, Data() As Byte, Length As Integer)
                                            ' OnDataRx is raised on another thread, so the list is
                                            ' locked while bytes are added.
                                            SyncLock Reply
                                                Reply.AddRange(Data.Take(Length))
                                            End SyncLock
                                            Received.Set()
                                        End Sub
        Assert.True(Connection.Connect())
        ' Only the first 3 bytes go out, so 250 never reaches the echo peer.
        Assert.True(Connection.Send({1, 2, 3, 250}, 3))
        ' The echo may arrive in several chunks. The loop waits until 3 bytes are in, and gives up
        ' once 3 seconds pass with no new data.
        While Reply.Count < 3 AndAlso Received.WaitOne(3000)
        End While
        Assert.Equal({1, 2, 3}, Reply.Select(Function(B) CInt(B)))

        Dim Size, BytesRead As UInt32, Area(63) As Byte
        Assert.True(Connection.FTDIStream.EEUserAreaSize(Size))
        Assert.Equal(64UI, Size)
        Area(0) = 11 : Area(63) = 99
        Assert.True(Connection.FTDIStream.EEWriteUserArea(Area))
        Dim Again(63) As Byte
        Assert.True(Connection.FTDIStream.EEReadUserArea(Again, BytesRead))
        Assert.Equal(Area, Again)
        ' The bytes written also land in the file named in the config line.
        Assert.Equal(Area, File.ReadAllBytes(UserArea))

        Connection.Disconnect()
        Assert.False(Connection.IsConnected)
    End Sub

    <Fact>
    Public Sub UnknownSerialNumberDoesNotOpen()
        Dim Connection As New FTDIUSBConnection("NOSUCH", 9600, D2XX.Data_Bits.BITS_8, D2XX.Parity.NONE, D2XX.Stop_Bits.STOP_BIT_1)
        Assert.False(Connection.Connect())
        Assert.False(Connection.IsConnected)
        ' A failed Connect still leaves its D2XX status readable on the stream.
        Assert.Equal(D2XX.StatusCode.DEVICE_NOT_FOUND, Connection.FTDIStream.LastStatusCode)
    End Sub

End Class
