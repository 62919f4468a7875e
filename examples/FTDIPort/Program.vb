' Example of RenleTro.FTDI: lists the FTDI USB devices, opens one by location and queries and sets
' it, then opens one by serial number as a connection, sends a line and prints the reply of the
' device behind the chip, and reads and writes the EEPROM user area.
' Usage: FTDIPort.exe <serial number> <location> [text]
Imports System.Threading
Imports RenleTro.Communications
Imports RenleTro.FTDI

Public Module Program

    Function Main(ByVal Args() As String) As Integer
        Dim Count As UInt32
        Dim Devices As List(Of FTDI.DeviceInfo) = Nothing
        ' Count and Devices are filled through ByRef arguments.
        FTDIUSBPort.GetNumberAttachedDevices(Count)
        Console.WriteLine("Devices: {0}", Count)
        FTDIUSBPort.GetDeviceList(Devices)
        For Each Device As FTDI.DeviceInfo In Devices
            ' Location is printed in hex, and the ID as eight hex digits.
            Console.WriteLine("  {0} ""{1}"" location &H{2:X} id &H{3:X8} {4}", Device.SerialNumber, Device.Description, Device.LocId, Device.ID, Device.Type)
        Next
        ' Without a serial number and a location, the program stops with exit code 2 after the
        ' listing.
        If Args.Length < 2 Then Return 2

        Dim Found As FTDI.DeviceInfo = Nothing
        ' Devices(0) needs at least one listed device. Found is filled again by the description
        ' search.
        If FTDIUSBPort.FindByID(Devices(0).ID, Found) Then Console.WriteLine("By VID/PID: {0}", Found.SerialNumber)
        If FTDIUSBPort.FindByDescription(Devices(0).Description, Found) Then Console.WriteLine("By description: {0}", Found.SerialNumber)

        ' Using disposes the port at End Using.
        Using Port As New FTDIUSBPort
            ' The location argument is hex: "1A2" becomes &H1A2 = 418.
            Port.Connect(Convert.ToUInt32(Args(1), 16))
            Console.WriteLine("Open by location {0}: {1}", Args(1), Port.IsConnected)
            ' These are filled through ByRef by the getters below.
            Dim Description As String = Nothing, Serial As String = Nothing, ID As UInt32, Type As FTDI.ChipType
            Dim Latency, ModemStatus, LineStatus, BitMode As Byte
            Port.SetLatency(4)
            Port.SetDTR(True)
            Port.SetRTS(False)
            Port.GetDescription(Description)
            Port.GetSerialNumber(Serial)
            Port.GetDeviceID(ID)
            Port.GetDeviceType(Type)
            Port.GetLatency(Latency)
            Port.GetPinStates(BitMode)
            Port.GetModemStatus(ModemStatus)
            Port.GetLineStatus(LineStatus)
            Console.WriteLine("  ""{0}"" {1} id &H{2:X8} {3}, latency {4} ms, bit mode {5}, modem &H{6:X2}, line &H{7:X2}", Description, Serial, ID, Type, Latency, BitMode, ModemStatus, LineStatus)
            ' The arguments are evaluated left to right, so ResetPort runs before ResetDevice.
            Console.WriteLine("  reset port {0}, reset device {1}", Port.ResetPort(), Port.ResetDevice())
        End Using

        ' 9600 baud, 8 data bits, no parity, one stop bit, RTS/CTS flow control.
        Dim Connection As New FTDIUSBConnection(Args(0), 9600, FTDI.Data_Bits.BITS_8, FTDI.Parity.NONE, FTDI.Stop_Bits.STOP_BIT_1, FTDI.Flow_Control.RTS_CTS)
        Dim Reply As New List(Of Byte)
        Dim Received As New AutoResetEvent(False)
        ' Each chunk adds its first Length bytes to Reply under its lock and wakes the wait below.
        AddHandler Connection.OnDataRx, Sub(Link As ByteStreamIO, Data() As Byte, Length As Integer)
                                            SyncLock Reply
                                                Reply.AddRange(Data.Take(Length))
                                            End SyncLock
                                            Received.Set()
                                        End Sub
        If Not Connection.Connect() Then
            Console.WriteLine("Open by serial number {0}: failed", Args(0))
            Return 1
        End If
        Console.WriteLine("Open by serial number {0}: {1} baud", Args(0), Connection.BaudRate)
        ' The text ends with a carriage return, so the default "HELLO" sends 6 bytes.
        Dim Line() As Byte = System.Text.Encoding.ASCII.GetBytes(If(Args.Length > 2, Args(2), "HELLO") & vbCr)
        Connection.Send(Line, Line.Length)
        ' The wait goes on until as many bytes as were sent have arrived, or until 2000 ms pass
        ' without a new chunk.
        While Reply.Count < Line.Length AndAlso Received.WaitOne(2000)
        End While
        ' TrimEnd drops the trailing carriage return and any other whitespace.
        Console.WriteLine("Reply: {0}", System.Text.Encoding.ASCII.GetString(Reply.ToArray()).TrimEnd())

        ' The same device, reached through the connection's own port.
        Dim Port2 As FTDIUSBPort = Connection.FTDIStream
        Dim Size, BytesRead As UInt32
        Port2.EEUserAreaSize(Size)
        ' Area is as long as the user area; a Size of 0 gives an empty array.
        Dim Area(CInt(Size) - 1) As Byte
        Port2.EEReadUserArea(Area, BytesRead)
        ' The NUL bytes that pad the area are trimmed before printing.
        Console.WriteLine("User area: {0} bytes, ""{1}""", BytesRead, System.Text.Encoding.ASCII.GetString(Area).TrimEnd(Chr(0)))
        ' The stamp is 15 ASCII bytes copied to the start of the area while the rest is kept, so
        ' the user area must hold at least 15 bytes.
        Dim Stamp() As Byte = System.Text.Encoding.ASCII.GetBytes(DateTime.Now.ToString("yyyyMMdd HHmmss"))
        Array.Copy(Stamp, Area, Stamp.Length)
        Console.WriteLine("Write user area: {0}", Port2.EEWriteUserArea(Area))
        Connection.Disconnect()
        ' This prints the state after Disconnect.
        Console.WriteLine("Connected after disconnect: {0}", Connection.IsConnected)
        Return 0
    End Function

End Module
