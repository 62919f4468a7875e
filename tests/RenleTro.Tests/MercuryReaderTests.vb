Imports RenleTro.RFID.ThingMagic
Imports RenleTro.RFID.ThingMagic.C1G2
Imports MercuryReader

Public Class MercuryReaderTests

    ''' <summary>
    ''' The fields are PC word, EPC, TID, reserved bank and user bank. PC 0x3000 has 6 in its top
    ''' five bits, so the EPC is 6 words (96 bits, the 24 hex digits given).
    ''' </summary>
    Private Const Product As String = "3000 CA240012D6870B5AF58F41F5 E2003412013AFE0000000001 0000000000000000 00000000"
    Private Const Placard As String = "3107 010000524544000000000000 E2003412013AFE0000000002 0000000000000000 -"

    <Fact>
    Public Sub ConnectsAndIdentifiesOnEachLink()
        Using Simulator As New SimulatedReader(Product)
            Dim Config As String = Path.GetTempFileName()
            File.WriteAllText(Config, String.Format("FTM5E001;M5e;0x3031;0x04036001;{0}.ua;127.0.0.1:{1}", Config, Simulator.Port))
            Environment.SetEnvironmentVariable("FTD2XX_CONFIG", Config)
            For Each Link As String In {"tcp:127.0.0.1:" & Simulator.Port, "usb:FTM5E001", "com:" & Simulator.SerialPort()}
                Dim Reader As MercuryComm = Program.Connect(Link)
                Assert.True(Reader.IsConnected, Link)
                Assert.Equal({"09_01_03_00", "01_07_01_01", "2010_11_18"}, {Reader.BootLoaderVersion, Reader.ApplicationFWVersion, Reader.ApplicationFWDate})
                Reader.Disconnect()
            Next
        End Using
    End Sub

    <Fact>
    Public Sub StoppedReaderDoesNotConnect()
        ' Nothing listens on a port from FreePort, so the connection fails and later commands
        ' throw.
        Dim Reader As MercuryComm = Program.Connect("tcp:127.0.0.1:" & SimulatedReader.FreePort())
        Assert.False(Reader.IsConnected)
        Assert.Throws(Of Exception)(Function() Reader.GetCurrentTemperature(0))
    End Sub

    <Fact>
    Public Sub InventoriesConfiguresWritesAndKills()
        Using Simulator As New SimulatedReader(Product, Placard)
            Dim Reader As MercuryComm = Program.Connect("tcp:127.0.0.1:" & Simulator.Port)
            Dim Region As RegionCodes, Power As UInt16, Value As Byte, Temperature As Byte
            Assert.True(Reader.SetCurrentRegion(RegionCodes.EU) And Reader.SetReadTxPower(2150) And Reader.SetProtocolConfiguration(ProtocolValue.Gen2, ProtocolValue.Gen2Target, 1, 1))
            Assert.True(Reader.GetCurrentRegion(Region) And Reader.GetReadTxPower(Power) And Reader.GetProtocolConfiguration(ProtocolValue.Gen2, ProtocolValue.Gen2Target, Value) And Reader.GetCurrentTemperature(Temperature))
            Assert.Equal({"EU", "2150", "1", "31"}, {Region.ToString(), Power.ToString(), Value.ToString(), Temperature.ToString()})
            Dim Protocol As ApplicationProtocol, Tx, Rx As Antennas
            Assert.True(Reader.SetFrequencyHopTable({915250UI}) And Reader.GetCurrentTagProtocol(Protocol) And Reader.SetSingleTagAntennaPort(Antennas.Ant2, Antennas.Ant1) And Reader.GetAntennaConfiguration(Tx, Rx))
            ' Tx and Rx read back as 2 and 1, in the order (Ant2, Ant1) given to
            ' SetSingleTagAntennaPort.
            Assert.Equal({5, 2, 1}, {CInt(Protocol), CInt(Tx), CInt(Rx)})

            Dim Count As Byte, Tags As List(Of RFIDTag) = Nothing
            ' AndAlso keeps the buffer from being read when the inventory fails.
            Assert.True(Reader.ReadTagMultiple(Count, 50) AndAlso Reader.GetTagsInBuffer(MetaDataFlags.ALL, Tags))
            Assert.Equal(2, Count)
            ' EPCString groups the 96-bit EPC into six colon-separated 16-bit words.
            Assert.Equal({"CA24:0012:D687:0B5A:F58F:41F5", "0100:0052:4544:0000:0000:0000"}, Tags.Select(Function(Tag) Tag.EPCString))
            Assert.Equal(&H3107US, Tags(1).Gen2PC)
            ' 6 words from address 0 are 96 bits, the whole 24-digit TID of each field line.
            Assert.True(Reader.ReadTagMultipleWithData(MemoryBank.TID, 0, 6, Count, 50) AndAlso Reader.GetTagsInBuffer(MetaDataFlags.ALL, Tags))
            Assert.Equal("E2003412013AFE0000000002", Tags(1).TID)
            Assert.True(Reader.GetReaderStatistics(StatisticsFlag.RFOnTime, Value))
            Assert.Equal(2, Value)

            ' Matches 96 bits from TID bit 0 against the 12 bytes of the Placard's TID, so the
            ' writes below reach only that tag.
            Dim ByTID As New SelectFilter(SelectContents.TID, False, False, 0, 96, {&HE2, &H0, &H34, &H12, &H1, &H3A, &HFE, 0, 0, 0, 0, 2})
            ' The field file at 495 shows the EPC replaced by CA24 0001…0005 while the PC stays
            ' 3107.
            Assert.True(Reader.C1G2WriteMemoryBank(2, MemoryBank.EPC, 0, ByTID, {&HCA24US, 1, 2, 3, 4, 5}))
            Assert.True(Reader.C1G2WriteMemoryBank(0, MemoryBank.RESERVED, 0, ByTID, {&H1234US, &H5678US}))
            ' The reserved bank holds 16 hex digits, 4 words, so 5 words overrun it.
            Assert.False(Reader.C1G2WriteMemoryBank(0, MemoryBank.RESERVED, 0, ByTID, {1, 2, 3, 4, 5}))
            Assert.Equal(CUShort(StatusCode.MemoryOverrun), Reader.LastStatusCode)
            Assert.Contains("3107 CA2400010002000300040005 E2003412013AFE0000000002 1234567800000000", File.ReadAllText(Simulator.FieldFile))

            ' In the Gen2 EPC bank, bits 0–31 hold CRC and PC, so the EPC pattern starts at bit
            ' 32.
            Dim ByEPC As New SelectFilter(SelectContents.Pattern, False, False, 32, 96, New RFIDTag With {.EPC = {&HCA24US, 1, 2, 3, 4, 5}}.EPCBytes)
            Assert.False(Reader.C1G2KillTag(&H1111UI, ByEPC))
            Assert.Equal(CUShort(StatusCode.InvalidKillPassword), Reader.LastStatusCode)
            ' 0x12345678 is the value written to the reserved bank at 492. The wrong password
            ' 0x1111 was refused just before.
            Assert.True(Reader.C1G2KillTag(&H12345678UI, ByEPC))
            Assert.DoesNotContain("E2003412013AFE0000000002", File.ReadAllText(Simulator.FieldFile))
            Assert.True(Reader.ReadTagMultiple(Count, 50))
            ' The killed tag is gone from the field, so one tag is left.
            Assert.Equal(1, Count)
            Dim Words() As UInt16 = Nothing
            ' The user bank reads with password 0xAAAABBBB after those two words went to the
            ' reserved bank, and fails with password 0 below.
            Assert.True(Reader.C1G2WriteMemoryBank(2, MemoryBank.RESERVED, 0, {&HAAAAUS, &HBBBBUS}) And Reader.ReadTagData(MemoryBank.USER, 0, 2, &HAAAABBBBUI, Words))
            Assert.False(Reader.ReadTagData(MemoryBank.USER, 0, 2, 0, Words))
        End Using
    End Sub

    <Fact>
    Public Sub FirmwareMaintenance()
        Using Simulator As New SimulatedReader(Product)
            Dim Reader As MercuryComm = Program.Connect("tcp:127.0.0.1:" & Simulator.Port)
            Dim Flash() As UInt16 = Nothing, Size As UInt32?, Current As ProgramCodes
            ' The bytes 1,2,3,4 at address 16 read back as the words 0x0102 and 0x0304, with the
            ' first byte high.
            Assert.True(Reader.WriteFlashSector(0, 16, FlashMemorySector.FIRMWARE_SECTOR_D, {1, 2, 3, 4}) And Reader.ReadFlash(FlashMemorySector.FIRMWARE_SECTOR_D, 16, 2, Flash))
            Assert.Equal({&H102US, &H304US}, Flash)
            ' Changing sector C with no data leaves the words in sector D as they were.
            Assert.True(Reader.ModifyFlashSector(0, 0, FlashMemorySector.FIRMWARE_SECTOR_C, {}) And Reader.ReadFlash(FlashMemorySector.FIRMWARE_SECTOR_D, 16, 2, Flash))
            Assert.Equal({&H102US, &H304US}, Flash)
            Assert.True(Reader.GetSectorSize(FlashMemorySector.FIRMWARE_SECTOR_D, Size) And Reader.VerifyImageCRC())
            Assert.Equal(4096UI, Size.Value)
            Assert.True(Reader.StartBootloader() And Reader.GetCurrentProgram(Current))
            Assert.Equal(ProgramCodes.Bootloader, Current)
            Assert.True(Reader.BootFirmware() And Reader.GetCurrentProgram(Current))
            Assert.Equal(ProgramCodes.App, Current)
            ' An unsupported rate throws instead of returning False.
            Assert.Throws(Of ArgumentException)(Function() Reader.SetBaudRate(1234))
        End Using
    End Sub

    <Fact>
    Public Sub FramesCarryTheReaderCrcAndSplitFromOneChunk()
        ' 0xFF start, payload length 0, opcode 0x03, then the two CRC bytes.
        Assert.Equal({&HFF, &H0, &H3, &H1D, &HC}, New MercuryCmdFrame(MercuryCmdFrame.OP_DIRECT_MSG_GET_BOOTLDR_VER_FLAG).GetFrameBytes().Select(Function(B) CInt(B)))
        Dim First() As Byte = New MercuryRspFrame(&H97, 0).GetFrameBytes()
        Dim Second() As Byte = New MercuryRspFrame(&H72, 0, {31}).GetFrameBytes()
        Dim Chunk() As Byte = First.Concat(Second).ToArray()
        ' With True, TryParse takes the first frame off the array it is given; 537 shows that only
        ' the second frame is left.
        Dim Parsed As MercuryRspFrame = MercuryRspFrame.TryCreate(MercuryFrame.TryParse(Chunk, True))
        Assert.Equal(&H97, Parsed.Command)
        Assert.Equal(Second, Chunk)
        Assert.Equal({31}, MercuryRspFrame.TryCreate(MercuryFrame.TryParse(Chunk, True)).Payload.Select(Function(B) CInt(B)))
        Assert.Equal(Second.Length, New MercuryRspFrame(&H72, 0, {31}).Length)
        ' Any changed byte breaks the CRC, so parsing gives Nothing.
        Second(4) = 30
        Assert.Null(MercuryFrame.TryParse(Second, True))
    End Sub

End Class
