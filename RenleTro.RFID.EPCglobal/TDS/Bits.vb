Imports System.Runtime.CompilerServices

Namespace RenleTro.RFID.EPCglobal.TDS

    ''' <summary>
    ''' PC bits 10-0 (user memory and XPC indicators, toggle, AFI) that a tag class sets.
    ''' </summary>
    Public Enum Gen2PC_Flag As UShort
        ''' <summary>
        ''' The CabineTRACK item tags: toggle set (no EPC), AFI 7 (POLY_ITEM_AFI).
        ''' </summary>
        UserMemoryIndicator = &H107
    End Enum

End Namespace

Namespace RenleTro.RFID.EPCglobal.TDS.Bits

    Public Module BitExtensions

        ''' <summary>
        ''' The PC of a tag of NumBits EPC bits: the word count in bits 15-11, then the flags.
        ''' </summary>
        <Extension()>
        Public Function ToGen2PC(ByVal NumBits As Integer, ByVal Flags As Gen2PC_Flag) As UInt16
            Return CUShort((EPCEncoding.ConvertBitsToWords(NumBits) << 11) Or Flags)
        End Function

        ''' <summary>
        ''' Zeroed EPC words for NumBits bits; at least the header word.
        ''' </summary>
        <Extension()>
        Public Function ToEPCDataBits(ByVal NumBits As Integer) As UInt16()
            Return New UInt16(Math.Max(1, EPCEncoding.ConvertBitsToWords(NumBits)) - 1) {}
        End Function

        ''' <summary>
        ''' As above, with the header and sub-header in the first word.
        ''' </summary>
        <Extension()>
        Public Function ToEPCDataBits(ByVal NumBits As Integer, ByVal Header As Byte, ByVal SubHeader As Byte) As UInt16()
            Dim Data() As UInt16 = NumBits.ToEPCDataBits()
            Data(0) = CUShort((CInt(Header) << 8) Or SubHeader)
            Return Data
        End Function

    End Module

End Namespace
