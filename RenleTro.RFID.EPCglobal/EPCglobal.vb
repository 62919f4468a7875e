Namespace RenleTro.RFID.EPCglobal

    ''' <summary>
    ''' Word indexes in tag data read as the PC followed by the EPC words.
    ''' </summary>
    Public Module TagMemory
        Public Const EPC_PC_WORD As Integer = 0
        Public Const EPC_DATA_OFFSET As Integer = 1
    End Module

End Namespace
