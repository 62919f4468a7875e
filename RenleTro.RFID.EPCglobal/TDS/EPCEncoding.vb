Imports System.Text.RegularExpressions

Namespace RenleTro.RFID.EPCglobal.TDS

    Public Delegate Function NumericDecoderDelegate(ByVal EncodedValue As UInt64) As Object
    Public Delegate Function NumericEncoderDelegate(ByVal Value As String) As UInt64

    ''' <summary>
    ''' A tag identity: the Gen2 PC word and the EPC words, read as one of the registered tag
    ''' encodings. EPC-class encodings register with EPCTagEncodingScheme, non-EPC tags (toggle bit
    ''' of the PC set) with NonEPCTagFactory; an EPC that no encoding claims is an UnknownEncoding.
    ''' </summary>
    <CLSCompliant(False)>
    Public MustInherit Class EPCEncoding

#Region " Constants "

        ''' <summary>
        ''' AFI and body sub-header of the CabineTRACK item tags (the low byte of their PC &amp;H3107).
        ''' </summary>
        Public Const POLY_ITEM_AFI As Byte = 7
        Public Const POLY_ITEM_SUBHEADER As Byte = 7
        Public Const ENCODING_FIELD_NAME_LOOKUP As String = "EncodedValue"

#End Region

        Protected _Gen2PC As UInt16
        Protected mEPCData() As UInt16

        Protected Sub New()
            mEPCData = New UInt16() {}
        End Sub

        Protected Sub New(ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16)
            _Gen2PC = Gen2PC
            mEPCData = CType(EPCData.Clone(), UInt16())
        End Sub

#Region " Parsing "

        ''' <summary>
        ''' Reads a PC and its EPC words as the encoding that claims them. Never Nothing for an EPC
        ''' array: an EPC no encoding claims is returned as an UnknownEncoding.
        ''' </summary>
        Public Shared Function Parse(ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16) As EPCEncoding
            If EPCData Is Nothing Then Throw New ArgumentNullException("EPCData")
            Dim Result As EPCEncoding
            If NonEPCTag.IsNonEPCGen2PC(Gen2PC) Then
                Result = NonEPCTagFactory.Create(Gen2PC, EPCData)
            Else
                Result = EPCTagEncodingScheme.Create(Gen2PC, EPCData)
            End If
            If Result Is Nothing Then Result = New UnknownEncoding(Gen2PC, EPCData)
            Return Result
        End Function

        ''' <summary>
        ''' Reads a tag URI (full or short) or the hex of the PC and EPC words.
        ''' </summary>
        Public Shared Function TryParse(ByVal Text As String, ByRef Result As EPCEncoding) As Boolean
            Return TryParseRawURI(Text, Result) OrElse TryParseTagHex(Text, Result)
        End Function

        ''' <summary>
        ''' Reads "PPPPEEEE...": the PC word then the EPC words in hex; spaces, ':' and '-' between
        ''' digits are ignored. The number of EPC words must be the one the PC gives.
        ''' </summary>
        Public Shared Function TryParseTagHex(ByVal TagHex As String, ByRef Result As EPCEncoding) As Boolean
            Result = Nothing
            If TagHex Is Nothing Then Return False
            Dim Hex As String = TagHex.Replace(" ", "").Replace(":", "").Replace("-", "")
            If Hex.Length < 4 OrElse Hex.Length Mod 4 <> 0 OrElse Not Regex.IsMatch(Hex, "^[0-9A-Fa-f]+$") Then Return False
            Dim Words(Hex.Length \ 4 - 1) As UInt16
            For i As Integer = 0 To Words.Length - 1
                Words(i) = Convert.ToUInt16(Hex.Substring(i * 4, 4), 16)
            Next
            If Words.Length - 1 <> NonEPCTag.ComputeNumWordsFromGen2PC(Words(0)) Then Return False
            Result = Parse(Words(0), Words.Skip(1).ToArray())
            Return True
        End Function

        ''' <summary>
        ''' Reads a tag URI with the registered encodings.
        ''' </summary>
        Public Shared Function TryParseRawURI(ByVal RawURI As String, ByRef Result As EPCEncoding) As Boolean
            Result = Nothing
            If String.IsNullOrEmpty(RawURI) Then Return False
            Result = NonEPCTagFactory.ParseUri(RawURI)
            If Result Is Nothing Then Result = EPCTagEncodingScheme.ParseUri(RawURI)
            Return Result IsNot Nothing
        End Function

#End Region

#Region " Text "

        Protected MustOverride ReadOnly Property _EncodingScheme() As String

        ''' <summary>
        ''' The tag URI up to its body, or Nothing for an encoding with no URI.
        ''' </summary>
        Public Overridable ReadOnly Property UriTagPrefix() As String
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' The fields of the tag as text; by default the hex of the PC and EPC words.
        ''' </summary>
        Public Overridable Function GetEncodingString() As String
            Return _Gen2PC.ToString("X4") & ToHexString()
        End Function

        ''' <summary>
        ''' The body of the tag URI: the encoding string after its last ':'.
        ''' </summary>
        Protected Overridable Function GetUriBody() As String
            Dim Text As String = GetEncodingString()
            Return Text.Substring(Text.LastIndexOf(":"c) + 1)
        End Function

        Public Function PureIdentityURI() As String
            If UriTagPrefix Is Nothing Then Return Nothing
            Return UriTagPrefix & GetUriBody()
        End Function

        ''' <summary>
        ''' The description of the tag for a person.
        ''' </summary>
        Public Overridable Function ConvertToString() As String
            Return GetEncodingString()
        End Function

        ''' <summary>
        ''' What kind of tag or item this is.
        ''' </summary>
        Public Overridable Function GetTagTypeString() As String
            Return _EncodingScheme
        End Function

        ''' <summary>
        ''' The URI where the encoding has one, else the hex of the PC and EPC words; either parses
        ''' back with TryParse.
        ''' </summary>
        Public Overrides Function ToString() As String
            If UriTagPrefix IsNot Nothing Then Return PureIdentityURI()
            Return _Gen2PC.ToString("X4") & ToHexString()
        End Function

#End Region

#Region " EPC Words "

        ''' <summary>
        ''' The EPC words only, as written to the EPC bank from word 2 (the PC is not part of it).
        ''' </summary>
        Public Function ToWordArray() As UInt16()
            Return CType(mEPCData.Clone(), UInt16())
        End Function

        ''' <summary>
        ''' The EPC words as hex, four upper-case digits a word, no separator.
        ''' </summary>
        Public Function ToHexString() As String
            Return String.Concat(mEPCData.Select(Function(Word) Word.ToString("X4")))
        End Function

        Public Function CopyDefinition() As EPCEncoding
            Dim Copy As EPCEncoding = CType(MemberwiseClone(), EPCEncoding)
            Copy.mEPCData = ToWordArray()
            Return Copy
        End Function

        ''' <summary>
        ''' The same encoding with the same EPC words; the PC is not compared, since a tag keeps its
        ''' own PC when its EPC is written.
        ''' </summary>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Dim Other As EPCEncoding = TryCast(obj, EPCEncoding)
            Return Other IsNot Nothing AndAlso Other.GetType() Is Me.GetType() AndAlso Other.mEPCData.SequenceEqual(mEPCData)
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return ToHexString().GetHashCode()
        End Function

        ''' <summary>
        ''' Width bits of the EPC words from bit Offset on, counting from the most significant bit
        ''' of the first word.
        ''' </summary>
        Protected Function GetBits(ByVal Offset As Integer, ByVal Width As Integer) As UInt64
            If Offset < 0 OrElse Width < 1 OrElse Width > 64 OrElse Offset + Width > mEPCData.Length * 16 Then Throw New ArgumentOutOfRangeException("Offset")
            Dim Value As UInt64 = 0
            For Bit As Integer = Offset To Offset + Width - 1
                Value = (Value << 1) Or CULng((mEPCData(Bit \ 16) >> (15 - Bit Mod 16)) And 1)
            Next
            Return Value
        End Function

        Protected Sub SetBits(ByVal Offset As Integer, ByVal Width As Integer, ByVal Value As UInt64)
            If Offset < 0 OrElse Width < 1 OrElse Width > 64 OrElse Offset + Width > mEPCData.Length * 16 Then Throw New ArgumentOutOfRangeException("Offset")
            For Bit As Integer = Offset + Width - 1 To Offset Step -1
                Dim Mask As UInt16 = CUShort(1 << (15 - Bit Mod 16))
                mEPCData(Bit \ 16) = If((Value And 1UL) <> 0, mEPCData(Bit \ 16) Or Mask, mEPCData(Bit \ 16) And Not Mask)
                Value >>= 1
            Next
        End Sub

        Public Shared Function ConvertBitsToWords(ByVal NumBits As Integer) As Integer
            Return (NumBits + 15) \ 16
        End Function

#End Region

#Region " Errors "

        Public Shared Function EncodingExceptionInvalidUri(ByVal EncodingScheme As String, ByVal Uri As String) As Exception
            Return New ArgumentException(String.Format("{0}: not a valid tag URI: {1}", EncodingScheme, Uri), "Uri")
        End Function

        Public Shared Function AddressExceptionOutOfRange(ByVal EncodingScheme As String, ByVal Field As String, ByVal Value As Object, ByVal Limit As String) As Exception
            Return New ArgumentOutOfRangeException(Field, Value, String.Format("{0}: {1} must be {2}", EncodingScheme, Field, Limit))
        End Function

        Public Shared Function [Error](ByVal EncodingScheme As String, ByVal Uri As String) As Exception
            Return EncodingExceptionInvalidUri(EncodingScheme, Uri)
        End Function

        Public Shared Function [Error](ByVal EncodingScheme As String, ByVal Field As String, ByVal Value As Object, ByVal Message As String) As Exception
            Return New ArgumentException(String.Format("{0}: {1} = {2}: {3}", EncodingScheme, Field, Value, Message), Field)
        End Function

#End Region

    End Class

    ''' <summary>
    ''' An EPC that no registered encoding claims.
    ''' </summary>
    <CLSCompliant(False)>
    Public Class UnknownEncoding
        Inherits EPCEncoding

        Public Sub New(ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16)
            MyBase.New(Gen2PC, EPCData)
        End Sub

        Protected Overrides ReadOnly Property _EncodingScheme() As String
            Get
                Return "Unknown"
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Tag data that is not of the encoding it was read as.
    ''' </summary>
    Public Class InvalidTagException
        Inherits ArgumentException

        Public Sub New(ByVal Message As String, ByVal ParamName As String)
            MyBase.New(Message, ParamName)
        End Sub
    End Class

End Namespace
