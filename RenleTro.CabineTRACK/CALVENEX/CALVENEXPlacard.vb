Imports System.Text
Imports System.Text.RegularExpressions
Imports Ep = RenleTro.RFID.EPCglobal
Imports Tds = RenleTro.RFID.EPCglobal.TDS
Imports Utl = RenleTro.Utility
Imports MelleLio = RenleTro.CabineTRACK.MelleLio

Namespace RenleTro.CabineTRACK.CALVENEX
    ''' <summary>
    ''' Represents an instance of the CALVENEX Placard Non-EPC Tag Data Standard
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    <CLSCompliant(False)> _
    Public Class CALVENEXPlacard
        Inherits MelleLio.MelleLioTag
        Implements IComparable(Of CALVENEXPlacard)
        Implements IEquatable(Of CALVENEXPlacard)

#Region " Constants "
        'Format of the "CALVENEX Placard" Tag
        '   The minimum total length of the tag sequence is 96 bits for CALVENEX Placard
        ' CALVENEX Placard Payload field:
        '   Constraints:
        '     1. Default "Pure Identity" PC value is 12551
        '     3. Colors are uniquely identified by a 1-4 character alpha-numeric identifier (AlphaCHAR subset of URNCHAR)
        '       Color Literals most be between 1-4 characters in length

#End Region
        ''' <summary>
        ''' The Default Gen2PC value for the CALVENEX Placard Sub-Type
        ''' </summary>
        ''' <remarks></remarks>
        Public Const DefaultPC As UShort = 12551
        ''' <summary>
        ''' The Number of Bits of EPC Payload encoded in every EPC Tag of the class
        ''' </summary>
        ''' <remarks></remarks>
        Public Const NumBits As Integer = 96
        ''' <summary>
        ''' The short name of the tag encoding
        ''' </summary>
        Public Const EncodingScheme As String = "CALVENEX-Placard"
        ''' <summary>
        ''' The tag type for Uri's
        ''' </summary>
        Public Const UriTagType As String = "calvenex-placard"
        ''' <summary>
        ''' RegEx selector pattern for Prefix of Uri Body (tag without scheme)
        ''' </summary>
        Public Const UriRegexPatternPrefix As String = "urn:mellelio:tag:calvenex-placard:"
        ''' <summary>
        ''' RegEx Selector for the Header Field of the Uri Body
        ''' </summary>
        ''' <remarks></remarks>
        Private Const UriRegexPatternSubHeader As String = "(1)"
        ''' <summary>
        ''' RegEx Selector for the Sub-Header Field of the Uri Body
        ''' </summary>
        ''' <remarks></remarks>
        Private Const UriRegexPatternSubTypeCode As String = "(0)"
        ''' <summary>
        ''' RegEx Selector Pattern for Color Code Portion of a Uri Body
        ''' </summary>
        ''' <remarks></remarks>
        Private Const UriRegexPatternColorCode As String = "[0-9A-Z]{1,4}"
        ''' <summary>
        ''' RegEx Selector Pattern for the Body of the Uri excluding the Scheme/Tag Type (If existing)
        ''' </summary>
        ''' <remarks></remarks>
        Public Const UriRegexPatternTagBody As String = UriRegexPatternSubHeader + "\." + UriRegexPatternSubTypeCode + "\." + UriRegexPatternColorCode
        ''' <summary>
        ''' RegEx Selector for the CALVENEX Placard Uri (excludes Encoding Scheme component)
        ''' </summary>
        ''' <remarks></remarks>
        Public Const UriRegexPatternTag As String = "^(?i)" + UriRegexPatternPrefix + "(?-i)" + UriRegexPatternTagBody + "$"
        ''' <summary>
        ''' RegEx Selector for the CALVENEX Placard Tag Uri Short (encoding scheme component only)
        ''' </summary>
        ''' <remarks></remarks>
        Public Const UriRegexPatternTagShort As String = "^(?i)" + UriTagType + ":" + "(?-i)" + UriRegexPatternTagBody + "$"
        ''' <summary>
        ''' Lower bound of valid range for the TDS "Header" field
        ''' </summary>
        ''' <remarks></remarks>
        Public Const MinHeaderValue As Byte = 1
        ''' <summary>
        ''' Upper bound of valid range for the TDS "Header" field
        ''' </summary>
        ''' <remarks></remarks>
        Public Const MaxHeaderValue As Byte = 1
        ''' <summary>
        ''' Lower bound of valid range for the TDS "Sub-Type" field
        ''' </summary>
        ''' <remarks></remarks>
        Public Const MinSubHeaderValue As Byte = 0
        ''' <summary>
        ''' Upper bound of valid range for the TDS "Sub-Type" field
        ''' </summary>
        ''' <remarks></remarks>
        Public Const MaxSubHeaderValue As Byte = 0
        ''' <summary>
        ''' Constraint on the smallest string length of the Color Code
        ''' </summary>
        ''' <remarks></remarks>
        Public Const MinColorCodeRefLength As Integer = 1
        ''' <summary>
        ''' Constraint on the largest string length of the Color Code
        ''' </summary>
        ''' <remarks></remarks>
        Public Const MaxColorCodeRefLength As Integer = 4
        ''' <summary>
        ''' Constraint on numerical value representing the smallest value of the encoded Color Code
        ''' </summary>
        ''' <remarks></remarks>
        Public Const MinColorCodeNumericValue As UInteger = 0UI
        ''' <summary>
        ''' Constraint on numerical value representing the largest value of the encoded Color Code
        ''' </summary>
        ''' <remarks></remarks>
        Public Const MaxColorCodeNumericValue As UInteger = UInteger.MaxValue

        ''' <summary>
        ''' Constructor for the CALVENEX Placard URI Tag.
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New(ColorCode As String)
            MyBase.New(NumBits, MelleLio.MelleLioTagHeader.TDS_CALVENEX_PLACARD_HEADER, MinHeaderValue, MinSubHeaderValue)
            Me.ColorCode = ColorCode
        End Sub
        Protected Friend Sub New(Gen2PC As UInt16, EPCData As UInt16())
            MyBase.New()
            ' Only the header derived from the PC is checked here. The sub-type code is not
            ' examined; IsValidGen2PC checks both.
            Dim headervalue As Byte = MelleLio.MelleLioTagHeader.GetHeaderValue(Gen2PC)
            If (headervalue <> MelleLio.MelleLioTagHeader.TDS_CALVENEX_PLACARD_HEADER) Then
                Throw New ArgumentException(String.Format("Gen2PC {0} identifies Tag Type {1}, not an CALVENEX Placard Tag Type", Gen2PC, headervalue), "Gen2PC")
            End If
            ' The header is verified before TagInit, so a PC belonging to another tag type throws
            ' ArgumentException and never initialises this instance.
            TagInit(MelleLio.MelleLioTagHeader.TDS_CALVENEX_PLACARD_HEADER, Gen2PC, EPCData)
        End Sub

        Public Property ColorCode As String
            Get
                ' The colour code occupies the 32 bits that start at bit 16 of the payload. Four
                ' 8-bit ASCII characters fill that span exactly, which is why codes are limited to
                ' four characters.
                Return DecodeUrnTagField("Field1", 16, 32, AddressOf DecodeColorCode)
            End Get
            Set(value As String)
                ' The setter goes through EncodeColorCode, so an empty code, a code longer than
                ' four characters or a code that fails the pattern throws instead of being stored.
                EncodeUrnTagField("Field1", 16, 32, AddressOf EncodeColorCode, value)
            End Set
        End Property

        Public Overrides Function GetEncodingString() As String
            ' A tag built from a colour code has header 1 and sub-header 0, which gives a body
            ' such as "1.0.RED" in the form the URI patterns expect.
            Return String.Format("{0}.{1}.{2}", Me.Header, Me.SubHeader, Me.ColorCode)
        End Function
        Public Function CompareTo(obj As Object) As Integer
            ' Any object that is not an MelleLioTag reaches Compare as Nothing.
            Return Compare(Me, TryCast(obj, MelleLio.MelleLioTag))
        End Function
        Public Function CompareTo(other As CALVENEXPlacard) As Integer Implements IComparable(Of CALVENEXPlacard).CompareTo
            Return Compare(Me, other)
        End Function
        Public Overloads Function Equals(other As CALVENEXPlacard) As Boolean Implements IEquatable(Of CALVENEXPlacard).Equals
            Return (Compare(Me, other) = 0)
        End Function
        Public Overloads Shared Function Compare(v1 As MelleLio.MelleLioTag, v2 As MelleLio.MelleLioTag) As Integer
            Return MelleLio.MelleLioTag.Compare(v1, v2)
        End Function
        Public Overloads Shared Function TryConvertTagDataToCALVENEXPlacard(Data As UInt16()) As CALVENEXPlacard
            If (Data Is Nothing) Then Return Nothing
            ' The array must hold exactly 7 words: the PC word plus six data words. Six 16-bit
            ' words make the 96-bit payload, so any other length returns Nothing instead of
            ' throwing.
            If (Data.Length <> 7) Then Return Nothing

            Dim Gen2PC As UInt16 = Data(Ep.EPC_PC_WORD)
            Dim EPCData As UInt16() = Utl.ArrayEx.GetSubset(Data, Ep.EPC_DATA_OFFSET, 6)
            Return TryConvertTagDataToCALVENEXPlacard(Gen2PC, EPCData)
        End Function
        Public Overloads Shared Function TryConvertTagDataToCALVENEXPlacard(Gen2PC As UInt16, EPCData As UInt16()) As CALVENEXPlacard
            If (EPCData Is Nothing) Then Return Nothing
            If (EPCData.Length <> 6) Then Return Nothing
            ' TryCast returns Nothing when the generic conversion produces some other tag type or
            ' no tag at all.
            Return TryCast(MelleLio.MelleLioTag.TryConvertTagDataToMelleLioTag(Gen2PC, EPCData), CALVENEXPlacard)
        End Function
        Public Shared Function TryConvertRawURItoCALVENEXPlacard(RawURI As String) As CALVENEXPlacard
            If (String.IsNullOrEmpty(RawURI)) Then Return Nothing
            Return TryCast(MelleLio.MelleLioTag.TryConvertRawURItoMelleLioTag(RawURI), CALVENEXPlacard)
        End Function
        Public Shared Function TryConvertTagHexToCALVENEXPlacard(HexString As String) As CALVENEXPlacard
            If (String.IsNullOrEmpty(HexString)) Then Return Nothing
            Return TryCast(MelleLio.MelleLioTag.TryConvertTagHexToMelleLioTag(HexString), CALVENEXPlacard)
        End Function
        Public Shared Function TryConvertTagDataToEPCEncoding(Gen2PC As UInt16, EPCData As UInt16()) As Tds.EPCEncoding
            Try
                ' The PC and each data word are written as four hex digits with no separator. For
                ' example, the default PC 12551 becomes "3107", followed by 24 hex digits for six
                ' words.
                Dim TagHex As String = Gen2PC.ToString("X4") & "" & Utl.ArrayEx.AsString(EPCData, "", "X4")
                Dim Result As Tds.EPCEncoding = Nothing
                Tds.EPCEncoding.TryParseTagHex(TagHex, Result)
                Return Result
            Catch ex As Exception
                Return Nothing
            End Try
        End Function
        Public Shared Function TryConvertTagHexToEPCEncoding(TagHex As String) As Tds.EPCEncoding
            Try
                Dim Result As Tds.EPCEncoding = Nothing
                Dim Success As Boolean = Tds.EPCEncoding.TryParseTagHex(TagHex, Result)
                Return Result
            Catch ex As Exception
                Return Nothing
            End Try
        End Function
        Public Shared Function TryConvertRawURIToEPCEncoding(RawURI As String) As Tds.EPCEncoding
            Try
                Dim Result As Tds.EPCEncoding = Nothing
                Dim Success As Boolean = Tds.EPCEncoding.TryParseRawURI(RawURI, Result)
                Return Result
            Catch ex As Exception
                Return Nothing
            End Try
        End Function
        ''' <summary>
        ''' Creates a new tag from the specified URI, throwing an exception if the Uri cannot be parsed into a Mellelio CALVENEX Placard Uri
        ''' </summary>
        ''' <param name="Uri">the URI to parse</param>
        ''' <returns>CALVENEXPlacard tag</returns>
        ''' <remarks></remarks>
        Public Shared Function ParseTagEncodingURI(Uri As String) As CALVENEXPlacard
            ' A short URI such as "calvenex-placard:1.0.RED" gets the scheme prepended, so both
            ' forms are then checked against the single full pattern.
            If (Regex.IsMatch(Uri, UriRegexPatternTagShort)) Then Uri = MelleLio.SCHEME_TAG_IMPL + MelleLio.SCHEME_TAG_SEP + Uri
            ' In this pattern only the prefix is case-insensitive. The body, including the colour
            ' code, must be upper-case to match.
            If (Regex.Match(Uri, UriRegexPatternTag).Success) Then
                Dim Parts As String() = Uri.Split(New Char() {MelleLio.SCHEME_TAG_SEP})
                Dim sBody As String = Parts(4)
                Parts = sBody.Split(New Char() {MelleLio.MelleLioTagHeader.BODY_SEP})
                Dim header As Byte = Byte.Parse(Parts(MelleLio.MelleLioTagHeader.HEADER_INDEX))
                Dim subheader As Byte = Byte.Parse(Parts(MelleLio.MelleLioTagHeader.SUB_HEADER_INDEX))
                Dim fieldone As String = Parts(MelleLio.MelleLioTagHeader.TAG_ENCODING_PARTS_INDEX_FIELD1)
                Try
                    ' The constructor runs the colour code through the encoding checks again, so a
                    ' failure there still surfaces as an exception to the caller.
                    Return New CALVENEXPlacard(fieldone)
                Catch ex As Exception
                    Throw ex
                End Try
            Else
                Throw [Error](EncodingScheme, Uri)
            End If
        End Function
        Public Shared Function TryParseTagEncodingURI(Str As String, ByRef Tag As CALVENEXPlacard) As Boolean
            Try
                ' Every exception thrown by ParseTagEncodingURI becomes a False result, with Tag
                ' set to Nothing.
                Tag = ParseTagEncodingURI(Str)
                Return True
            Catch ex As Exception
                Tag = Nothing
                Return False
            End Try
        End Function
        Public Shared Function IsValidGen2PC(Gen2PC As UInt16) As Boolean
            Select Case MelleLio.MelleLioTagHeader.GetHeaderValue(Gen2PC)
                Case MelleLio.MelleLioTagHeader.TDS_CALVENEX_PLACARD_HEADER
                    'Check the sub type code identifying this tag as an "CALVENEX Placard Tag Type"
                    If (MelleLio.MelleLioSubTypeTagHeader.HasSubTypeCode(Gen2PC)) Then
                        Dim SubTypeCode As Byte = MelleLio.MelleLioSubTypeTagHeader.GetSubTypeCode(Gen2PC)
                        Select Case SubTypeCode
                            Case MelleLio.MelleLioSubTypeTagHeader.TDS_CALVENEX_PLACARD_SUBTYPECODE
                                Return True
                            Case Else
                                Return False
                        End Select
                    Else
                        Return False
                    End If
                Case Else
                    Return False
            End Select
        End Function

        Public Shared Function IsValidColorCode(ColorCode As String, Optional ByRef Reason As String = Nothing) As Boolean
            If (ColorCode Is Nothing) Then
                Reason = "Is Nothing"
                Return False
            Else
                ' The code is upper-cased before it is checked, so a lower-case code is judged
                ' here by its upper-case form.
                ColorCode = ColorCode.ToUpper()
                If (ColorCode.Length() = 0) Then
                    Reason = "ColorCode has zero character length"
                    Return False
                ElseIf (ColorCode.Length > 4) Then
                    Reason = "ColorCode Length is greater than 4 characters"
                    Return False
                ElseIf (Not Regex.IsMatch(ColorCode, "^" + UriRegexPatternColorCode + "$")) Then
                    Reason = String.Empty
                    Return False
                Else
                    ' Reason is Nothing only when the result is True. Every failure path assigns a
                    ' value to Reason.
                    Reason = Nothing
                    Return True
                End If
            End If
        End Function
#Region " URI Encoding Lookups "
        Protected Overrides ReadOnly Property _EncodingScheme As String
            Get
                Return EncodingScheme
            End Get
        End Property
        Protected Overrides ReadOnly Property _UriTagType As String
            Get
                Return UriTagType
            End Get
        End Property
#End Region

#Region " URI Field-Coding Methods "
        Protected Shared Function EncodeColorCode(ColorCode As String) As UInteger
            If (ColorCode.Length < MinColorCodeRefLength) Then
                Throw [Error](EncodingScheme, "Field1", ColorCode, "555 - Color Code String Length is less than 1")
            ElseIf (ColorCode.Length > MaxColorCodeRefLength) Then
                Throw [Error](EncodingScheme, "Field1", ColorCode, "566 - Color Code String Length is greater than 4")
            ElseIf (Not Regex.IsMatch(ColorCode, "^" + UriRegexPatternColorCode + "$")) Then
                Throw [Error](EncodingScheme, "Field1", ColorCode, "23")
            Else
                Dim reader As Utl.ByteReader
                ' The code is left-padded with NUL characters to exactly four ASCII bytes, so it
                ' fills the 32-bit field. For example, "RED" becomes bytes 00 52 45 44, which are
                ' then read as one 32-bit value.
                Dim bytes As Byte() = New ASCIIEncoding().GetBytes(ColorCode.PadLeft(MaxColorCodeRefLength, ControlChars.NullChar))
                reader = New Utl.ByteReader(bytes)
                Dim value As UInteger = reader.ReadUInt32()
                Return value
            End If
        End Function
        Protected Shared Function DecodeColorCode(EncodedColorCode As ULong) As String
            Dim writer As New Utl.ByteWriter()
            ' Masking keeps only the low 32 bits of the field value, so the CUInt conversion
            ' cannot overflow even when the ULong holds more.
            writer.WriteUInt32(CUInt(EncodedColorCode And MaxColorCodeNumericValue))
            ' The NUL padding added when encoding is stripped here, so a code shorter than four
            ' characters decodes to its original length. "RED" comes back as "RED", not as four
            ' characters.
            Dim value As String = Encoding.ASCII.GetString(writer.ToBytes(), 0, writer.ToBytes().Length).ToUpper().Replace(vbNullChar, "")
            If (Not Regex.IsMatch(value, "^" + UriRegexPatternColorCode + "$")) Then
                Throw [Error](EncodingScheme, ENCODING_FIELD_NAME_LOOKUP, EncodedColorCode, "25 - Decoded string incorrect formatted")
            End If
            Return value
        End Function
#End Region
    End Class

#Region " Non-EPC Factory Class "
    Public Class CALVENEXPlacardFactory
        Inherits Tds.NonEPCTagSubFactory
        ''' <summary>
        ''' There is a single shared instance. Register passes this same object, so every
        ''' registration refers to one factory.
        ''' </summary>
        Protected Shared mInstance As New CALVENEXPlacardFactory()
        Protected Sub New()
            MyBase.New()
        End Sub
        Public Shared ReadOnly Property Instance As CALVENEXPlacardFactory
            Get
                Return mInstance
            End Get
        End Property
        ''' <summary>
        ''' This must be called before tag readers can recognise placard tags through the converter.
        ''' </summary>
        Public Shared Sub Register()
            Tds.NonEPCTagFactory.Register(mInstance)
        End Sub
        Public Overrides Function IsValidAFI(AFI As Byte) As Boolean
            Select Case AFI
                Case MelleLio.MelleLioTagHeader.TDS_CALVENEX_PLACARD_HEADER
                    Return True
                Case Else
                    Return False
            End Select
        End Function
        Public Overrides Function IsValidTagEncoding(Uri As String) As Boolean
            ' Only the full URI with its prefix is accepted here. The short "calvenex-placard:" form
            ' does not match this pattern, although ParseTagEncodingUri accepts it.
            Return Regex.IsMatch(Uri, CALVENEXPlacard.UriRegexPatternTag)
        End Function

        Public Overrides Function Create(Gen2PC As UInt16, EPCData() As UInt16) As Tds.NonEPCTag
            ' This overload always assumes the fixed 96-bit length of the placard tag.
            Return Create(CALVENEXPlacard.NumBits, Gen2PC, EPCData)
        End Function
        Public Overrides Function Create(NumBits As Integer, Gen2PC As UInt16, EPCData() As UInt16) As Tds.NonEPCTag
            ' The constructor throws ArgumentException when the PC header is not the placard
            ' header. Only a wrong tag length yields Nothing.
            Dim Tag As CALVENEXPlacard = New CALVENEXPlacard(Gen2PC, EPCData)
            If (Not IsValidTagLength(Tag.TagLengthBits)) Then
                Tag = Nothing
            End If
            Return Tag
        End Function
        Public Overrides Function ParseTagEncodingUri(Uri As String) As Tds.NonEPCTag
            Return CALVENEX.CALVENEXPlacard.ParseTagEncodingURI(Uri)
        End Function
    End Class
#End Region
End Namespace
