' Example of RenleTro.RFID.ThingMagic: connects to an M5e reader, identifies it, sets and reads back
' its configuration, takes an inventory (plain and with the TID of each tag), writes the EPC of the
' first tag selected by its TID, its kill password and user memory, kills it, and runs the firmware
' maintenance calls.
' Usage: MercuryReader.exe tcp:<host>:<port> | com:<port name> | usb:<FTDI serial number>
Imports RenleTro.FTDI
Imports RenleTro.RFID.ThingMagic
Imports RenleTro.RFID.ThingMagic.C1G2
Imports RenleTro.Utility

''' <summary>
''' Connects over the link given as the first argument, prints the reader's versions, then sets
''' region, transmit powers, antennas, power mode and two settings, and reads several of them back.
''' A plain inventory lists the tags. A second inventory also reads each tag's TID, and the first
''' tag's TID then selects it for writes of its EPC, kill password and user memory. The new EPC
''' selects the tag for the kill, and the program ends with the flash and program-switch calls.
''' </summary>
Public Module Program

    ''' <summary>
    ''' The link is split at every colon, so "tcp:host:port" gives a host and a port, and "com:COM3"
    ''' gives a serial port at 9600 baud. A missing part throws. An unknown prefix makes no connect
    ''' call, and the reader is still returned.
    ''' </summary>
    Public Function Connect(ByVal Link As String) As MercuryComm
        Dim Reader As New MercuryComm()
        Dim Parts() As String = Link.Split(":"c)
        Select Case Parts(0)
            Case "tcp" : Reader.ConnectEthernet(Parts(1), CInt(Parts(2)))
            Case "com" : Reader.Connect(Parts(1), 9600)
            Case "usb" : Reader.Connect(New FTDIUSBConnection(Parts(1), 9600, FTDI.Data_Bits.BITS_8, FTDI.Parity.NONE, FTDI.Stop_Bits.STOP_BIT_1))
        End Select
        Return Reader
    End Function

    Function Main(ByVal Args() As String) As Integer
        ' The default is the loopback port 8081, the port the M5eReader program listens on when no
        ' port is given.
        Dim Reader As MercuryComm = Connect(If(Args.Length > 0, Args(0), "tcp:127.0.0.1:8081"))
        If Not Reader.IsConnected Then
            Console.WriteLine("Not connected: the reader does not answer")
            Return 1
        End If
        Console.WriteLine("Connected: bootloader {0}, hardware {1}, application {2} of {3}", Reader.BootLoaderVersion, Reader.HardwareVersion, Reader.ApplicationFWVersion, Reader.ApplicationFWDate)

        Dim Region As RegionCodes, Power As UInt16, Value As Byte, Mode As PowerMode, Temperature As Byte
        Reader.BootFirmware()
        Reader.SetCurrentTagProtocol(ApplicationProtocol.Gen2)
        Reader.SetCurrentRegion(RegionCodes.EU)
        ' Powers are in centi-dBm, as the print below labels them: 2150 is 21.5 dBm for reading
        ' and 2000 is 20 dBm for writing.
        Reader.SetReadTxPower(2150)
        Reader.SetWriteTxPower(2000)
        Reader.SetMultiTagAntennaPort(Antennas.Ant1, Antennas.Ant1)
        Reader.SetReaderConfiguration(ReaderConfigCode.TransmitPowerSave, 1)
        Reader.SetProtocolConfiguration(ProtocolValue.Gen2, ProtocolValue.Gen2Session, Nothing, 1)
        Reader.SetPowerMode(PowerMode.MedSaving)
        Reader.GetCurrentRegion(Region)
        Reader.GetReadTxPower(Power)
        Reader.GetPowerMode(Mode)
        Reader.GetCurrentTemperature(Temperature)
        Console.WriteLine("Region {0}, read power {1} cdBm, power mode {2}, temperature {3} C", Region, Power, Mode, Temperature)
        Reader.GetReaderConfiguration(ReaderConfigCode.TransmitPowerSave, Value)
        Console.Write("Transmit power save {0}, ", Value)
        Reader.GetProtocolConfiguration(ProtocolValue.Gen2, ProtocolValue.Gen2Session, Value)
        Console.WriteLine("Gen2 session {0}", Value)

        Dim Count As Byte, Tags As List(Of RFIDTag) = Nothing
        If Not Reader.ReadTagMultiple(Count, 200) Then
            Console.WriteLine("Inventory: no tags (status &H{0:X4})", Reader.LastStatusCode)
            Return 0
        End If
        Reader.GetTagsInBuffer(MetaDataFlags.ALL, Tags)
        Console.WriteLine("Inventory: {0} tags", Count)
        For Each Tag As RFIDTag In Tags
            Console.WriteLine("  PC {0:X4} EPC {1}", Tag.Gen2PC, Tag.EPCString)
        Next
        ' This reads TID words 0 to 5 (96 bits) with the inventory. The Tags(0) below needs at
        ' least one tag in the refilled buffer.
        Reader.ReadTagMultipleWithData(MemoryBank.TID, 0, 6, Count, 200)
        Reader.GetTagsInBuffer(MetaDataFlags.ALL, Tags)
        Console.WriteLine("Inventory with TID:")
        For Each Tag As RFIDTag In Tags
            Console.WriteLine("  EPC {0} TID {1}", Tag.EPCString, Tag.TID)
        Next

        Dim First As RFIDTag = Tags(0)
        ' Each TID word becomes two bytes, high byte first, so &H1234 gives &H12, &H34. Six words
        ' give the 12 bytes (96 bits) the filter compares.
        Dim TIDBytes() As Byte = First.TagData.SelectMany(Function(Word) {CByte(Word >> 8), CByte(Word And &HFF)}).ToArray()
        Dim ByTID As New SelectFilter(SelectContents.TID, False, False, 0, 96, TIDBytes)
        Dim NewEPC() As UInt16 = First.EPC.ToArray()
        ' The sum is an Integer, so &HFFFF + 1 gives &H10000, and the mask wraps it to 0 before
        ' CUShort.
        NewEPC(NewEPC.Length - 1) = CUShort((NewEPC(NewEPC.Length - 1) + 1) And &HFFFF)
        Console.WriteLine("Write EPC {0} selected by TID: {1}", ArrayEx.AsString(NewEPC, "", ""), Reader.C1G2WriteMemoryBank(2, MemoryBank.EPC, 0, ByTID, NewEPC))
        ' The kill password is in reserved words 0 and 1, high word first, so these words form
        ' &H12345678, the password of the second kill call.
        Console.WriteLine("Write kill password selected by TID: {0}", Reader.C1G2WriteMemoryBank(0, MemoryBank.RESERVED, 0, ByTID, {&H1234US, &H5678US}))
        Dim UserWords() As UInt16 = Nothing
        If Reader.C1G2WriteMemoryBank(0, MemoryBank.USER, 0, ByTID, {CUShort(Date.Now.Hour), CUShort(Date.Now.Minute)}) Then
            Reader.ReadTagData(MemoryBank.USER, 0, 2, 0, UserWords)
            Console.WriteLine("User memory: {0}", ArrayEx.AsString(UserWords, " ", ""))
        End If
        ' In Gen2 EPC memory the CRC and PC fill the first 32 bits, so the EPC starts at bit 32,
        ' and 96 bits cover a six-word EPC. The filter uses the EPC written above.
        Dim ByEPC As New SelectFilter(SelectContents.SelectOnEPCMemory, False, False, 32, 96, New RFIDTag With {.EPC = NewEPC}.EPCBytes)
        Console.WriteLine("Kill with a wrong password: {0} (status &H{1:X4})", Reader.C1G2KillTag(&H1111, ByEPC), Reader.LastStatusCode)
        Console.WriteLine("Kill: {0}", Reader.C1G2KillTag(&H12345678UI, ByEPC))

        Dim Program As ProgramCodes, Flash() As UInt16 = Nothing, SectorSize As UInt32?
        Reader.WriteFlashSector(0, 16, FlashMemorySector.FIRMWARE_SECTOR_C, {1, 2, 3, 4})
        Reader.ReadFlash(FlashMemorySector.FIRMWARE_SECTOR_C, 16, 2, Flash)
        Reader.GetSectorSize(FlashMemorySector.FIRMWARE_SECTOR_C, SectorSize)
        Console.WriteLine("Flash: {0}, sector size {1}, image CRC {2}", ArrayEx.AsString(Flash, " ", ""), SectorSize, Reader.VerifyImageCRC())
        Reader.StartBootloader()
        Reader.GetCurrentProgram(Program)
        Console.Write("Program after start bootloader: {0}, ", Program)
        Reader.BootFirmware()
        Reader.GetCurrentProgram(Program)
        Console.WriteLine("after boot firmware: {0}", Program)
        Reader.Disconnect()
        Return 0
    End Function

End Module
