Namespace RenleTro.RFID.ThingMagic

    ''' <summary>
    ''' The opcodes of the reader's serial protocol.
    ''' </summary>
    Partial Public Class MercuryCmdFrame

        ''' <summary>
        ''' This is the number of bytes in one 16-bit word, for turning word counts into byte
        ''' counts: for example, 6 EPC words take 12 bytes.
        ''' </summary>
        Public Const UWORDBYTES As Integer = 2
        ''' <summary>
        ''' This is the most frequencies one hop table may hold. Misc.HOP_TABLE_EXCEEDED is the text
        ''' about a table that holds more.
        ''' </summary>
        Public Const HOP_TABLE_MAX_FREQS As Integer = 62

        ''' <summary>
        ''' Each constant is an opcode byte for a command frame. Names ending in FLAG are opcodes as
        ''' well, not bit flags.
        ''' </summary>
        Public Const OP_DIRECT_MSG_READ_FLASH_CODE As Byte = &H2
        Public Const OP_DIRECT_MSG_GET_BOOTLDR_VER_FLAG As Byte = &H3
        Public Const OP_DIRECT_MSG_BOOTFW_FLAG As Byte = &H4
        Public Const OP_DIRECT_MSG_SET_BAUDRATE As Byte = &H6
        Public Const OP_DIRECT_MSG_VERIFYIMAGECRC_FLAG As Byte = &H8
        Public Const OP_DIRECT_MSG_BOOTLDR_FLAG As Byte = &H9
        Public Const OP_DIRECT_MSG_GET_CURRENT_PROGRAM_FLAG As Byte = &HC
        Public Const OP_DIRECT_MSG_FAC_CMD_WRITE_FLASH_SECS As Byte = &HD
        Public Const OP_DIRECT_MSG_FAC_CMD_GET_SECTOR_SIZE As Byte = &HE
        Public Const OP_DIRECT_MSG_FAC_CMD_ERASE_FLASH_SECTOR As Byte = &HF
        Public Const OP_DIRECT_MSG_READ_TAG_SINGLE_PROTOCOL_FLAG As Byte = &H21
        Public Const OP_DIRECT_MSG_READ_TAG_MUL_PROTOCOL_FLAG As Byte = &H22
        ''' <summary>
        ''' This has the same byte as READ_TAG_MUL_PROTOCOL_FLAG: one opcode under two names. A
        ''' reply matched by opcode gives the same value for both.
        ''' </summary>
        Public Const OP_DIRECT_MSG_READ_TAG_MUL_PROTOCOL_WITH_DATA_FLAG As Byte = &H22
        Public Const OP_DIRECT_MSG_WRITE_TAG_EPC_FLAG As Byte = &H23
        Public Const OP_DIRECT_MSG_WRITE_TAG_DATA_FLAG As Byte = &H24
        ''' <summary>
        ''' This has the same byte as WRITE_TAG_DATA_FLAG, so both names send opcode &amp;H24.
        ''' </summary>
        Public Const OP_DIRECT_MSG_WRITE_TAG_DATA_WITH_SINGULATION_FLAG As Byte = &H24
        Public Const OP_DIRECT_MSG_KILL_TAG_FLAG As Byte = &H26
        Public Const OP_DIRECT_MSG_READ_TAG_DATA_FLAG As Byte = &H28
        Public Const OP_DIRECT_MSG_GET_TAGS_BUFFER_FLAG As Byte = &H29
        ''' <summary>
        ''' This has the same byte as GET_TAGS_BUFFER_FLAG, so both names send opcode &amp;H29.
        ''' </summary>
        Public Const OP_DIRECT_MSG_GET_NO_OF_TAGS_BUFFER_FLAG As Byte = &H29
        Public Const OP_DIRECT_MSG_CLEAR_TAG_BUFFER_FLAG As Byte = &H2A
        Public Const OP_DIRECT_MSG_GET_USER_GPIO_INPUTS As Byte = &H66
        ''' <summary>
        ''' This has the same byte as GET_USER_GPIO_INPUTS, so both names send opcode &amp;H66.
        ''' </summary>
        Public Const OP_DIRECT_MSG_GET_USER_GPIO_OUTPUTS As Byte = &H66
        Public Const OP_DIRECT_MSG_GET_CURRENT_REGION_FLAG As Byte = &H67
        Public Const OP_DIRECT_MSG_GET_CURRENT_POWER_MODE_FLAG As Byte = &H68
        Public Const OP_DIRECT_MSG_GET_CURRENT_USER_MODE_FLAG As Byte = &H69
        Public Const OP_DIRECT_MSG_GET_READER_PARAMETER_FLAG As Byte = &H6A
        Public Const OP_DIRECT_MSG_GET_PROTOCOL_PARAM_FLAG As Byte = &H6B
        Public Const OP_DIRECT_MSG_GET_READER_STATISTICS_FLAG As Byte = &H6C
        Public Const OP_DIRECT_MSG_GET_AVAILABLE_PROTOCOLS_FLAG As Byte = &H70
        Public Const OP_DIRECT_MSG_GET_AVAILABLE_REGIONS_FLAG As Byte = &H71
        Public Const OP_DIRECT_MSG_GET_CURR_TEMPERATURE_FLAG As Byte = &H72
        Public Const OP_DIRECT_MSG_SET_SINGLE_ANT_PORT_FLAG As Byte = &H91
        ''' <summary>
        ''' This has the same byte as SET_SINGLE_ANT_PORT_FLAG, so both names send opcode &amp;H91.
        ''' </summary>
        Public Const OP_DIRECT_MSG_SET_MULT_TAGS_ANT_PORT_FLAG As Byte = &H91
        Public Const OP_DIRECT_MSG_SET_READ_TX_PWR_FLAG As Byte = &H92
        Public Const OP_DIRECT_MSG_SET_CURRENT_PROTOCOL As Byte = &H93
        Public Const OP_DIRECT_MSG_SET_WRITE_TX_PWR_FLAG As Byte = &H94
        Public Const OP_DIRECT_MSG_SET_FREQ_HOP_TABLE As Byte = &H95
        ''' <summary>
        ''' This has the same byte as SET_FREQ_HOP_TABLE, so both names send opcode &amp;H95.
        ''' </summary>
        Public Const OP_DIRECT_MSG_SET_LBT_TIME_FLAG As Byte = &H95
        Public Const OP_DIRECT_MSG_SET_USER_GPIO_OUTPUTS As Byte = &H96
        Public Const OP_DIRECT_MSG_SET_CURRENT_REGION_FLAG As Byte = &H97
        Public Const OP_DIRECT_MSG_SET_POWERMODE_FLAG As Byte = &H98
        Public Const OP_DIRECT_MSG_SET_USER_MODE_FLAG As Byte = &H99
        Public Const OP_DIRECT_MSG_SET_READER_PARAMETER_FLAG As Byte = &H9A
        Public Const OP_DIRECT_MSG_SET_PROTOCOL_PARAM_FLAG As Byte = &H9B

    End Class

    ''' <summary>
    ''' Status codes, sizes and field indexes of the replies.
    ''' </summary>
    Partial Public Class MercuryRspFrame

        ''' <summary>
        ''' This equals StatusCode.CommandOK, which is zero, so a status word can be compared with
        ''' either constant.
        ''' </summary>
        Public Const STATUS_SUCCESS As UInt16 = StatusCode.CommandOK
        Public Const ERR_TAG_ID_CRC_ERROR As UInt16 = &H401
        Public Const ERR_READ_CYCLE_IN_PROGRESS As UInt16 = &H402
        ''' <summary>
        ''' This has the same value as MercuryCmdFrame.UWORDBYTES; it is declared here for use
        ''' inside the reply class.
        ''' </summary>
        Public Const UWORDSIZE As Integer = 2
        ''' <summary>
        ''' The first word of a read-multiple request: the search flags.
        ''' </summary>
        Public Const OP_DIRECT_MSG_READ_TAG_MUL_RSP_FLAG As UInt16 = 0

        ''' <summary>
        ''' The SIZE_ constants are byte counts of a reply's data. The other int constants are byte
        ''' indexes into that data. For example, CURRENT_PROGRAM_CODE 0 is the only byte of the
        ''' one-byte program reply.
        ''' </summary>
        Public Const SIZE_DIRECT_MSG_GET_FILE_VER_RSP As Integer = 20
        Public Const SIZE_DIRECT_MSG_GET_CURRENT_PROGRAM_RSP As Integer = 1
        Public Const SIZE_DIRECT_MSG_FAC_CMD_GET_SECTOR_SIZE_RSP As Integer = 4
        Public Const CURRENT_PROGRAM_CODE As Integer = 0
        Public Const SIZE_DIRECT_MSG_RD_TAG_MULT_RSP_FLAG As Integer = 1
        Public Const RD_TAG_MULT_TAG_COUNT As Integer = 0
        Public Const SIZE_RD_TAG_MULT_DATA_RSP_FLAG As Integer = 3
        ''' <summary>
        ''' This is an index, not a size: the tags-read count sits at byte 2 of the read reply.
        ''' </summary>
        Public Const READ_TAG_DATA_NUM_TAGS_READ As Integer = 2
        Public Const SIZE_DIRECT_MSG_GET_NO_OF_TAGS_BUFFER_FLAG As Integer = 4
        ''' <summary>
        ''' With the element offset below, a record whose length is 16 bytes leaves 16 - 4 = 12
        ''' bytes of EPC, which is 6 words at UWORDSIZE 2.
        ''' </summary>
        Public Const SIZE_DIRECT_MSG_GET_TAGS_BUFFER_FLAG As Integer = 4
        ''' <summary>
        ''' Bytes of a tag record's length that are not EPC words: the PC and the EPC CRC.
        ''' </summary>
        Public Const SIZE_DIRECT_MSG_GET_TAGS_BUFFER_FLAG_ELEMENT_OFFSET As Integer = 4
        Public Const READ_TAG_SINGLE_TAG_DATA_LENGTH As Integer = 5
        Public Const SIZE_DIRECT_MSG_GET_CURRENT_REGION_RSP As Integer = 1
        Public Const SIZE_DIRECT_MSG_GET_CUR_SETTING_RSP As Integer = 1
        Public Const SIZE_DIRECT_MSG_GET_CURR_TEMPERATURE_FLAG As Integer = 1
        Public Const SIZE_DIRECT_MSG_GET_USER_GPIO_INPUTS_RSP As Integer = 2
        Public Const SIZE_DIRECT_MSG_GET_USER_GPIO_OUTPUTS_RSP As Integer = 2
        Public Const SIZE_DIRECT_MSG_GET_READER_PARAMETER_TXPOWER_RSP As Integer = 3
        Public Const SIZE_DIRECT_MSG_GET_READER_PARAMETER_PROTO_RSP As Integer = 3
        Public Const SIZE_DIRECT_MSG_GET_AVAILABLE_PROTOCOLS_FLAG As Integer = 2
        Public Const SIZE_DIRECT_MSG_GET_AVAILABLE_REGIONS_FLAG As Integer = 1

    End Class

End Namespace

Namespace RenleTro.RFID.ThingMagic.C1G2

    Partial Public Class RFIDTag
        ''' <summary>
        ''' This has the same value as MercuryCmdFrame.UWORDBYTES; it is declared in the tag class
        ''' so the class can use it without qualification.
        ''' </summary>
        Public Const UWORDBYTES As Integer = 2
    End Class

End Namespace
