Imports RenleTro.RFID.EPCglobal.TDS

Namespace RenleTro.CabineTRACK.MelleLio

''' <summary>
''' The URN scheme of the MelleLio tags: SCHEME_TAG_IMPL &amp; SCHEME_TAG_SEP &amp; "type:body".
''' </summary>
Public Module MelleLioScheme
    Public Const SCHEME_TAG_IMPL As String = "urn:mellelio:tag"
    Public Const SCHEME_TAG_SEP As Char = ":"c
End Module

''' <summary>
''' The header of a MelleLio tag as the PC gives it (its AFI), and the parts of a URI body.
''' </summary>
Public NotInheritable Class MelleLioTagHeader
    Public Const TDS_CALVENEX_PLACARD_HEADER As Byte = EPCEncoding.POLY_ITEM_AFI
    Public Const BODY_SEP As Char = "."c
    Public Const HEADER_INDEX As Integer = 0
    Public Const SUB_HEADER_INDEX As Integer = 1
    Public Const TAG_ENCODING_PARTS_INDEX_FIELD1 As Integer = 2

    Private Sub New()
    End Sub

    Public Shared Function GetHeaderValue(ByVal Gen2PC As UInt16) As Byte
        Return CByte(MelleLioTag.ExtractAFIFromGen2PC(Gen2PC))
    End Function
End Class

''' <summary>
''' The PC of a non-EPC MelleLio tag carries its sub-type code in the AFI.
''' </summary>
Public NotInheritable Class MelleLioSubTypeTagHeader
    Public Const TDS_CALVENEX_PLACARD_SUBTYPECODE As Byte = EPCEncoding.POLY_ITEM_AFI

    Private Sub New()
    End Sub

    Public Shared Function HasSubTypeCode(ByVal Gen2PC As UInt16) As Boolean
        Return NonEPCTag.IsNonEPCGen2PC(Gen2PC)
    End Function

    Public Shared Function GetSubTypeCode(ByVal Gen2PC As UInt16) As Byte
        Return CByte(MelleLioTag.ExtractAFIFromGen2PC(Gen2PC))
    End Function
End Class

Partial Public Class MelleLioTag

    ''' <summary>
    ''' Words of the tag data (PC and EPC) and of the EPC of a 96-bit MelleLio tag.
    ''' </summary>
    Protected Const NumWordsInTagBody As Integer = 7
    Protected Const NumWordsInEPCData As Integer = 6

#Region " PC "

    Public Shared Function ExtractAFIFromGen2PC(ByVal Gen2PC As UInt16) As Integer
        Return Gen2PC And &HFF
    End Function

    ''' <summary>
    ''' A tag of another AFI than the CabineTRACK item tags.
    ''' </summary>
    Public Shared Function IsSpiderTagFromGen2PC(ByVal Gen2PC As UInt16) As Boolean
        Return ExtractAFIFromGen2PC(Gen2PC) <> POLY_ITEM_AFI
    End Function

    ''' <summary>
    ''' The PC holds no more of the body than the AFI.
    ''' </summary>
    Public Shared Function ComputeTagBodySubHeaderFromGen2PC(ByVal Gen2PC As UInt16) As Byte
        Return CByte(ExtractAFIFromGen2PC(Gen2PC))
    End Function

#End Region

#Region " Conversion "

    Public Shared Function TryConvertTagDataToMelleLioTag(ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16) As MelleLioTag
        Return TryCast(EPCEncoding.Parse(Gen2PC, EPCData), MelleLioTag)
    End Function

    Public Shared Function TryConvertRawURIToMelleLioTag(ByVal RawURI As String) As MelleLioTag
        Dim Result As EPCEncoding = Nothing
        EPCEncoding.TryParseRawURI(RawURI, Result)
        Return TryCast(Result, MelleLioTag)
    End Function

    Public Shared Function TryConvertTagHexToMelleLioTag(ByVal TagHex As String) As MelleLioTag
        Dim Result As EPCEncoding = Nothing
        EPCEncoding.TryParseTagHex(TagHex, Result)
        Return TryCast(Result, MelleLioTag)
    End Function

    ''' <summary>
    ''' Orders tags by type, then by EPC words; Nothing comes first.
    ''' </summary>
    Public Shared Function Compare(ByVal v1 As MelleLioTag, ByVal v2 As MelleLioTag) As Integer
        If v1 Is Nothing OrElse v2 Is Nothing Then Return If(v1 Is Nothing, 0, 1) - If(v2 Is Nothing, 0, 1)
        Dim Result As Integer = String.CompareOrdinal(v1.GetType().FullName, v2.GetType().FullName)
        If Result = 0 Then Result = String.CompareOrdinal(v1.ToHexString(), v2.ToHexString())
        Return Result
    End Function

#End Region

#Region " Tag Body "

    Protected Sub TagInit(ByVal AFI As Byte, ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16)
        InitMelleLioTag(EPCData.Length * 16, Gen2PC, EPCData)
    End Sub

    Protected Sub SetTagData(ByVal NumBits As Integer, ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16)
        InitMelleLioTag(NumBits, Gen2PC, EPCData)
    End Sub

    Protected ReadOnly Property TagBodyAFI() As Byte
        Get
            Return Header
        End Get
    End Property

    Protected ReadOnly Property TagBodySubHeader() As Byte
        Get
            Return SubHeader
        End Get
    End Property

    ''' <summary>
    ''' Stores Value in Width bits from bit Offset of the EPC words; a value that does not fit
    ''' throws.
    ''' </summary>
    Private Sub SetField(ByVal Name As String, ByVal Offset As Integer, ByVal Width As Integer, ByVal Value As UInt64)
        If Width < 64 AndAlso Value >> Width <> 0 Then
            Throw New ArgumentOutOfRangeException(Name, Value, String.Format("{0}: {1} does not fit in {2} bits", _EncodingScheme, Name, Width))
        End If
        SetBits(Offset, Width, Value)
    End Sub

    Protected Function GetSegmentedString(ByVal Name As String, ByVal Offset As Integer, ByVal Width As Integer, ByVal Decoder As Func(Of UInt64, String)) As String
        Return Decoder(GetBits(Offset, Width))
    End Function

    Protected Sub SetSegmentedString(ByVal Name As String, ByVal Offset As Integer, ByVal Width As Integer, ByVal Encoder As Func(Of String, UInt64), ByVal Value As String)
        SetField(Name, Offset, Width, Encoder(Value))
    End Sub

    Protected Function DecodeUrnTagField(ByVal Name As String, ByVal Offset As Integer, ByVal Width As Integer, ByVal Decoder As Func(Of UInt64, String)) As String
        Return GetSegmentedString(Name, Offset, Width, Decoder)
    End Function

    Protected Sub EncodeUrnTagField(ByVal Name As String, ByVal Offset As Integer, ByVal Width As Integer, ByVal Encoder As Func(Of String, UInt64), ByVal Value As String)
        SetSegmentedString(Name, Offset, Width, Encoder, Value)
    End Sub

    ''' <summary>
    ''' A number field whose value must lie in Min..Max.
    ''' </summary>
    Protected Function GetNumericValue(ByVal Name As String, ByVal Offset As Integer, ByVal Width As Integer, ByVal Min As UInt64, ByVal Max As UInt64) As UInt64
        Dim Value As UInt64 = GetBits(Offset, Width)
        If Value < Min OrElse Value > Max Then Throw New ArgumentOutOfRangeException(Name, Value, String.Format("{0}: {1} must be {2} to {3}", _EncodingScheme, Name, Min, Max))
        Return Value
    End Function

    Protected Sub SetNumericValue(ByVal Name As String, ByVal Offset As Integer, ByVal Width As Integer, ByVal Min As UInt64, ByVal Max As UInt64, ByVal Value As UInt64)
        If Value < Min OrElse Value > Max Then Throw New ArgumentOutOfRangeException(Name, Value, String.Format("{0}: {1} must be {2} to {3}", _EncodingScheme, Name, Min, Max))
        SetField(Name, Offset, Width, Value)
    End Sub

    ''' <summary>
    ''' The 64-bit identifier that follows the special-header word.
    ''' </summary>
    Protected Function GetEncodedTagId(Of T)(ByVal Name As String, ByVal SubHeader As Byte, ByVal AFI As Byte, ByVal Decoder As NumericDecoderDelegate) As T
        Return CType(Decoder(GetBits(16, 64)), T)
    End Function

    Protected Sub SetEncodedTagId(ByVal Name As String, ByVal SubHeader As Byte, ByVal AFI As Byte, ByVal Encoder As NumericEncoderDelegate, ByVal Value As String)
        SetField(Name, 16, 64, Encoder(Value))
    End Sub

#End Region

End Class
End Namespace
