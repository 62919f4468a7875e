' Provides two tag types for a MelleLio non-EPC RFID scheme. The first is a factory that plugs
' CALVENEX bay tags into the shared NonEPCTagFactory. The second is the CALVENEXEmployee tag,
' which carries a badge ID of up to eight uppercase letters or digits packed into one 64-bit
' field. Employee tags are built from a badge ID string, from a Gen2 PC word plus EPC words, from
' URIs, or from hex text; the Try... converters route through the inherited hex or raw-URI
' parsers, cast the result and return Nothing on failure. EncodeBadgeId and DecodeBadgeId link the
' BadgeId string to tag memory and must stay exact mirror images.
Imports System.Text
Imports System.Text.RegularExpressions
Imports RenleTro.CabineTRACK.MelleLio
Imports RenleTro.RFID.EPCglobal.TDS
Imports RenleTro.RFID.EPCglobal.TDS.EPCEncoding


Namespace RenleTro.CabineTRACK.CALVENEX


    ''' <summary>
    ''' Singleton sub-factory for CALVENEX bay tags; Register hands the one shared instance to
    ''' NonEPCTagFactory, and every call passes the same mInstance.
    ''' </summary>
    Public Class CALVENEXBayTagFactory
        Inherits NonEPCTagSubFactory

        ''' <summary>
        ''' Created once when the class is first used; the Protected constructor stops code outside
        ''' this class and its subclasses from making further instances.
        ''' </summary>
        Protected Shared mInstance As New CALVENEXBayTagFactory()


        Protected Sub New()
        End Sub


        Public Shared ReadOnly Property Instance() As CALVENEXBayTagFactory
            Get
                Return mInstance
            End Get
        End Property


        Public Shared Sub Register()
            NonEPCTagFactory.Register(mInstance)
        End Sub


        ''' <summary>
        ''' Only POLY_ITEM_AFI is accepted; any other AFI byte returns False, which makes Create
        ''' discard the tag it built.
        ''' </summary>
        Public Overrides Function IsValidAFI(AFI As Byte) As Boolean
            Select Case AFI
                Case POLY_ITEM_AFI
                    Return True
                Case Else
                    Return False
            End Select
        End Function


        Public Overrides Function IsValidTagEncoding(Uri As String) As Boolean
            ' The check is delegated to CALVENEXBayTag's tag pattern; a Nothing Uri makes
            ' Regex.IsMatch throw ArgumentNullException.
            Return Regex.IsMatch(Uri, CALVENEXBayTag.UriRegexPatternTag)
        End Function


        Public Overrides Function Create(Gen2PC As UInt16, EPCData() As UInt16) As NonEPCTag
            ' Supplies the bay tag's own bit count for callers that pass no length.
            Return Create(CALVENEXBayTag.NumBits, Gen2PC, EPCData)
        End Function


        Public Overrides Function Create(NumBits As Integer, Gen2PC As UInt16, EPCData() As UInt16) As NonEPCTag
            ' The tag is built first and its AFI checked afterwards, so a wrong AFI yields
            ' Nothing, while exceptions from the CALVENEXBayTag constructor still reach the
            ' caller.
            Dim newTag As CALVENEXBayTag = New CALVENEXBayTag(Gen2PC, EPCData)
            If Not IsValidAFI(newTag.AFI) Then
                newTag = Nothing
            End If
            Return newTag
        End Function


        Public Overrides Function ParseTagEncodingUri(Uri As String) As NonEPCTag
            Return CALVENEXBayTag.ParseTagEncodingURI(Uri)
        End Function

    End Class


    ''' <summary>
    ''' CALVENEX employee MelleLio nonEPC tag
    ''' </summary>
    <CLSCompliant(False)>
    Partial Public Class CALVENEXEmployee
        Inherits MelleLioTag
        Implements IComparable(Of CALVENEXEmployee), IEquatable(Of CALVENEXEmployee)

        Public Const DefaultPC As UInt16 = &H3107US  'NonEPC 96 bits no user memory
        ''' <summary>
        ''' Drives both the size passed to the base constructor and the word-count test in
        ''' IsValidGen2PC.
        ''' </summary>
        Public Const NumBits As Integer = 96

        Public Const EncodingScheme As String = "CALVENEX-Employee"
        Public Const UriTagType As String = "calvenex-employee"
        Public Const UriRegexPatternPrefix As String = "urn:mellelio:tag:calvenex-employee:"
        ''' <summary>
        ''' In a URI the sub-header and AFI fields must each be the literal digit 1.
        ''' </summary>
        Private Const UriRegexPattern_SubHeader As String = "(1)"
        Private Const UriRegexPattern_AFI As String = "(1)"
        ''' <summary>
        ''' One to eight characters from 0-9 and A-Z; eight such ASCII characters fill exactly the
        ''' 64 bits EncodeBadgeId packs them into.
        ''' </summary>
        Private Const UriRegexPattern_BadgeId As String = "[0-9A-Z]{1,8}"
        Public Const UriRegexPatternTagBody As String = UriRegexPattern_SubHeader + "\." _
                                                        + UriRegexPattern_AFI + "\." _
                                                        + UriRegexPattern_BadgeId
        ''' <summary>
        ''' (?i) lets the prefix match in any case, but (?-i) makes the body case-sensitive, so
        ''' "URN:MELLELIO:TAG:CALVENEX-EMPLOYEE:1.1.AB12" matches while "...:1.1.ab12" does not; ^
        ''' and $ demand a whole-string match.
        ''' </summary>
        Public Const UriRegexPatternTag As String = "^(?i)" + UriRegexPatternPrefix + "(?-i)" _
                                                           + UriRegexPatternTagBody _
                                                           + "$"
        ''' <summary>
        ''' This is the same body after a bare "calvenex-employee:", so ParseTagEncodingURI also
        ''' accepts URIs that lack the "urn:mellelio:tag:" scheme.
        ''' </summary>
        Public Const UriRegexPatternTagShort As String = "^(?i)" + UriTagType + ":(?-i)" _
                                                           + UriRegexPatternTagBody _
                                                           + "$"

        ''' <summary>
        ''' Header and sub-header ranges each hold the single value 1; the public constructor passes
        ''' the minimums.
        ''' </summary>
        Public Const MinHeaderValue As Byte = 1
        Public Const MaxHeaderValue As Byte = 1
        Public Const MinSubHeaderValue As Byte = 1
        Public Const MaxSubHeaderValue As Byte = 1

        Public Const MinBadgeIdRefLength As Integer = 1
        Public Const MaxBadgeIdRefLength As Integer = 8

        ''' <summary>
        ''' The numeric range spans every UInt64; DecodeBadgeId uses the maximum as its mask.
        ''' </summary>
        Public Const MinBadgeIdNumericValue As ULong = 0
        Public Const MaxBadgeIdNumericValue As ULong = UInt64.MaxValue


        Public Sub New(EmployeeBadgeId As String)
            ' Passes POLY_ITEM_AFI and the minimum header values to the base, then assigns
            ' BadgeId, which hands the string to SetEncodedTagId with EncodeBadgeId as encoder,
            ' whose checks reject IDs such as "ab12" or "123456789".
            MyBase.New(NumBits, POLY_ITEM_AFI, MinHeaderValue, MinSubHeaderValue)
            BadgeId = EmployeeBadgeId
        End Sub


        Protected Friend Sub New(Gen2PC As UInt16, EPCData() As UInt16)
            MyBase.New()

            ' Used for words read off a tag; the sub-header derived from the PC must equal
            ' POLY_ITEM_SUBHEADER, otherwise ArgumentException is thrown before any tag data is
            ' stored.
            Dim hdr As Byte = MelleLioTag.ComputeTagBodySubHeaderFromGen2PC(Gen2PC)
            If hdr <> POLY_ITEM_SUBHEADER Then
                Throw New ArgumentException(String.Format("Invalid Header value {0} hdr {1}", Gen2PC, hdr), "Gen2PC")
            End If
            SetTagData(NumBits, Gen2PC, EPCData)
        End Sub


        Public Property BadgeId() As String
            Get
                ' Both accessors go through the base's encoded-field helpers keyed by "BadgeId"
                ' plus the current sub-header and AFI; DecodeBadgeId and EncodeBadgeId convert
                ' between the string and the stored UInt64.
                Return GetEncodedTagId(Of String)("BadgeId", TagBodySubHeader, TagBodyAFI, New NumericDecoderDelegate(AddressOf DecodeBadgeId))
            End Get
            Set(value As String)
                SetEncodedTagId("BadgeId", TagBodySubHeader, TagBodyAFI, New NumericEncoderDelegate(AddressOf EncodeBadgeId), value)
            End Set
        End Property


        Public Overrides Function GetEncodingString() As String
            ' With sub-header and AFI reading 1 and badge "AB12", this gives
            ' "CALVENEX-Employee:1.1.AB12".
            Return String.Format("CALVENEX-Employee:{0}.{1}.{2}", TagBodySubHeader, TagBodyAFI, BadgeId)
        End Function


        Public Overloads Function CompareTo(obj As Object) As Integer
            ' Objects that are not a MelleLioTag reach Compare as Nothing.
            Return Compare(Me, TryCast(obj, MelleLioTag))
        End Function


        Public Overloads Function CompareTo(other As CALVENEXEmployee) As Integer Implements IComparable(Of CALVENEXEmployee).CompareTo
            Return Compare(Me, other)
        End Function


        Public Overloads Function Equals(other As CALVENEXEmployee) As Boolean Implements IEquatable(Of CALVENEXEmployee).Equals
            ' Equality means Compare returns 0, so it follows whatever ordering
            ' MelleLioTag.Compare applies.
            Return (Compare(Me, other) = 0)
        End Function


        Public Overloads Shared Function Compare(v1 As MelleLioTag, v2 As MelleLioTag) As Integer
            ' Takes base-typed arguments, so any two MelleLioTag values, or Nothing, can be
            ' passed.
            Return MelleLioTag.Compare(v1, v2)
        End Function


        '' Try to convert Tag data to CALVENEXEmployee; if conversion successful then
        '' return CALVENEXEmployee; else return Nothing
        Public Overloads Shared Function TryConvertTagDataToCALVENEXEmployee(Data() As UInt16) As CALVENEXEmployee
            If Data Is Nothing Then
                Return Nothing
            End If

            ' Data is the PC word followed by the EPC words; a wrong length returns Nothing
            ' instead of throwing.
            If Data.Length <> NumWordsInTagBody Then
                Return Nothing
            End If

            Dim Gen2PC As UInt16 = Data(0)
            ' Word 0 is the Gen2 PC; the NumWordsInEPCData words from index 1 onward are the EPC
            ' data.
            Dim EPCData() As UInt16 = Utility.ArrayEx.GetSubset(Of UInt16)(Data, 1, NumWordsInEPCData)

            Return TryConvertTagDataToCALVENEXEmployee(Gen2PC, EPCData)
        End Function


        '' Try to convert Tag data to CALVENEXEmployee; if conversion successful then
        '' return CALVENEXEmployee; else return Nothing
        Public Overloads Shared Function TryConvertTagDataToCALVENEXEmployee(Gen2PC As UInt16, EPCData() As UInt16) As CALVENEXEmployee
            If EPCData Is Nothing Then
                Return Nothing
            End If

            If EPCData.Length <> NumWordsInEPCData Then
                Return Nothing
            End If

            ' The generic decoder may recognise the words as a different tag type; TryCast turns
            ' any such result into Nothing.
            Return TryCast(TryConvertTagDataToEPCEncoding(Gen2PC, EPCData), CALVENEXEmployee)
        End Function


        '' Try to convert RawUri to CALVENEXEmployee; if conversion successful then
        '' return CALVENEXEmployee; else return Nothing
        Public Overloads Shared Function TryConvertRawURItoCALVENEXEmployee(RawURI As String) As CALVENEXEmployee
            ' Blank or whitespace-only input returns Nothing before the parser is called.
            If String.IsNullOrWhiteSpace(RawURI) Then
                Return Nothing
            End If

            Return TryCast(TryConvertRawURIToEPCEncoding(RawURI), CALVENEXEmployee)
        End Function


        '' Try to convert TagData in hex string to CALVENEXEmployee; if conversion successful then
        '' return CALVENEXEmployee; else return Nothing
        Public Overloads Shared Function TryConvertTagHexToCALVENEXEmployee(HexString As String) As CALVENEXEmployee
            If String.IsNullOrWhiteSpace(HexString) Then
                Return Nothing
            End If

            Return TryCast(TryConvertTagHexToEPCEncoding(HexString), CALVENEXEmployee)
        End Function


        '' Try to convert Tag data to EPCEncoding; if conversion successful then
        '' return EPCEncoding; else return Nothing
        Public Shared Shadows Function TryConvertTagDataToEPCEncoding(Gen2PC As UInt16, EPCData() As UInt16) As EPCEncoding
            Try
                ' Shadows makes calls through CALVENEXEmployee reach this version. The words are
                ' rebuilt as space-separated hex text with the PC first, so word arrays and hex
                ' strings share the single TryParseTagHex path.
                Dim TagHex As String = Utility.ByteReader.ConvertInt16ToBinaryAsHexString(Gen2PC, " ") & " " & Utility.ArrayEx.AsString(Of UInt16)(EPCData, " ", "")
                Dim Enc As EPCEncoding = Nothing
                ' The result is whatever TryParseTagHex leaves in Enc, which starts as Nothing;
                ' any exception during formatting or parsing also yields Nothing.
                Dim Success As Boolean = TryParseTagHex(TagHex, Enc)
                Return Enc
            Catch
                Return Nothing
            End Try
        End Function


        '' Try to convert tag hex data to EPCEncoding; if conversion successful then
        '' return EPCEncoding; else return Nothing
        Public Shared Shadows Function TryConvertTagHexToEPCEncoding(TagHex As String) As EPCEncoding
            Try
                Dim Enc As EPCEncoding = Nothing
                ' The result is whatever TryParseTagHex leaves in Enc; exceptions become Nothing.
                Dim Success As Boolean = TryParseTagHex(TagHex, Enc)
                Return Enc
            Catch ex As Exception
                Return Nothing
            End Try
        End Function


        '' Try to convert RawUri to EPCEncoding; if conversion successful then
        '' return EPCEncoding; else return Nothing
        Public Shared Shadows Function TryConvertRawURIToEPCEncoding(RawURI As String) As EPCEncoding
            Try
                Dim Enc As EPCEncoding = Nothing
                ' The result is whatever TryParseRawURI leaves in Enc; exceptions become Nothing.
                Dim Success As Boolean = TryParseRawURI(RawURI, Enc)
                Return Enc
            Catch ex As Exception
                Return Nothing
            End Try
        End Function


        ''' <summary>
        ''' Builds the tag from the badge ID alone, since the pattern already pins sub-header and
        ''' AFI to 1. A non-matching URI throws the encoding exception at the end, and a Nothing Uri
        ''' makes Regex.IsMatch throw ArgumentNullException.
        ''' </summary>
        Public Shared Function ParseTagEncodingURI(Uri As String) As CALVENEXEmployee
            ' A short form such as "calvenex-employee:1.1.AB12" gets the scheme prepended, so one
            ' pattern handles both forms.
            If Regex.IsMatch(Uri, UriRegexPatternTagShort) Then
                ' The prepended scheme is lowercase, but the prefix test ignores case, so
                ' "CALVENEX-EMPLOYEE:1.1.AB12" becomes
                ' "urn:mellelio:tag:CALVENEX-EMPLOYEE:1.1.AB12" and still matches.
                Uri = "urn:mellelio:tag:" + Uri
            End If


            ' Process tag URI: urn:mellelio:tag:calvenex-employee:<SubHeader>.<AFI>.<BadgeId>

            If Regex.Match(Uri, UriRegexPatternTag).Success Then
                ' The prefix has four colons, so vals(4) is the body. For example,
                ' "urn:mellelio:tag:calvenex-employee:1.1.AB12" gives vals(4) = "1.1.AB12". The
                ' pattern keeps ':' and '.' out of the badge ID.
                Dim vals() As String = Uri.Split(New [Char]() {":"c})
                Dim subvals() As String = vals(4).Split(New [Char]() {"."c})
                Dim subheader As Byte = CType(subvals(0), Byte)
                Dim afi As Byte = CType(subvals(1), Byte)
                Dim BadgeIdStr As String = subvals(2)

                Try
                    ' Exceptions from the constructor, including EncodeBadgeId's range checks, are
                    ' passed on to the caller.
                    Return New CALVENEXEmployee(BadgeIdStr)
                Catch ex As Exception
                    Throw ex
                End Try
            End If


            ' Reached for every URI that fits neither the full nor the short form.
            Throw EncodingExceptionInvalidUri(EncodingScheme, Uri)
        End Function


        Public Shared Function TryParseTagEncodingURI(Str As String, ByRef Tag As CALVENEXEmployee) As Boolean
            ' Any exception from parsing, including one caused by a Nothing string, gives False
            ' with Tag set to Nothing.
            Try
                Tag = ParseTagEncodingURI(Str)
                Return True
            Catch
                Tag = Nothing
                Return False
            End Try
        End Function


        Public Shared Function IsValidGen2PC(Gen2PC As UInt16) As Boolean
            ' Three tests in order: the word count from the PC must equal the words for NumBits,
            ' the PC must mark a non-EPC tag, and its sub-header must be POLY_ITEM_SUBHEADER.
            Dim NumWords As Integer = NonEPCTag.ComputeNumWordsFromGen2PC(Gen2PC)

            If NumWords <> ConvertBitsToWords(NumBits) Then
                Return False
            End If

            If Not NonEPCTag.IsNonEPCGen2PC(Gen2PC) Then
                Return False
            End If

            Dim hdr As Byte = MelleLioTag.ComputeTagBodySubHeaderFromGen2PC(Gen2PC)
            Return (hdr = POLY_ITEM_SUBHEADER)
        End Function


        ''' <summary>
        ''' Checks a badge ID without building a tag. Reason receives a message on each failure and
        ''' Nothing on success; for example " AB12 " passes, "123456789" fails the length test, and
        ''' "AB-12" fails the pattern.
        ''' </summary>
        Public Shared Function IsValidEmployeeBadgeId(BadgeId As String, Optional ByRef Reason As String = Nothing) As Boolean
            If BadgeId Is Nothing Then
                Reason = "Employee badge ID must be specified"
                Return False
            End If

            ' BadgeId is passed ByVal, so only the local copy is trimmed; the caller's string is
            ' unchanged.
            BadgeId = BadgeId.Trim()

            If BadgeId.Length = 0 Then
                Reason = "Employee badge ID must be specified"
                Return False
            End If

            ' Checked before the pattern, which would also reject this, so the caller gets the
            ' more specific length message.
            If BadgeId.Length > MaxBadgeIdRefLength Then
                Reason = "Employee badge ID must be less than or equal to 8 chars in length"
                Return False
            End If

            If Not Regex.IsMatch(BadgeId, "^" + UriRegexPattern_BadgeId + "$") Then
                Reason = "Employee badge must be in the format (0-9A-Z){1,8}"
                Return False
            End If


            Reason = Nothing
            Return True
        End Function


#Region "Encoding Information"

        ''' <summary>
        ''' Gives the base class this type's scheme name and URI tag type.
        ''' </summary>
        Protected Overrides ReadOnly Property _EncodingScheme() As String
            Get
                Return EncodingScheme
            End Get
        End Property


        Protected Overrides ReadOnly Property _UriTagType() As String
            Get
                Return UriTagType
            End Get
        End Property


        ''' <summary>
        ''' No trimming or case folding happens here, and a Nothing BadgeId throws
        ''' NullReferenceException at .Length. The checks mirror IsValidEmployeeBadgeId but throw
        ''' address exceptions that name the violated limit.
        ''' </summary>
        Protected Shared Function EncodeBadgeId(BadgeId As String) As UInt64
            If BadgeId.Length < MinBadgeIdRefLength Then
                Throw AddressExceptionOutOfRange(EncodingScheme, "BadgeId", BadgeId, "1")
            ElseIf BadgeId.Length > MaxBadgeIdRefLength Then
                Throw AddressExceptionOutOfRange(EncodingScheme, "BadgeId", BadgeId, "8")
            End If

            If Not Regex.IsMatch(BadgeId, "^" + UriRegexPattern_BadgeId + "$") Then
                Throw AddressExceptionOutOfRange(EncodingScheme, "BadgeId", BadgeId, "(0-9A-Z){1,8}")
            End If

            Dim br As Utility.ByteReader
            ' Left-pads to eight characters with NUL, so "A12" becomes bytes 00 00 00 00 00 41 31 32,
            ' then reads those eight ASCII bytes as one UInt64.
            Dim bytes() As Byte = Encoding.ASCII.GetBytes(BadgeId.PadLeft(MaxBadgeIdRefLength, ChrW(0)))
            ' The pattern allows only ASCII letters and digits, so GetBytes yields exactly eight
            ' bytes, the amount ReadUInt64 reads.
            br = New Utility.ByteReader(bytes)
            Dim res As UInt64 = br.ReadUInt64()
            Return res
        End Function


        ''' <summary>
        ''' Round trips depend on ByteWriter.Write emitting the UInt64 in the same byte order
        ''' ByteReader.ReadUInt64 read it. An encoded value of 0 decodes to all NULs, leaving an
        ''' empty string that fails the pattern and throws.
        ''' </summary>
        Protected Shared Function DecodeBadgeId(EncodedBadgeId As UInt64) As String
            Dim val As String
            Dim res As New Utility.ByteWriter()
            res.Write(EncodedBadgeId And MaxBadgeIdNumericValue)

            ' The null-character removal strips the padding added by EncodeBadgeId.
            val = Encoding.UTF8.GetString(res.ToBytes(), 0, res.ToBytes().Length).Trim().Replace(vbNullChar, "")
            ' Bytes that are not digits or uppercase letters, such as lowercase or punctuation,
            ' also fail here and throw.
            If Not Regex.IsMatch(val, "^" + UriRegexPattern_BadgeId + "$") Then
                Throw AddressExceptionOutOfRange(EncodingScheme, "EncodedBadgeId", EncodedBadgeId, UriRegexPattern_BadgeId)
            End If

            Return val
        End Function

#End Region

    End Class

End Namespace
