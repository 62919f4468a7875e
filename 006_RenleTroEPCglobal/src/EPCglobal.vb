Imports RenleTro.RFID.EPCglobal.TDS

Namespace RenleTro.RFID.EPCglobal

    ''' <summary>
    ''' Word indexes in tag data read as the PC followed by the EPC words.
    ''' </summary>
    Public Module TagMemory
        Public Const EPC_PC_WORD As Integer = 0
        Public Const EPC_DATA_OFFSET As Integer = 1
    End Module

    ''' <summary>
    ''' Other names of EPCEncoding.TryParseTagHex and TryParseRawURI.
    ''' </summary>
    <CLSCompliant(False)>
    Public NotInheritable Class BitDecoderManager
        Public Shared Function TryDecode(ByVal TagHex As String, ByRef Result As EPCEncoding) As Boolean
            Return EPCEncoding.TryParseTagHex(TagHex, Result)
        End Function
    End Class

    <CLSCompliant(False)>
    Public NotInheritable Class BitDecoderEncoder
        Public Shared Function Decode(ByVal RawURI As String, ByRef Result As EPCEncoding) As Boolean
            Return EPCEncoding.TryParseRawURI(RawURI, Result)
        End Function
    End Class

End Namespace

Namespace RenleTro.RFID

    ''' <summary>
    ''' Another name of NonEPCTagFactory.Register.
    ''' </summary>
    <CLSCompliant(False)>
    Public NotInheritable Class TagDataConverter
        Public Shared Sub RegisterFactory(ByVal Factory As NonEPCTagSubFactory)
            NonEPCTagFactory.Register(Factory)
        End Sub
    End Class

End Namespace
