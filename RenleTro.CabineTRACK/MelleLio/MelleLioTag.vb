Imports RenleTro.RFID.EPCglobal.TDS
Imports RenleTro.RFID.EPCglobal.TDS.Bits

Namespace RenleTro.CabineTRACK.MelleLio
''' <summary>
''' Cabine MelleLio tag base class
''' </summary>
'''
<DebuggerDisplay("{ToString(),nq}")> _
<CLSCompliant(False)> _
Public MustInherit Class MelleLioTag
    Inherits NonEPCTag


#Region " Constants "

    Public Const UrnMelleLioNamespaceId As String = "mellelio"
    Public Const UriMelleLioTagTypePrefix As String = "urn:" & UrnMelleLioNamespaceId & ":tag:"
    Public Const UriMelleLioTagTypeRegexPattern As String = "[a-z]+-[0-9]+"
    Public Const UriMelleLioTagBodyRegexPattern As String = ".+"

    ''' <summary>
    ''' Full URN form: the fixed "urn:mellelio:tag:" prefix, a lowercase type ending in a hyphen and
    ''' digits, a colon, then a non-empty body. The pattern is anchored at both ends, so the whole
    ''' string must match.
    ''' </summary>
    Public Const UriMelleLioTagEncodingRegexPattern As String = "^" & UriMelleLioTagTypePrefix & UriMelleLioTagTypeRegexPattern & ":" & UriMelleLioTagBodyRegexPattern & "$"
    ''' <summary>
    ''' Same match without the URN prefix, for input that starts at the tag type.
    ''' </summary>
    Public Const UriMelleLioTagEncodingRegexPatternTagShort As String = "^" & UriMelleLioTagTypeRegexPattern & ":" & UriMelleLioTagBodyRegexPattern & "$"

#End Region


#Region " Constructors "

    ''' <summary>
    ''' Delegates with zero bit count, header and sub-header, so a default instance is built through
    ''' the same path as a fully specified one.
    ''' </summary>
    Protected Sub New()
        Me.New(0, 0, 0, 0)
    End Sub

    Protected Sub New(ByVal NumBits As Integer, ByVal AFI As Byte)

        MyBase.New( _
                    NumBits, _
                    NumBits.ToGen2PC(Gen2PC_Flag.UserMemoryIndicator), _
                    NumBits.ToEPCDataBits() _
                  )

    End Sub

    ''' <summary>
    ''' The Gen2 PC word is derived from NumBits with the user-memory indicator flag set, and the
    ''' header and sub-header are written into the new EPC data.
    ''' </summary>
    Protected Sub New(ByVal NumBits As Integer, ByVal AFI As Byte, ByVal Header As Byte, ByVal SubHeader As Byte)

        MyBase.New( _
                    NumBits, _
                    NumBits.ToGen2PC(Gen2PC_Flag.UserMemoryIndicator), _
                    NumBits.ToEPCDataBits(Header, SubHeader) _
                  )

    End Sub

    Protected Sub New(ByVal NumBits As Integer, ByVal AFI As Byte, ByVal EPCData() As UInt16)

        MyBase.New( _
                    NumBits, _
                    NumBits.ToGen2PC(Gen2PC_Flag.UserMemoryIndicator), _
                    EPCData _
                  )

    End Sub

    ''' <summary>
    ''' Unlike the other overloads, this one takes the PC word as given instead of deriving it from
    ''' NumBits.
    ''' </summary>
    Protected Sub New(ByVal NumBits As Integer, ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16)

        MyBase.New(NumBits, Gen2PC, EPCData)

    End Sub

#End Region


#Region " Properties "

    ''' <summary>
    ''' Derived types supply the type segment of the URN. Returning Nothing makes UriTagPrefix
    ''' return Nothing too.
    ''' </summary>
    Protected MustOverride ReadOnly Property _UriTagType() As String

#Region " Special Header "

    ''' <summary>
    ''' The header is the upper part of the special-header word, taken by shifting right by
    ''' BitOffset.Header.
    ''' </summary>
    Public ReadOnly Property Header() As Byte
        Get
            ' Only tags whose EPC class equals the user-memory indicator are read as MelleLio
            ' data. Any other tag reports Header.None instead of throwing.
            If Me.EPCClass = Gen2PC_Flag.UserMemoryIndicator Then

                ' Validate byte data

                If Me.mEPCData.Length < Constants.MelleLioTag.ByteOffset.Header + 1 Then
                    Throw New ApplicationException(Constants.Common.InvalidEPCDataArray)
                End If

                ' Assign values

                Return CByte((Me.mEPCData(Constants.MelleLioTag.ByteOffset.SpecialHeader + Constants.MelleLioTag.ByteOffset.Header) >> Constants.MelleLioTag.BitOffset.Header))

            Else
                Return CByte(Constants.MelleLioTag.Header.None) ' Not Cabine MelleLio Tag
            End If
        End Get
    End Property

    ''' <summary>
    ''' The sub-header keeps only the bits selected by BitAndMask.SubHeader. Like Header, it reports
    ''' None for tags of another class.
    ''' </summary>
    Public ReadOnly Property SubHeader() As Byte
        Get
            If Me.EPCClass = Gen2PC_Flag.UserMemoryIndicator Then

                ' Validate the byte data

                If Me.mEPCData.Length < Constants.MelleLioTag.ByteOffset.SubHeader + 1 Then
                    Throw New ApplicationException(Constants.Common.InvalidEPCDataArray)
                End If

                ' Assign values

                Return CByte((Me.mEPCData(Constants.MelleLioTag.ByteOffset.SpecialHeader + Constants.MelleLioTag.ByteOffset.SubHeader) And Constants.MelleLioTag.BitAndMask.SubHeader))

            Else
                Return CByte(Constants.MelleLioTag.SubHeader.None) ' Not Cabine MelleLio Tag
            End If
        End Get
    End Property

#End Region

    Public Overrides ReadOnly Property UriTagPrefix() As String
        Get

            ' Validate the tag type

            Dim UriTagType As String = Me._UriTagType
            ' With no type segment there is no prefix to build, so Nothing is returned instead of
            ' a prefix with an empty type.
            If UriTagType Is Nothing Then
                Return Nothing
            End If

            ' Generate URI tag prefix

            Return String.Format("{0}{1}{2}", MelleLioTag.UriMelleLioTagTypePrefix, UriTagType, Constants.UriTag.TagIdSeparator)

        End Get
    End Property

#End Region


#Region " Methods "

    ''' <summary>
    ''' Initializes a new MelleLioTag object instance.
    ''' </summary>
    ''' <param name="NumBits">The number of bits used for the EPCData field.</param>
    ''' <param name="Gen2PC">The Generation 2 Protocol Control bytes.</param>
    ''' <param name="EPCData">The EPC data.</param>
    '''
    ''' <remarks>
    ''' Only to be called by the MelleLioTag type in the ToTag() decode method, typically after
    ''' calling the AFI-specific Contructor overload (since type is only known late, type-wise).
    ''' </remarks>
    Protected Sub InitMelleLioTag(ByVal NumBits As Integer, ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16)

        ' This overload performs no header or sub-header check.
        Me.Init(NumBits, Gen2PC, EPCData)

    End Sub

    ''' <summary>
    ''' Initializes a new MelleLioTag object instance.
    ''' </summary>
    ''' <param name="NumBits">The number of bits used for the EPCData field.</param>
    ''' <param name="Gen2PC">The Generation 2 Protocol Control bytes.</param>
    ''' <param name="EPCData">The EPC data.</param>
    ''' <param name="ExpectedHeaderByte">Expected tag type Header value.</param>
    '''
    ''' <remarks>
    ''' Only to be called by the MelleLioTag type in the ToTag() decode method, typically after
    ''' calling the AFI-specific Contructor overload (since type is only known late, type-wise).
    ''' </remarks>
    Protected Sub InitMelleLioTag(ByVal NumBits As Integer, ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16, ByVal ExpectedHeaderByte As Byte, ByVal ExpectedSubHeaderByte As Byte)

        ' Validate tag type

        MyBase.Init(NumBits, Gen2PC, EPCData)

        ' Base Init has already run, so the instance holds the new data even if a check below
        ' throws. The header is read from the passed array.
        Dim HeaderByte As Byte = CByte(EPCData(Constants.MelleLioTag.ByteOffset.SpecialHeader + Constants.MelleLioTag.ByteOffset.Header) >> Constants.MelleLioTag.BitOffset.Header)

        ' A mismatch means the data belongs to another tag format. The message carries both the
        ' found and the expected value.
        If HeaderByte <> ExpectedHeaderByte Then
            Dim ErrorMessage As String = String.Format(Constants.Common.InvalidSpecialHeaderByteFmt, HeaderByte, ExpectedHeaderByte)
            Throw New InvalidTagException(ErrorMessage, Constants.Common.InvalidTagExceptionParameter)
        End If

        ' The sub-header is checked only after the header matched, so a wrong header is always the
        ' one reported.
        Dim SubHeaderByte As Byte = CByte(EPCData(Constants.MelleLioTag.ByteOffset.SpecialHeader + Constants.MelleLioTag.ByteOffset.SubHeader) And Constants.MelleLioTag.BitAndMask.SubHeader)

        If SubHeaderByte <> ExpectedSubHeaderByte Then
            Dim ErrorMessage As String = String.Format(Constants.Common.InvalidSpecialSubHeaderByteFmt, SubHeaderByte, ExpectedSubHeaderByte)
            Throw New InvalidTagException(ErrorMessage, Constants.Common.InvalidTagExceptionParameter)
        End If

    End Sub

    ''' <summary>
    ''' The array starts zeroed and only the special-header word is written. The declared value is
    ''' the upper bound, so the array holds one element more than that expression.
    ''' </summary>
    Protected Shared Function CreateEPCDataArray(ByVal NumWords As Integer, ByVal Header As Byte, ByVal SubHeader As Byte) As UInt16()

        Dim Data(NumWords - Constants.MelleLioTag.WordOffset.UserDefinedData1 + Constants.MelleLioTag.WordOffset.SpecialHeader) As UInt16
        ' Widening to UShort before the shift keeps the header's bits in the 16-bit word.
        ' SubHeader is ORed in unmasked, so it must fit below BitOffset.Header bits.
        Data(Constants.MelleLioTag.WordOffset.SpecialHeader) = CUShort(CUShort(Header) << Constants.MelleLioTag.BitOffset.Header) Or SubHeader

        Return Data

    End Function

#End Region

End Class
End Namespace
