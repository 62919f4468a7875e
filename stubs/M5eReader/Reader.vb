' Stand-in for the ThingMagic M5e reader: answers the frames of the reader's serial protocol, as
' RenleTro.RFID.ThingMagic builds and parses them, for the tags of a TagField.
Imports RenleTro.RFID.ThingMagic
Imports RenleTro.Utility
Imports Cmd = RenleTro.RFID.ThingMagic.MercuryCmdFrame

''' <summary>
''' Keeps the reader's settings, tag buffer and flash sectors in fields and answers each request
''' frame from them and the TagField. All of this runs under one lock, so every session shares the
''' same state.
''' </summary>
Public Class Reader
    Private ReadOnly mField As TagField
    Private mProgram As ProgramCodes = ProgramCodes.Bootloader
    Private mBaudRate As UInt32 = 9600
    Private mRegion As Byte = RegionCodes.NA
    Private mProtocol As UInt16 = ApplicationProtocol.Gen2
    Private mTxPort As Byte = 1, mRxPort As Byte = 1
    Private mReadPower As UInt16 = 3000, mWritePower As UInt16 = 3000
    Private mPowerMode As Byte, mUserMode As Byte, mLbtTime As UInt32
    Private mHopTable() As UInt32 = {}
    Private ReadOnly mOutputs(1) As Boolean
    Private ReadOnly mReaderParameters As New Dictionary(Of Byte, Byte)
    Private ReadOnly mProtocolParameters As New Dictionary(Of Integer, Byte)
    Private ReadOnly mFlash As New Dictionary(Of Byte, Byte()) From {{FlashMemorySector.FIRMWARE_SECTOR_C, New Byte(4095) {}}, {FlashMemorySector.FIRMWARE_SECTOR_D, New Byte(4095) {}}}
    ' Tag buffer of the last inventory: each tag with the data its embedded read gave
    Private ReadOnly mBuffer As New List(Of KeyValuePair(Of FieldTag, UInt16()))
    Private mReadIndex As Integer
    Private mReadCycles As Integer

    ''' <summary>
    ''' The temperature is fixed in this stub, while the M5e reports the temperature it measures.
    ''' </summary>
    Public Const Temperature As Byte = 31

    Public Sub New(ByVal Field As TagField)
        mField = Field
    End Sub

    ''' <summary>
    ''' The reply to one command frame.
    ''' </summary>
    Public Function Answer(ByVal Request As MercuryCmdFrame) As MercuryRspFrame
        SyncLock Me
            mField.Refresh()
            Dim Data As New ByteWriter()
            Dim Status As UInt16
            Try
                Status = Execute(Request.Command, New ByteReader(Request.Payload), Request.Payload.Length, Data)
            Catch ex As IO.EndOfStreamException
                Status = StatusCode.WrongMessageLength
            End Try
            If Status <> 0 Then Data = New ByteWriter()
            Return New MercuryRspFrame(Request.Command, Status, Data.ToBytes())
        End SyncLock
    End Function

    Private Function Execute(ByVal Op As Byte, ByVal Request As ByteReader, ByVal Length As Integer, ByVal Reply As ByteWriter) As UInt16
        Select Case Op
            Case Cmd.OP_DIRECT_MSG_GET_CURRENT_PROGRAM_FLAG
                Reply.WriteByte(mProgram)
            Case Cmd.OP_DIRECT_MSG_BOOTFW_FLAG
                mProgram = ProgramCodes.App
            Case Cmd.OP_DIRECT_MSG_BOOTLDR_FLAG
                mProgram = ProgramCodes.Bootloader
            Case Cmd.OP_DIRECT_MSG_GET_BOOTLDR_VER_FLAG
                Reply.WriteUInt32(&H9010300UI) ' bootloader 09.01.03.00
                Reply.WriteUInt32(&H18000000UI) ' hardware
                Reply.WriteUInt32(&H20101118UI) ' application date 2010-11-18
                Reply.WriteUInt32(&H1070101UI) ' application 01.07.01.01
                Reply.WriteUInt32(&H10UI) ' protocols: Gen2
            Case Cmd.OP_DIRECT_MSG_SET_BAUDRATE
                Dim Baud As UInt32 = Request.ReadUInt32()
                If Not [Enum].IsDefined(GetType(BaudRates), Baud) Then Return StatusCode.InvalidBaudRate
                mBaudRate = Baud
            Case Cmd.OP_DIRECT_MSG_SET_CURRENT_REGION_FLAG
                mRegion = Request.ReadByte()
            Case Cmd.OP_DIRECT_MSG_GET_CURRENT_REGION_FLAG
                Reply.WriteByte(mRegion)
            Case Cmd.OP_DIRECT_MSG_SET_CURRENT_PROTOCOL
                mProtocol = Request.ReadUInt16()
            Case Cmd.OP_DIRECT_MSG_SET_SINGLE_ANT_PORT_FLAG
                Request.ReadByte()
                mTxPort = Request.ReadByte()
                mRxPort = Request.ReadByte()
            Case Cmd.OP_DIRECT_MSG_SET_READ_TX_PWR_FLAG
                mReadPower = Request.ReadUInt16()
                Console.WriteLine("Read power {0} cdBm", mReadPower)
            Case Cmd.OP_DIRECT_MSG_SET_WRITE_TX_PWR_FLAG
                mWritePower = Request.ReadUInt16()
            Case Cmd.OP_DIRECT_MSG_SET_READER_PARAMETER_FLAG
                Request.ReadByte()
                mReaderParameters(Request.ReadByte()) = Request.ReadByte()
            Case Cmd.OP_DIRECT_MSG_SET_PROTOCOL_PARAM_FLAG
                Dim Key As Integer = (CInt(Request.ReadByte()) << 8) Or Request.ReadByte()
                Dim Values() As Byte = Request.ReadBytes(Length - 2)
                mProtocolParameters(Key) = If(Values.Length > 0, Values(Values.Length - 1), CByte(0))
            Case Cmd.OP_DIRECT_MSG_GET_PROTOCOL_PARAM_FLAG
                Dim Protocol As Byte = Request.ReadByte(), Parameter As Byte = Request.ReadByte()
                Dim Value As Byte = 0
                mProtocolParameters.TryGetValue((CInt(Protocol) << 8) Or Parameter, Value)
                Reply.WriteBytes({Protocol, Parameter, Value})
            Case Cmd.OP_DIRECT_MSG_GET_READER_PARAMETER_FLAG
                Return ReadParameter(Request, Length, Reply)
            Case Cmd.OP_DIRECT_MSG_SET_FREQ_HOP_TABLE
                If Length = 5 AndAlso Request.ReadByte() = 0 Then
                    mLbtTime = Request.ReadUInt32()
                Else
                    mHopTable = Request.ReadUInt32Array(Length \ 4)
                End If
            Case Cmd.OP_DIRECT_MSG_SET_USER_GPIO_OUTPUTS
                Dim Pin As Byte = Request.ReadByte()
                If Pin < 1 OrElse Pin > 2 Then Return StatusCode.InvalidParameterValue
                mOutputs(Pin - 1) = Request.ReadBoolean()
            Case Cmd.OP_DIRECT_MSG_GET_USER_GPIO_INPUTS
                Reply.WriteBoolean(mOutputs(0))
                Reply.WriteBoolean(mOutputs(1))
            Case Cmd.OP_DIRECT_MSG_SET_POWERMODE_FLAG
                mPowerMode = Request.ReadByte()
            Case Cmd.OP_DIRECT_MSG_GET_CURRENT_POWER_MODE_FLAG
                Reply.WriteByte(mPowerMode)
            Case Cmd.OP_DIRECT_MSG_SET_USER_MODE_FLAG
                mUserMode = Request.ReadByte()
            Case Cmd.OP_DIRECT_MSG_GET_CURRENT_USER_MODE_FLAG
                Reply.WriteByte(mUserMode)
            Case Cmd.OP_DIRECT_MSG_GET_READER_STATISTICS_FLAG
                ' Any statistic is given as the number of read cycles run so far
                Request.ReadByte()
                Reply.WriteBytes({0, Request.ReadByte(), CByte(Math.Min(mReadCycles, 255))})
            Case Cmd.OP_DIRECT_MSG_GET_AVAILABLE_PROTOCOLS_FLAG
                Reply.WriteUInt16(ApplicationProtocol.Gen2)
            Case Cmd.OP_DIRECT_MSG_GET_AVAILABLE_REGIONS_FLAG
                Reply.WriteBytes({RegionCodes.NA, RegionCodes.EU, RegionCodes.IN, RegionCodes.JP, RegionCodes.CN})
            Case Cmd.OP_DIRECT_MSG_GET_CURR_TEMPERATURE_FLAG
                Reply.WriteByte(Temperature)
            Case Cmd.OP_DIRECT_MSG_READ_TAG_MUL_PROTOCOL_FLAG
                Return Inventory(Request, Length, Reply)
            Case Cmd.OP_DIRECT_MSG_GET_TAGS_BUFFER_FLAG
                Return TagBuffer(Request, Length, Reply)
            Case Cmd.OP_DIRECT_MSG_CLEAR_TAG_BUFFER_FLAG
                mBuffer.Clear()
                mReadIndex = 0
            Case Cmd.OP_DIRECT_MSG_READ_TAG_SINGLE_PROTOCOL_FLAG
                If mField.Tags.Count = 0 Then Return StatusCode.NoTagsFound
                Dim Tag As FieldTag = mField.Tags(0)
                Reply.WriteByte(CByte(ApplicationProtocol.Gen2))
                Reply.WriteUInt16(0)
                Reply.WriteUInt16(Tag.EPC)
                Reply.WriteUInt16(Tag.EPCCRC())
            ' This stub always reads the first tag of the field and ignores the timeout, while the
            ' M5e reads a tag it singulates among those in its field.
            Case Cmd.OP_DIRECT_MSG_READ_TAG_DATA_FLAG
                Request.ReadUInt16()
                Dim Bank As Byte = Request.ReadByte(), Pointer As UInt32 = Request.ReadUInt32(), Count As Byte = Request.ReadByte()
                Dim Password As UInt32 = Request.ReadUInt32()
                If mField.Tags.Count = 0 Then Return StatusCode.NoTagsFound
                ' A tag with an access password answers only when it is given
                If Password <> ((CUInt(mField.Tags(0).Reserved(2)) << 16) Or mField.Tags(0).Reserved(3)) Then Return StatusCode.MemoryLocked
                Dim Memory() As UInt16 = mField.Tags(0).Bank(Bank)
                If Pointer + Count > Memory.Length Then Return StatusCode.MemoryOverrun
                Reply.WriteUInt16(Memory.Skip(CInt(Pointer)).Take(Count).ToArray())
            Case Cmd.OP_DIRECT_MSG_WRITE_TAG_DATA_FLAG
                Return WriteData(Request, Length)
            Case Cmd.OP_DIRECT_MSG_WRITE_TAG_EPC_FLAG
                Request.ReadUInt16()
                Request.ReadUInt16()
                If mField.Tags.Count = 0 Then Return StatusCode.NoTagsFound
                Dim Tag As FieldTag = mField.Tags(0)
                Tag.EPC = Request.ReadUWordArray((Length - 4) \ 2)
                Tag.PC = CUShort((Tag.PC And &H7FF) Or (Tag.EPC.Length << 11))
                mField.Save()
            Case Cmd.OP_DIRECT_MSG_KILL_TAG_FLAG
                Request.ReadUInt16()
                Dim Options As Byte = Request.ReadByte(), Password As UInt32 = Request.ReadUInt32()
                Request.ReadByte()
                Dim Selected As List(Of FieldTag) = SelectTags(Options, Request)
                If Selected.Count = 0 Then Return StatusCode.NoTagsFound
                For Each Tag As FieldTag In Selected
                    Dim KillPassword As UInt32 = (CUInt(Tag.Reserved(0)) << 16) Or Tag.Reserved(1)
                    If Password = 0 OrElse Password <> KillPassword Then Return StatusCode.InvalidKillPassword
                    mField.Tags.Remove(Tag)
                Next
                mField.Save()
            Case Cmd.OP_DIRECT_MSG_READ_FLASH_CODE
                Dim Address As UInt32 = Request.ReadUInt32(), Sector As Byte = Request.ReadByte(), Count As Byte = Request.ReadByte()
                If Not mFlash.ContainsKey(Sector) OrElse Address + 2 * Count > mFlash(Sector).Length Then Return StatusCode.InvalidParameterValue
                Reply.WriteBytes(mFlash(Sector).Skip(CInt(Address)).Take(2 * Count).ToArray())
            Case Cmd.OP_DIRECT_MSG_FAC_CMD_WRITE_FLASH_SECS
                Request.ReadUInt32()
                Dim Address As UInt32 = Request.ReadUInt32(), Sector As Byte = Request.ReadByte()
                Dim Bytes() As Byte = Request.ReadBytes(Length - 9)
                If Not mFlash.ContainsKey(Sector) OrElse Address + Bytes.Length > mFlash(Sector).Length Then Return StatusCode.InvalidParameterValue
                Bytes.CopyTo(mFlash(Sector), CInt(Address))
            Case Cmd.OP_DIRECT_MSG_FAC_CMD_ERASE_FLASH_SECTOR
                Request.ReadUInt32()
                Dim Address As UInt32 = Request.ReadUInt32(), Sector As Byte = Request.ReadByte()
                If Not mFlash.ContainsKey(Sector) OrElse Address > mFlash(Sector).Length Then Return StatusCode.InvalidParameterValue
                Array.Clear(mFlash(Sector), CInt(Address), mFlash(Sector).Length - CInt(Address))
            Case Cmd.OP_DIRECT_MSG_FAC_CMD_GET_SECTOR_SIZE
                Dim Sector As Byte = Request.ReadByte()
                If Not mFlash.ContainsKey(Sector) Then Return StatusCode.InvalidParameterValue
                Reply.WriteUInt32(CUInt(mFlash(Sector).Length))
            ' This stub answers success without checking any image, while the M5e verifies the CRC
            ' of its application image.
            Case Cmd.OP_DIRECT_MSG_VERIFYIMAGECRC_FLAG
            Case Else
                Return StatusCode.InvalidOpcode
        End Select
        Return 0
    End Function

    Private Function ReadParameter(ByVal Request As ByteReader, ByVal Length As Integer, ByVal Reply As ByteWriter) As UInt16
        If Length = 0 Then
            ' The frequency hop table
            Reply.WriteUInt32Array(mHopTable)
            Return 0
        End If
        Dim First As Byte = Request.ReadByte()
        Select Case First
            Case GET_CURRENT_PROTOCOL_PARAM
                Reply.WriteUInt16(mProtocol)
                Reply.WriteByte(0)
            Case GET_READ_TX_POWER_PARAM, GET_WRITE_TX_POWER_PARAM
                Reply.WriteByte(0)
                Reply.WriteUInt16(If(First = GET_READ_TX_POWER_PARAM, mReadPower, mWritePower))
            Case GET_LBT_TIME_PARAM
                Reply.WriteByte(0)
                Reply.WriteUInt32(mLbtTime)
            Case GET_CONNECTED_PORTS_PARAM
                Reply.WriteBytes({mTxPort, mRxPort})
            Case 0
                Dim Key As Byte = Request.ReadByte()
                If Key = GET_VERSION_PARAM Then
                    Reply.WriteUInt32(&H18000000UI)
                Else
                    Dim Value As Byte = 0
                    mReaderParameters.TryGetValue(Key, Value)
                    Reply.WriteBytes({0, Key, Value})
                End If
            Case Else
                Return StatusCode.InvalidParameterValue
        End Select
        Return 0
    End Function

    ''' <summary>
    ''' A read cycle: the buffer is filled anew with the tags in the field, each with the words of
    ''' the embedded read when one is asked for.
    ''' </summary>
    Private Function Inventory(ByVal Request As ByteReader, ByVal Length As Integer, ByVal Reply As ByteWriter) As UInt16
        Dim Timeout As UInt16, Bank As Byte = 0, Pointer As UInt32, Count As Byte = 0
        If Length = 4 Then
            Request.ReadUInt16()
            Timeout = Request.ReadUInt16()
        Else
            Request.ReadByte()
            Request.ReadUInt16()
            Timeout = Request.ReadUInt16()
            Request.ReadBytes(6)
            Bank = Request.ReadByte()
            Pointer = Request.ReadUInt32()
            Count = Request.ReadByte()
        End If
        ' This stub waits at most one second whatever the timeout, while the M5e keeps searching
        ' for the whole timeout.
        Threading.Thread.Sleep(Math.Min(CInt(Timeout), 1000))
        mReadCycles += 1
        mBuffer.Clear()
        mReadIndex = 0
        For Each Tag As FieldTag In mField.Tags
            Dim Data() As UInt16 = If(Count > 0, Tag.Bank(Bank).Skip(CInt(Pointer)).Take(Count).ToArray(), New UInt16() {})
            mBuffer.Add(New KeyValuePair(Of FieldTag, UInt16())(Tag, Data))
        Next
        If mBuffer.Count = 0 Then Return StatusCode.NoTagsFound
        If Length <> 4 Then Reply.WriteUInt16(0)
        Reply.WriteByte(CByte(mBuffer.Count))
        Return 0
    End Function

    ''' <summary>
    ''' Without a request: the read and write index of the buffer. With the metadata flags: the next
    ''' records, as many as fit in one frame.
    ''' </summary>
    Private Function TagBuffer(ByVal Request As ByteReader, ByVal Length As Integer, ByVal Reply As ByteWriter) As UInt16
        If Length = 0 Then
            Reply.WriteUInt16(CUShort(mReadIndex))
            Reply.WriteUInt16(CUShort(mBuffer.Count))
            Return 0
        End If
        Dim Flags As UInt16 = Request.ReadUInt16()
        Dim Records As New List(Of Byte())
        Dim Size As Integer = 4
        While mReadIndex < mBuffer.Count
            Dim Record() As Byte = TagRecord(Flags, mBuffer(mReadIndex).Key, mBuffer(mReadIndex).Value)
            If Size + Record.Length > 250 Then Exit While
            Records.Add(Record)
            Size += Record.Length
            mReadIndex += 1
        End While
        Reply.WriteUInt16(CUShort(mReadIndex - Records.Count))
        Reply.WriteByte(CByte(mBuffer.Count))
        Reply.WriteByte(CByte(Records.Count))
        For Each Record As Byte() In Records
            Reply.WriteBytes(Record)
        Next
        Return 0
    End Function

    Private Function TagRecord(ByVal Flags As UInt16, ByVal Tag As FieldTag, ByVal Data() As UInt16) As Byte()
        Dim Record As New ByteWriter()
        If (Flags And MetaDataFlags.READCOUNT) <> 0 Then Record.WriteByte(1)
        ' RSSI is always 201 here, which is -55 as a signed byte, while the M5e reports the
        ' strength of each tag's reply.
        If (Flags And MetaDataFlags.RSSI) <> 0 Then Record.WriteByte(CByte(256 - 55))
        If (Flags And MetaDataFlags.ANTENNAID) <> 0 Then Record.WriteByte(CByte((mTxPort << 4) Or mRxPort))
        ' The frequency is always 915000 \ 100 = 9150 in this stub, not the channel the M5e read
        ' the tag on.
        If (Flags And MetaDataFlags.FREQUENCY) <> 0 Then Record.WriteUInt16(CUShort(915000 \ 100))
        If (Flags And MetaDataFlags.TIMESTAMP) <> 0 Then Record.WriteUInt32(CUInt(Environment.TickCount And &H7FFFFFFF))
        If (Flags And MetaDataFlags.BURSTCOUNT) <> 0 Then Record.WriteUInt16(1)
        If (Flags And MetaDataFlags.PROTOCOL) <> 0 Then Record.WriteByte(CByte(mProtocol))
        If (Flags And MetaDataFlags.DATA) <> 0 Then
            Record.WriteUInt16(CUShort(Data.Length * 2))
            Record.WriteUInt16(Data)
        End If
        Record.WriteUInt16(CUShort(4 + 2 * Tag.EPC.Length))
        Record.WriteUInt16(Tag.PC)
        Record.WriteUInt16(Tag.EPC)
        Record.WriteUInt16(Tag.EPCCRC())
        Return Record.ToBytes()
    End Function

    ''' <summary>
    ''' The tags a select filter names: option, then (TID: bit length, data; EPC, user, EPC memory:
    ''' bit address, bit length, data). Option 0 selects every tag.
    ''' </summary>
    Private Function SelectTags(ByVal Options As Byte, ByVal Request As ByteReader) As List(Of FieldTag)
        Select Case Options And &H1F
            Case SelectContents.Disabled, SelectContents.AccessPassword
                Return mField.Tags.ToList()
            Case SelectContents.SelectOnTID
                Dim Bits As Byte = Request.ReadByte()
                Dim Data() As Byte = Request.ReadBytes((Bits + 7) \ 8)
                Return mField.Tags.Where(Function(Tag) Tag.Matches(2, 0, Bits, Data)).ToList()
            Case Else
                Dim Address As UInt32 = Request.ReadUInt32(), Bits As Byte = Request.ReadByte()
                Dim Data() As Byte = Request.ReadBytes((Bits + 7) \ 8)
                Dim Bank As Integer = If(Options = SelectContents.SelectOnUser, 3, 1)
                Return mField.Tags.Where(Function(Tag) Tag.Matches(Bank, CInt(Address), Bits, Data)).ToList()
        End Select
    End Function

    ''' <summary>
    ''' Writes words to a bank of the one tag the filter selects (or the only tag in the field).
    ''' </summary>
    Private Function WriteData(ByVal Request As ByteReader, ByVal Length As Integer) As UInt16
        Request.ReadUInt16()
        Dim Options As Byte = Request.ReadByte()
        Dim Pointer As UInt32 = Request.ReadUInt32()
        Dim Bank As Byte = Request.ReadByte()
        Request.ReadUInt32()
        Dim Selected As List(Of FieldTag) = SelectTags(Options, Request)
        Dim Words() As UInt16 = Request.ReadUWordArray(CInt(Request.Length - Request.Position) \ 2)
        If Selected.Count = 0 Then Return StatusCode.NoTagsFound
        If Selected.Count > 1 Then Return StatusCode.WriteFailed
        If Not Selected(0).Write(Bank, CInt(Pointer), Words) Then Return StatusCode.MemoryOverrun
        mField.Save()
        Return 0
    End Function
End Class
