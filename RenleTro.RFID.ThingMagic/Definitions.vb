Namespace RenleTro.RFID.ThingMagic

    ' Codes of the M5e serial protocol (as the reader's public serial protocol documents them).

    Public Enum BaudRates As UInteger
        ''' <summary>
        ''' Each member's value is the rate itself in bits per second, so CUInt of a member gives
        ''' the number a serial port takes. The UInteger base matters because a 16-bit type cannot
        ''' hold any rate above 65535.
        ''' </summary>
        Baud9600 = 9600
        Baud19200 = 19200
        Baud38400 = 38400
        Baud57600 = 57600
        Baud115200 = 115200
        Baud230400 = 230400
        Baud460800 = 460800
        Baud921600 = 921600
    End Enum

    ''' <summary>
    ''' The program the reader runs.
    ''' </summary>
    Public Enum ProgramCodes As Byte
        ''' <summary>
        ''' None is zero, the value a ProgramCodes field has before anything is assigned to it.
        ''' </summary>
        None = 0
        Bootloader = &H11
        App = &H12
    End Enum

    Public Enum Antennas As Byte
        Ant1 = 1
        Ant2 = 2
        ''' <summary>
        ''' Antenna1 and Antenna2 have the same values as Ant1 and Ant2, so either spelling compares
        ''' equal.
        ''' </summary>
        Antenna1 = Ant1
        Antenna2 = Ant2
    End Enum

    Public Enum RegionCodes As Byte
        UNSPEC = 0
        NA = 1
        EU = 2
        ''' <summary>
        ''' The name is bracketed because In is a Visual Basic keyword. Code still refers to the
        ''' member as RegionCodes.IN.
        ''' </summary>
        [IN] = 3
        JP = 4
        CN = &H51
    End Enum

    Public Enum ApplicationProtocol As UShort
        Gen2 = 5
    End Enum

    ''' <summary>
    ''' A tag protocol, and the Gen2 parameters of the protocol configuration.
    ''' </summary>
    Public Enum ProtocolValue As Byte
        ''' <summary>
        ''' Gen2Session, Gen2Target, Gen2TagEncoding and StartingQ are keys of Gen2 settings. Gen2
        ''' (5) names the protocol itself and has the same value as ApplicationProtocol.Gen2. Which
        ''' kind a value is depends on the field it came from.
        ''' </summary>
        Gen2Session = 0
        Gen2Target = 1
        Gen2TagEncoding = 2
        Gen2 = 5
        StartingQ = &H12
    End Enum

    ''' <summary>
    ''' What a select filter compares with the tag.
    ''' </summary>
    Public Enum SelectContents As Byte
        Disabled = 0
        SelectOnEPC = 1
        SelectOnTID = 2
        SelectOnUser = 3
        SelectOnEPCMemory = 4
        AccessPassword = 5
        ''' <summary>
        ''' EPC, TID and Pattern repeat the values of SelectOnEPC, SelectOnTID and
        ''' SelectOnEPCMemory. In a Select Case over SelectContents, only the first matching case
        ''' runs for an alias and its original.
        ''' </summary>
        EPC = SelectOnEPC
        TID = SelectOnTID
        Pattern = SelectOnEPCMemory
    End Enum

    Public Enum ReaderConfigCode As Byte
        TransmitPowerSave = 1
        ExtendedEPC = 2
    End Enum

    ''' <summary>
    ''' Which fields a tag record of the tag buffer holds.
    ''' </summary>
    Public Enum MetaDataFlags As UShort
        ''' <summary>
        ''' Each member is one bit, so fields combine with Or. For example, RSSI Or ANTENNAID is
        ''' &amp;H6, a record holding signal strength and antenna.
        ''' </summary>
        READCOUNT = &H1
        RSSI = &H2
        ANTENNAID = &H4
        FREQUENCY = &H8
        TIMESTAMP = &H10
        BURSTCOUNT = &H20
        PROTOCOL = &H40
        DATA = &H80
        ''' <summary>
        ''' ALL is &amp;HFF, the eight bits from READCOUNT to DATA (1 + 2 + ... + 128 = 255), and no
        ''' bit above DATA.
        ''' </summary>
        ALL = &HFF
    End Enum

    Public Enum FlashMemorySector As Byte
        FIRMWARE_SECTOR_C = &HC
        FIRMWARE_SECTOR_D = &HD
    End Enum

    Public Enum GPOutput As Byte
        GPO1 = 1
        GPO2 = 2
    End Enum

    Public Enum PowerMode As Byte
        Full = 0
        MinimalSaving = 1
        MedSaving = 2
        MaxSaving = 3
    End Enum

    Public Enum UserMode As Byte
        Unspecified = 0
        Printer = 1
        Conveyor = 2
        Portal = 3
        HandHeld = 4
    End Enum

    Public Enum StatisticsFlag As Byte
        RFOnTime = 1
        NoiseFloor = 2
        NoiseFloorTxOn = 8
    End Enum

    Public Enum OemTransportStatisticsControlCodes As Byte
        GET_CLEAR_TRANSPORT_STATISTICS = 0
    End Enum

    ''' <summary>
    ''' The status word of a reply.
    ''' </summary>
    Public Enum StatusCode As UShort
        ''' <summary>
        ''' CommandOK is zero, so a reply's status word can be tested for it by comparing with 0.
        ''' </summary>
        CommandOK = &H0
        WrongMessageLength = &H100
        InvalidOpcode = &H101
        UnimplementedOpcode = &H102
        InvalidParameterValue = &H105
        InvalidBaudRate = &H10A
        NoTagsFound = &H400
        WriteFailed = &H406
        InvalidKillPassword = &H40C
        KillFailed = &H40E
        MemoryOverrun = &H423
        MemoryLocked = &H424
        AntennaNotConnected = &H503
    End Enum

    ''' <summary>
    ''' The class holds only nested enums, and its private constructor keeps it from being
    ''' instantiated.
    ''' </summary>
    Public NotInheritable Class MercuryDefs
        Private Sub New()
        End Sub

        Public Enum MercuryAPI_Cmd As Byte
            DISCOVER_COMM_TECH = 0
        End Enum

        Public Enum MercuryAPI_Error As UShort
            SUCCESS = 0
            ''' <summary>
            ''' &amp;HFFFF is the largest UShort, with every bit set, so it cannot equal SUCCESS.
            ''' </summary>
            NOT_INITIALIZED = &HFFFF
        End Enum
    End Class

End Namespace

Namespace RenleTro.RFID.ThingMagic.C1G2

    ''' <summary>
    ''' These are the four Gen2 memory banks in their standard numbering, 0 to 3.
    ''' </summary>
    Public Enum MemoryBank As Byte
        RESERVED = 0
        EPC = 1
        TID = 2
        USER = 3
    End Enum

    ''' <summary>
    ''' These are the four Gen2 inventory sessions; a tag keeps a separate A or B flag (Target) for
    ''' each one.
    ''' </summary>
    Public Enum Session As Byte
        S0 = 0
        S1 = 1
        S2 = 2
        S3 = 3
    End Enum

    Public Enum Target As Byte
        A = 0
        B = 1
    End Enum

    Public Enum Status As UShort
        ''' <summary>
        ''' This takes the value of StatusCode.NoTagsFound (&amp;H400), so a reply status and this
        ''' member are equal once cast to the same enum.
        ''' </summary>
        ErrorTagDoesNotExist = StatusCode.NoTagsFound
    End Enum

    Public Enum AccessStatus As Byte
        Success = 0
    End Enum

    Public Enum ErrorCodes As Byte
        None = 0
    End Enum

    Public Enum WriteResult As Byte
        Success = 0
    End Enum

    ''' <summary>
    ''' The fields of a tag record (MetaDataFlags), as flag and mask.
    ''' </summary>
    Public Module Gen2Defs
        ''' <summary>
        ''' Each field is a single bit, so its mask equals its flag. A field is present when (flags
        ''' And MF_x_mask) &lt;&gt; 0.
        ''' </summary>
        Public Const MF_READCOUNT As UShort = MetaDataFlags.READCOUNT
        Public Const MF_READCOUNT_mask As UShort = MF_READCOUNT
        Public Const MF_RSSI As UShort = MetaDataFlags.RSSI
        Public Const MF_RSSI_mask As UShort = MF_RSSI
        Public Const MF_ANTENNAID As UShort = MetaDataFlags.ANTENNAID
        Public Const MF_ANTENNAID_mask As UShort = MF_ANTENNAID
        Public Const MF_FREQUENCY As UShort = MetaDataFlags.FREQUENCY
        Public Const MF_FREQUENCY_mask As UShort = MF_FREQUENCY
        Public Const MF_TIMESTAMP As UShort = MetaDataFlags.TIMESTAMP
        Public Const MF_TIMESTAMP_mask As UShort = MF_TIMESTAMP
        Public Const MF_BURSTCOUNT As UShort = MetaDataFlags.BURSTCOUNT
        Public Const MF_BURSTCOUNT_mask As UShort = MF_BURSTCOUNT
        Public Const MF_PROTOCOL As UShort = MetaDataFlags.PROTOCOL
        Public Const MF_PROTOCOL_mask As UShort = MF_PROTOCOL
        Public Const MF_DATA As UShort = MetaDataFlags.DATA
        Public Const MF_DATA_mask As UShort = MF_DATA
        ''' <summary>
        ''' MF_GEN2_Q is bit 8 (&amp;H100), which lies outside MetaDataFlags.ALL (&amp;HFF), so
        ''' asking for ALL does not include it.
        ''' </summary>
        Public Const MF_GEN2_Q As UShort = &H100
        Public Const MF_GEN2_Q_mask As UShort = MF_GEN2_Q
        ''' <summary>
        ''' Option word of the direct tag commands.
        ''' </summary>
        Public Const MF_HEX As UShort = 0
    End Module

End Namespace
