Imports System.Text.RegularExpressions
Imports RenleTro.RFID.EPCglobal.TDS

Namespace RenleTro.CabineTRACK.CALVENEX

    ''' <summary>
    ''' The CALVENEX product tag: a 96-bit EPC-class encoding, told apart by the header in the first
    ''' byte of its EPC. Bits, counted from the most significant bit of EPC word 0:
    '''   0-7 header (&amp;HCA), 8-10 filter, 11-13 process code, 14-47 item number,
    '''   48-95 unique id: manufacturer 8, plant 5, station 5, shift date (year - 2000: 5,
    '''   month: 4, day: 5), shift 2, serial number 14.
    ''' The item number is its letter (W, X, T, P: 2 bits) and 7 to 9 digits (32 bits: the digits
    ''' as a number, counted on after the 10^7 numbers of 7 digits and the 10^8 of 8 digits).
    ''' </summary>
    <CLSCompliant(False)>
    Public Class CALVENEX96
        Inherits EPCEncoding

        Public Enum FilterValues As Byte
            Vehicle = 1
        End Enum

        Public Enum ProcessCodes As Byte
            AircraftAssembly = 1
            QualityValidated = 2
        End Enum

        Public Const Header As Byte = &HCA
        Public Const NumBits As Integer = 96
        ''' <summary>
        ''' The PC of a new tag: 6 EPC words, EPC class.
        ''' </summary>
        Public Const DefaultPC As UInt16 = &H3000
        Public Const EncodingScheme As String = "CALVENEX-96"
        Public Const UriTagType As String = "calvenex-96"
        Public Const UriRegexPatternPrefix As String = "urn:mellelio:tag:" & UriTagType & ":"
        ''' <summary>
        ''' filter.process.item.mfr.plant.station.yyyy-M-d.shift.serial
        ''' </summary>
        Public Const UriRegexPatternTagBody As String = "([0-7])\.([0-7])\.([WXTP][0-9]{7,9})\.([0-9]{1,3})\.([0-9]{1,2})\.([0-9]{1,2})\.([0-9]{4}-[0-9]{1,2}-[0-9]{1,2})\.([0-9])\.([0-9]{1,5})"
        Public Const UriRegexPatternTag As String = "^(?i)(" & UriRegexPatternPrefix & "|" & UriTagType & ":)(?-i)" & UriRegexPatternTagBody & "$"

        Private Const ItemLetters As String = "WXTP"
        Private Const ItemNumberPattern As String = "^[WXTP][0-9]{7,9}$"

        Public Sub New(ByVal Filter As FilterValues, ByVal ProcessCode As ProcessCodes, ByVal ItemNumber As String, ByVal MfrCode As Byte, ByVal PlantCode As Byte, ByVal StationId As Byte, ByVal ShiftDate As Date, ByVal ShiftNum As Integer, ByVal SerialNumber As UInt16)
            MyBase.New(DefaultPC, New UInt16(5) {})
            If MfrCode < 1 Then Throw New ArgumentOutOfRangeException("MfrCode", MfrCode, "1 to 255")
            If PlantCode < 1 OrElse PlantCode > 31 Then Throw New ArgumentOutOfRangeException("PlantCode", PlantCode, "1 to 31")
            If StationId < 1 OrElse StationId > 31 Then Throw New ArgumentOutOfRangeException("StationId", StationId, "1 to 31")
            If ShiftDate.Year < 2008 OrElse ShiftDate.Year > 2031 Then Throw New ArgumentOutOfRangeException("ShiftDate", ShiftDate, "2008 to 2031")
            If ShiftNum < 1 OrElse ShiftNum > 3 Then Throw New ArgumentOutOfRangeException("ShiftNum", ShiftNum, "1 to 3")
            If SerialNumber > 16383 Then Throw New ArgumentOutOfRangeException("SerialNumber", SerialNumber, "0 to 16383")
            SetBits(0, 8, Header)
            SetBits(8, 3, CByte(Filter))
            Me.ProcessCode = ProcessCode
            Me.ItemNumber = ItemNumber
            SetBits(48, 8, MfrCode)
            SetBits(56, 5, PlantCode)
            SetBits(61, 5, StationId)
            SetBits(66, 5, CULng(ShiftDate.Year - 2000))
            SetBits(71, 4, CULng(ShiftDate.Month))
            SetBits(75, 5, CULng(ShiftDate.Day))
            SetBits(80, 2, CULng(ShiftNum))
            SetBits(82, 14, SerialNumber)
        End Sub

        Public Sub New(ByVal Other As CALVENEX96)
            MyBase.New(Other._Gen2PC, Other.mEPCData)
        End Sub

        Private Sub New(ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16)
            MyBase.New(Gen2PC, EPCData)
        End Sub

#Region " Registration and Parsing "

        ''' <summary>
        ''' Lets EPCEncoding read CALVENEX96 tags from their EPC and their URI.
        ''' </summary>
        Public Shared Sub Register()
            EPCTagEncodingScheme.Register(AddressOf Create, AddressOf ParseTagEncodingURI)
        End Sub

        ''' <summary>
        ''' The tag, or Nothing when the EPC is not a valid CALVENEX96.
        ''' </summary>
        Public Shared Function Create(ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16) As EPCEncoding
            If EPCData.Length <> 6 OrElse EPCData(0) >> 8 <> Header Then Return Nothing
            Dim Tag As New CALVENEX96(Gen2PC, EPCData)
            Return If(Tag.IsValid, Tag, Nothing)
        End Function

        ''' <summary>
        ''' Reads the EPC words as hex (four digits a word); Nothing when they are not a CALVENEX96.
        ''' </summary>
        Public Shared Function Decode(ByVal EPCHex As String) As CALVENEX96
            If EPCHex Is Nothing OrElse Not Regex.IsMatch(EPCHex, "^[0-9A-Fa-f]{24}$") Then Return Nothing
            Dim Words(5) As UInt16
            For i As Integer = 0 To 5
                Words(i) = Convert.ToUInt16(EPCHex.Substring(i * 4, 4), 16)
            Next
            Return TryCast(Create(DefaultPC, Words), CALVENEX96)
        End Function

        Public Shared Function ParseTagEncodingURI(ByVal Uri As String) As CALVENEX96
            Dim Found As Match = Regex.Match(If(Uri, ""), UriRegexPatternTag)
            If Not Found.Success Then Throw EncodingExceptionInvalidUri(EncodingScheme, Uri)
            Dim Field As Func(Of Integer, String) = Function(Index) Found.Groups(Index + 1).Value
            Return New CALVENEX96(CType(CByte(Field(1)), FilterValues), CType(CByte(Field(2)), ProcessCodes), Field(3), CByte(Field(4)), CByte(Field(5)), CByte(Field(6)),
                                  Date.ParseExact(Field(7), "yyyy-M-d", Globalization.CultureInfo.InvariantCulture), CInt(Field(8)), CUShort(Field(9)))
        End Function

#End Region

#Region " Fields "

        Public Property ProcessCode() As ProcessCodes
            Get
                Return CType(GetBits(11, 3), ProcessCodes)
            End Get
            Set(ByVal Value As ProcessCodes)
                If Value > 7 Then Throw New ArgumentOutOfRangeException("ProcessCode", Value, "0 to 7")
                SetBits(11, 3, CByte(Value))
            End Set
        End Property

        ''' <summary>
        ''' A letter W, X, T or P and 7 to 9 digits; one that cannot be encoded throws
        ''' ArgumentException.
        ''' </summary>
        Public Property ItemNumber() As String
            Get
                Dim Value As UInt64 = GetBits(16, 32)
                For Digits As Integer = 7 To 9
                    If Value < ItemNumberBase(Digits) + CULng(10 ^ Digits) Then
                        Return ItemLetters(CInt(GetBits(14, 2))) & (Value - ItemNumberBase(Digits)).ToString(New String("0"c, Digits))
                    End If
                Next
                Return Nothing
            End Get
            Set(ByVal Value As String)
                If Value Is Nothing OrElse Not Regex.IsMatch(Value, ItemNumberPattern) Then
                    Throw New ArgumentException(String.Format("{0}: item number {1} cannot be encoded: a letter W, X, T or P and 7 to 9 digits", EncodingScheme, Value), "ItemNumber")
                End If
                SetBits(14, 2, CULng(ItemLetters.IndexOf(Value(0))))
                SetBits(16, 32, ItemNumberBase(Value.Length - 1) + CULng(Value.Substring(1)))
            End Set
        End Property

        ''' <summary>
        ''' The first encoded value of the item numbers of Digits digits.
        ''' </summary>
        Private Shared Function ItemNumberBase(ByVal Digits As Integer) As UInt64
            Dim Base As UInt64 = 0
            For Shorter As Integer = 7 To Digits - 1
                Base += CULng(10 ^ Shorter)
            Next
            Return Base
        End Function

        ''' <summary>
        ''' Every field is in its range.
        ''' </summary>
        Public ReadOnly Property IsValid() As Boolean
            Get
                Dim Year As Integer = 2000 + CInt(GetBits(66, 5)), Month As Integer = CInt(GetBits(71, 4)), Day As Integer = CInt(GetBits(75, 5))
                Return GetBits(0, 8) = Header AndAlso ItemNumber IsNot Nothing AndAlso GetBits(48, 8) > 0 AndAlso GetBits(56, 5) > 0 AndAlso GetBits(61, 5) > 0 AndAlso
                       Year >= 2008 AndAlso Month >= 1 AndAlso Month <= 12 AndAlso Day >= 1 AndAlso Day <= Date.DaysInMonth(Year, Month) AndAlso GetBits(80, 2) > 0
            End Get
        End Property

        ''' <summary>
        ''' The unique id: "mfr.plant.station.yyyy-M-d.shift.serial".
        ''' </summary>
        Public ReadOnly Property TIDAscii() As String
            Get
                Return String.Format("{0}.{1}.{2}.{3}-{4}-{5}.{6}.{7}", GetBits(48, 8), GetBits(56, 5), GetBits(61, 5), 2000 + CInt(GetBits(66, 5)), GetBits(71, 4), GetBits(75, 5), GetBits(80, 2), GetBits(82, 14))
            End Get
        End Property

        Public ReadOnly Property FieldWorksID() As String
            Get
                Return TIDAscii
            End Get
        End Property

#End Region

#Region " Text "

        Protected Overrides ReadOnly Property _EncodingScheme() As String
            Get
                Return EncodingScheme
            End Get
        End Property

        Public Overrides ReadOnly Property UriTagPrefix() As String
            Get
                Return UriRegexPatternPrefix
            End Get
        End Property

        ''' <summary>
        ''' The URI body: filter.process.item.unique id.
        ''' </summary>
        Public Overrides Function GetEncodingString() As String
            Return String.Format("{0}.{1}.{2}.{3}", GetBits(8, 3), GetBits(11, 3), ItemNumber, TIDAscii)
        End Function

        Public Overrides Function ConvertToString() As String
            Return String.Format("{0} {1}", ItemNumber, TIDAscii)
        End Function

        ''' <summary>
        ''' The item number.
        ''' </summary>
        Public Overrides Function GetTagTypeString() As String
            Return ItemNumber
        End Function

#End Region

    End Class

End Namespace
