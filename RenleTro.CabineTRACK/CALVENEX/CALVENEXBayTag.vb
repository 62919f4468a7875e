Imports System.Text
Imports System.Text.RegularExpressions
Imports RenleTro.CabineTRACK.MelleLio
Imports RenleTro.Utility

Namespace RenleTro.CabineTRACK.CALVENEX

#Region "Tag"

''' <summary>
'''   Represents a warehouse Aisle, Bay, Shelf, Slot, and Antenna combination. It is used to describe
'''   locations.
''' </summary>
<CLSCompliant(False)>
Public Class CALVENEXBayTag

    Inherits MelleLioTag
    Implements IComparable(Of CALVENEXBayTag)
    Implements IEquatable(Of CALVENEXBayTag)

    ' Tag Defaults
    Public Const DefaultPC As UInt16 = &H3107
    Public Const NumBits As Integer = 96

    ' Encoding Scheme
    Public Const EncodingScheme As String = "CALVENEX-BayTag"
    Public Const UriTagType As String = "calvenex-baytag"
    Public Const UriRegexPatternPrefix As String = "urn:mellelio:tag:" & UriTagType & ":"
    Private Const UriRegexPatternHeader As String = "(1)"
    Private Const UriRegexPatternSubHeader As String = "(2)"
    Private Const UriRegexPatternWarehouse As String = "[0-9A-Z]{1}"
    Private Const UriRegexPatternAisle As String = "[0-9A-Z]{2}"
    Private Const UriRegexPatternBay As String = "[0-9]{2}"
    Private Const UriRegexPatternShelf As String = "[0-9]{2}"
    Private Const UriRegexPatternSlot As String = "[0-9]{3}"
    Private Const UriRegexPatternAntennaConfig As String = "[0-9]{3}"
    Public Const UriRegexPatternTagBody As String = UriRegexPatternHeader & "\." & UriRegexPatternSubHeader & "\." & UriRegexPatternWarehouse & "\." & UriRegexPatternAisle & "\." & UriRegexPatternBay & "\." & UriRegexPatternShelf & "\." & UriRegexPatternSlot & "\." & UriRegexPatternAntennaConfig
    ''' <summary>
    ''' The prefix is matched case-insensitively through (?i), but (?-i) makes the body
    ''' case-sensitive, so warehouse and aisle letters in a URI must be uppercase.
    ''' </summary>
    Public Const UriRegexPatternTag As String = "^(?i)" & UriRegexPatternPrefix & "(?-i)" & UriRegexPatternTagBody & "$"
    Public Const UriRegexPatternTagShort As String = "^(?i)" & UriTagType & ":(?-i)" & UriRegexPatternTagBody & "$"

    ' Data limitations
    Public Const MinHeaderValue As Byte = 1
    Public Const MaxHeaderValue As Byte = 1
    Public Const MinSubHeaderValue As Byte = 2
    Public Const MaxSubHeaderValue As Byte = 2
    Public Const MinWarehouseRefLength As Integer = 1
    Public Const MaxWarehouseRefLength As Integer = 1
    Public Const MinWarehouseNumericValue As Byte = 0
    Public Const MaxWarehouseNumericValue As Byte = 255
    Public Const MinAisleRefLength As Integer = 2
    Public Const MaxAisleRefLength As Integer = 2
    Public Const MinAisleNumericValue As UInt16 = 0
    Public Const MaxAisleNumericValue As UInt16 = 65535
    Public Const MinBay As Byte = 0
    Public Const MaxBay As Byte = 127
    Public Const MinShelf As Byte = 0
    Public Const MaxShelf As Byte = 127
    Public Const MinSlot As UInt16 = 0
    Public Const MaxSlot As UInt16 = 1023
    Public Const MinAntennaConfig As UInt16 = 0
    Public Const MaxAntennaConfig As UInt16 = 65535

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''   Creates an instance of the CALVENEX BayTag for a specific CALVENEX WarehouseRef,
    '''   CALVENEX AisleRef, CALVENEX Bay, CALVENEX Shelf, and CALVENEX Slot.
    ''' </summary>
    ''' <param name="Warehouse">String of a Warehouse (1 char)</param>
    ''' <param name="Aisle">String representing a Warehouse Aisle (2 chars)</param>
    ''' <param name="Bay">Bay Number (0-127)</param>
    ''' <param name="Shelf">Shelf Number (0-127)</param>
    ''' <param name="Slot">Slot Number (0-1023)</param>
    ''' <param name="AntennaConfig">Antenna Number (0-65535)</param>
    ''' -----------------------------------------------------------------------------
    Public Sub New(ByVal Warehouse As String, ByVal Aisle As String, ByVal Bay As Byte, ByVal Shelf As Byte, ByVal Slot As UInt16, ByVal AntennaConfig As UInt16)
        MyBase.New(NumBits, POLY_ITEM_AFI, MinHeaderValue, MinSubHeaderValue)
        Me.Warehouse = Warehouse
        Me.Aisle = Aisle
        Me.Bay = Bay
        Me.Shelf = Shelf
        Me.Slot = Slot
        Me.AntennaConfig = AntennaConfig
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''   Building an Tag based on the Protocol Control information and the EPC data.
    ''' </summary>
    ''' <param name="Gen2PC"></param>
    ''' <param name="EPCData"></param>
    ''' -----------------------------------------------------------------------------
    Protected Friend Sub New(ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16)
        MyBase.New(NumBits, Gen2PC, EPCData)
        Dim AFI As Integer = ExtractAFIFromGen2PC(Gen2PC)
        Select Case AFI
            Case POLY_ITEM_AFI
                ' Valid AFI
            Case Else
                ' Any PC whose AFI is not POLY_ITEM_AFI is rejected, so raw data from another encoding
                ' scheme cannot be built as this type.
                Throw New ArgumentException(String.Format("PC provided of {0} has an AFI of {1}, but a value of {2} is needed for use in {3}.", Gen2PC, AFI, POLY_ITEM_AFI, EncodingScheme))
        End Select
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''   Obtain the CALVENEX WarehouseRef for a particular associated tag.
    ''' </summary>
    ''' <value>String representing a Warehouse Ref (1 char)</value>
    ''' -----------------------------------------------------------------------------
    Public Property Warehouse() As String
        Get
            Return Me.GetSegmentedString("Warehouse", 16, 8, AddressOf DecodeWarehouse)
        End Get
        Set(ByVal value As String)
            Me.SetSegmentedString("Warehouse", 16, 8, AddressOf EncodeWarehouse, value)
        End Set
    End Property

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''   Obtain the CALVENEX Aisle code for a particular associated tag.
    ''' </summary>
    ''' <value>String representing a Warehouse Aisle (2 chars)</value>
    ''' -----------------------------------------------------------------------------
    Public Property Aisle() As String
        Get
            Return Me.GetSegmentedString("Aisle", 24, 16, AddressOf DecodeAisle)
        End Get
        Set(ByVal value As String)
            Me.SetSegmentedString("Aisle", 24, 16, AddressOf EncodeAisle, value)
        End Set
    End Property

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''   Obtain the Bay Number for a particular associated tag.
    ''' </summary>
    ''' <value>Bay Number (0-127)</value>
    ''' <remarks>7 bits</remarks>
    ''' -----------------------------------------------------------------------------
    Public Property Bay() As Byte
        Get
            Return CByte(Me.GetNumericValue("Bay", 40, 7, MinBay, MaxBay))
        End Get
        Set(ByVal value As Byte)
            ' Seven bits hold exactly 0-127, which matches MinBay and MaxBay.
            Me.SetNumericValue("Bay", 40, 7, MinBay, MaxBay, value)
        End Set
    End Property

    Public ReadOnly Property SectionId() As String
        Get
            ' Each property is read once into a local, so every field is decoded only one time.
            Dim Warehouse As String = Me.Warehouse
            Dim Aisle As String = Me.Aisle
            Dim Bay As Byte = Me.Bay
            ' Bay is zero-padded to two digits, so warehouse "A", aisle "B7" and bay 3 produce
            ' "A", "B7" and "03". Bays 100-127 give three digits, so section ids are not all the
            ' same length.
            Return StringEx.Combine(Warehouse, Aisle, Bay.ToString("00"))
        End Get
    End Property

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''   Obtain the Shelf Number for a particular associated tag.
    ''' </summary>
    ''' <value>Shelf Number (0-127)</value>
    ''' <remarks>7 bits</remarks>
    ''' -----------------------------------------------------------------------------
    Public Property Shelf() As Byte
        Get
            Return CByte(Me.GetNumericValue("Shelf", 47, 7, MinShelf, MaxShelf))
        End Get
        Set(ByVal value As Byte)
            ' Seven bits hold exactly 0-127, which matches MinShelf and MaxShelf.
            Me.SetNumericValue("Shelf", 47, 7, MinShelf, MaxShelf, value)
        End Set
    End Property

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''   Obtain the Slot Number for a particular associated tag.
    ''' </summary>
    ''' <value>Slot Number (0-1023)</value>
    ''' <remarks>10 bits</remarks>
    ''' -----------------------------------------------------------------------------
    Public Property Slot() As UInt16
        Get
            Return CUShort(Me.GetNumericValue("Slot", 54, 10, MinSlot, MaxSlot))
        End Get
        Set(ByVal value As UInt16)
            ' Ten bits hold exactly 0-1023, which matches MinSlot and MaxSlot.
            Me.SetNumericValue("Slot", 54, 10, MinSlot, MaxSlot, value)
        End Set
    End Property

    ''' <summary>
    '''   Obtain the Antenna Configuration Number for a particular associated tag.
    ''' </summary>
    ''' <value>Antenna Configuration Number (0-65535)</value>
    ''' <remarks>16 bits</remarks>
    Public Property AntennaConfig() As UInt16
        Get
            Return CUShort(Me.GetNumericValue("AntennaConfig", 64, 16, MinAntennaConfig, MaxAntennaConfig))
        End Get
        Set(ByVal value As UInt16)
            ' Sixteen bits cover the full UInt16 range, so any AntennaConfig value is accepted.
            Me.SetNumericValue("AntennaConfig", 64, 16, MinAntennaConfig, MaxAntennaConfig, value)
        End Set
    End Property

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''   Return the raw encoded string value of the Tag. Not for URI Encoding.
    ''' </summary>
    ''' <returns>String</returns>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function GetEncodingString() As String
        ' This is not URI form. Bay, shelf, slot and antenna config are written unpadded, with a
        ' "." before antenna config, so the result never matches the URI patterns.
        Return String.Format("{0}|{1}|{2}|{3}|{4}|{5}|{6}.{7}", _UriTagType, _Gen2PC, Me.Warehouse, Me.Aisle, Me.Bay, Me.Shelf, Me.Slot, Me.AntennaConfig)
    End Function

#Region "IComparator Handlers: CompareTo and Equals"

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''   Compares this tag with another object.
    ''' </summary>
    ''' <param name="obj">Object.</param>
    ''' <returns>Integer, indicating if this instance, 'me', is smaller, 
    '''   equal, or larger.</returns>
    ''' -----------------------------------------------------------------------------
    Public Function CompareTo(ByVal obj As Object) As Integer
        ' An obj that is not a MelleLioTag reaches Compare as Nothing.
        CompareTo = Compare(Me, TryCast(obj, MelleLioTag))
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''   Implements the CompareTo(Tag) method within the IComparable 
    '''   interface for the CALVENEXBayTag class.
    ''' </summary>
    ''' <param name="other">Tag.</param>
    ''' <returns>Integer, indicating if this instance, 'me', is smaller, 
    '''   equal, or larger.</returns>
    ''' -----------------------------------------------------------------------------
    Public Function CompareTo(ByVal other As CALVENEXBayTag) As Integer Implements IComparable(Of CALVENEXBayTag).CompareTo
        Return Compare(Me, other)
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''   Implements the Equals() method within the IEquatable interface.
    ''' </summary>
    ''' <param name="other">Tag.</param>
    ''' <returns>Boolean.</returns>
    ''' -----------------------------------------------------------------------------
    Public Overloads Function Equals(ByVal other As CALVENEXBayTag) As Boolean Implements IEquatable(Of CALVENEXBayTag).Equals
        ' Equality is defined as Compare returning 0, which keeps Equals and CompareTo consistent
        ' with each other.
        Return Compare(Me, other) = 0
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''   Implements the Compare() method within the Tag class. 
    '''   With this method, we can determine which of the v1 or v2 is smaller
    '''   (-1) or larger (1) or equal (0).
    ''' </summary>
    ''' <param name="v1">v1.</param>
    ''' <param name="v2">v2.</param>
    ''' <returns>Integer, indicating if this instance, 'me', is smaller,
    '''   equal, or larger.</returns>
    ''' -----------------------------------------------------------------------------
    Public Overloads Shared Function Compare(ByVal v1 As MelleLioTag, ByVal v2 As MelleLioTag) As Integer
        Return MelleLioTag.Compare(v1, v2)
    End Function

#End Region

#Region "Conversion"

    Public Overloads Shared Function TryConvertTagDataToCALVENEXBayTag(ByVal Data() As UInt16) As CALVENEXBayTag

        ' Validate Data Array
        If Data Is Nothing Then
            Return Nothing
        ElseIf Data.Length <> 7 Then
            Return Nothing
        End If

        ' Word 0 is the PC, and the remaining six words become the EPC passed to the overload
        ' below.
        Dim PC As UInt16 = Data(0)
        Dim EPC() As UInt16 = Utility.ArrayEx.GetSubset(Of UInt16)(Data, 1, 6)

        Return TryConvertTagDataToCALVENEXBayTag(PC, EPC)
    End Function

    Public Overloads Shared Function TryConvertTagDataToCALVENEXBayTag(ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16) As CALVENEXBayTag

        ' Validate EPC Data Array
        If EPCData Is Nothing Then
            Return Nothing
        End If

        If EPCData.Length <> 6 Then
            Return Nothing
        End If

        ' TryCast returns Nothing when the data decodes to a different MelleLioTag type, so a
        ' valid tag of another kind reads the same as a failure.
        Return TryCast(TryConvertTagDataToMelleLioTag(Gen2PC, EPCData), CALVENEXBayTag)
    End Function

    Public Overloads Shared Function TryConvertRawURItoCALVENEXBayTag(ByVal RawURI As String) As CALVENEXBayTag
        If StringEx.IsNothingOrEmpty(RawURI) Then
            Return Nothing
        End If
        ' Nothing or empty input returns before the base parser is called, and a URI for another
        ' tag type gives Nothing through TryCast.
        Return TryCast(TryConvertRawURIToMelleLioTag(RawURI), CALVENEXBayTag)
    End Function

    Public Overloads Shared Function TryConvertTagHexToCALVENEXBayTag(ByVal HexString As String) As CALVENEXBayTag
        If StringEx.IsNothingOrEmpty(HexString) Then
            Return Nothing
        End If
        ' This works the same way as the URI conversion: a hex string that decodes to another tag
        ' type gives Nothing.
        Return TryCast(TryConvertTagHexToMelleLioTag(HexString), CALVENEXBayTag)
    End Function

    Public Overloads Shared Function TryConvertTagDataToEPCEncoding(ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16) As RenleTro.RFID.EPCglobal.TDS.EPCEncoding
        ' Any exception, from building the string or from decoding, becomes Nothing, so callers
        ' cannot tell malformed input from a decoder failure.
        Try
            ' The decoder input is the PC, then ".", then the EPC words joined with no separator.
            Dim SgtinUri As String = StringEx.Combine(Gen2PC.ToString(""), ".", Utility.ArrayEx.AsString(Of UInt16)(EPCData, "", ""))
            Dim Epc As RFID.EPCglobal.TDS.EPCEncoding = Nothing

            RFID.EPCglobal.TDS.EPCEncoding.TryParseTagHex(SgtinUri, Epc)
            Return Epc
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Overloads Shared Function TryConvertTagHexToEPCEncoding(ByVal TagHex As String) As RenleTro.RFID.EPCglobal.TDS.EPCEncoding
        Try
            Dim Epc As RenleTro.RFID.EPCglobal.TDS.EPCEncoding = Nothing
            RFID.EPCglobal.TDS.EPCEncoding.TryParseTagHex(TagHex, Epc)
            Return Epc
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Overloads Shared Function TryConvertRawURIToEPCEncoding(ByVal RawURI As String) As RenleTro.RFID.EPCglobal.TDS.EPCEncoding
        Try
            Dim Epc As RenleTro.RFID.EPCglobal.TDS.EPCEncoding = Nothing
            RFID.EPCglobal.TDS.EPCEncoding.TryParseRawURI(RawURI, Epc)
            Return Epc
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Overloads Shared Function ParseTagEncodingURI(ByVal Uri As String) As CALVENEXBayTag
        If StringEx.IsRegexMatch(Uri, UriRegexPatternTagShort) Then
            ' The short form "calvenex-baytag:..." is turned into the full URN, so a single pattern
            ' and split path handles both forms.
            Uri = StringEx.Combine("urn:mellelio:tag:", Uri)
        End If
        If Regex.Match(Uri, UriRegexPatternTag).Success Then
            Dim OldUri As String = Uri
            Dim Parts(0) As Char : Parts(0) = ":"c
            Dim Section() As String = OldUri.Split(Parts)
            ' After the short form has been given the prefix, splitting on ":" always yields five
            ' sections, and the fifth is the dotted body. For example,
            ' "urn:mellelio:tag:calvenex-baytag:1.2.A.B7.03.12.045.001" gives the body
            ' "1.2.A.B7.03.12.045.001".
            Dim Body As String = Section(4)

            Dim Separators(0) As Char : Separators(0) = "."c
            ' The regex has already fixed eight dot-separated fields of digits or uppercase
            ' characters, so the CByte and CUShort conversions below get only digit strings. Each
            ' fits its type because of the digit counts.
            Dim SubSection() As String = Body.Split(Separators)
            ' The pattern allows only "1" as the header and only "2" as the subheader, which
            ' matches the Min/Max header constants.
            Dim Header As Byte = CByte(SubSection(0))
            Dim SubHeader As Byte = CByte(SubSection(1))
            Dim Warehouse As String = SubSection(2)
            Dim Aisle As String = SubSection(3)
            ' The URI can carry bay and shelf only as 00-99, and slot and antenna config only as
            ' 000-999. That range is narrower than the binary fields allow, so some tags built
            ' with the constructor have no URI that parses back to them.
            Dim Bay As Byte = CByte(SubSection(4))
            Dim Shelf As Byte = CByte(SubSection(5))
            Dim Slot As UInt16 = CUShort(SubSection(6))
            Dim AntennaConfig As UInt16 = CUShort(SubSection(7))

            Try
                ' The property setters check each field's range and pattern, so a URI that matched
                ' the regex can still fail here.
                Return New CALVENEXBayTag(Warehouse, Aisle, Bay, Shelf, Slot, AntennaConfig)
            Catch ex As Exception
                Throw ex
            End Try
        Else
            Throw Utility.MakeArgumentException("CALVENEX-BayTag", Uri)
        End If
    End Function

    ''' <summary>
    ''' Every exception from parsing, including a regex mismatch or a field that is out of range,
    ''' becomes False with Tag set to Nothing.
    ''' </summary>
    Public Overloads Shared Function TryParseTagEncodingURI(ByVal Str As String, ByRef Tag As CALVENEXBayTag) As Boolean
        Try
            Tag = CALVENEXBayTag.ParseTagEncodingURI(Str)
            Return True
        Catch ex As Exception
            Tag = Nothing
            Return False
        End Try
    End Function

#End Region

#Region "Validation"

    ''' <summary>
    '''   Check that the Gen2PC provided is valid. The EPC/UPC/URN bit must be set,
    '''   the SpiderTRACK (AFI) bit must NOT be set.
    ''' </summary>
    ''' <param name="Gen2PC">UInt16.</param>
    Public Shared Function IsValidGen2PC(ByVal Gen2PC As UInt16) As Boolean
        Dim AFI As Integer = MelleLioTag.ExtractAFIFromGen2PC(Gen2PC)
        Select Case AFI
            Case POLY_ITEM_AFI
                ' Valid Tag Type
                If MelleLioTag.IsSpiderTagFromGen2PC(Gen2PC) Then
                    Return False
                Else
                    Dim EpcBit As Byte = CByte((Gen2PC >> 8) And 1)
                    Select Case EpcBit
                        Case 1
                            Return True
                        Case Else
                            Return False
                    End Select
                End If
            Case Else
                Return False
        End Select
    End Function

#End Region

#Region "Overrides"

    ''' <summary>
    '''   Gets a value indicating the EncodingScheme for this tag type.
    ''' </summary>
    ''' <value>String.</value>
    Protected Overrides ReadOnly Property _EncodingScheme() As String
        Get
            Return EncodingScheme
        End Get
    End Property

    ''' <summary>
    '''   Gets a value indicating the TagType for this tag type.
    '''   Lower Case is required for URI transformation.
    ''' </summary>
    ''' <value>String.</value>
    Protected Overrides ReadOnly Property _UriTagType() As String
        Get
            Return UriTagType
        End Get
    End Property

#End Region

#Region "Shared Conversion Delegates"

    Protected Shared Function EncodeWarehouse(ByVal Warehouse As String) As Byte
        ' A Nothing warehouse fails on .Length with a NullReferenceException before any
        ' ArgumentException is raised.
        If Warehouse.Length < MinWarehouseRefLength Then
            Throw Utility.MakeArgumentException("CALVENEX-BayTag", "Warehouse", Warehouse, "Value is too short.")
        End If
        If Warehouse.Length > MaxWarehouseRefLength Then
            Throw Utility.MakeArgumentException("CALVENEX-BayTag", "Warehouse", Warehouse, "Value is too long.")
        End If
        If StringEx.IsRegexMatch(Warehouse, UriRegexPatternWarehouse) = False Then
            Throw Utility.MakeArgumentException("CALVENEX-BayTag", "Warehouse", Warehouse, "Not a match for expression.")
        End If
        ' A single character from 0-9 or A-Z is one UTF-8 byte, so this byte is the character code
        ' itself.
        Dim EncodedValue() As Byte = Encoding.UTF8.GetBytes(Warehouse)
        Dim r As ByteReader = New ByteReader(EncodedValue)
        Return r.ReadByte()
    End Function

    Protected Shared Function DecodeWarehouse(ByVal EncodedWarehouse As UInt64) As String
        Dim w As ByteWriter = New ByteWriter()
        w.Write(CByte(EncodedWarehouse And &HFF))
        ' Only the low 8 bits are used. NUL characters are removed, so a zero field decodes to an
        ' empty string, which fails the pattern below and throws instead of returning "".
        Dim V As String = Replace(Trim(Encoding.UTF8.GetString(w.ToBytes(), 0, w.ToBytes().Length)), vbNullChar, "")

        If StringEx.IsRegexMatch(V, UriRegexPatternWarehouse) = False Then
            Throw Utility.MakeArgumentException("CALVENEX-BayTag", "Warehouse", EncodedWarehouse, "Decoded value is not a match for expression.")
        End If
        Return V
    End Function

    Protected Shared Function EncodeAisle(ByVal Aisle As String) As UInt16
        If Aisle.Length < MinAisleRefLength Then
            Throw Utility.MakeArgumentException("CALVENEX-BayTag", "Aisle", Aisle, "Value is too short.")
        End If
        If Aisle.Length > MaxAisleRefLength Then
            Throw Utility.MakeArgumentException("CALVENEX-BayTag", "Aisle", Aisle, "Value is too long.")
        End If
        If StringEx.IsRegexMatch(Aisle, UriRegexPatternAisle) = False Then
            Throw Utility.MakeArgumentException("CALVENEX-BayTag", "Aisle", Aisle, "Not a match for expression.")
        End If
        ' The pattern allows only the ASCII characters 0-9 and A-Z, so two characters always give
        ' exactly two UTF-8 bytes. The byte order of this ReadUInt16 must stay the same as the
        ' ByteWriter order in DecodeAisle, or aisles will come back reversed.
        Dim EncodedValue() As Byte = Encoding.UTF8.GetBytes(Aisle)
        Dim r As ByteReader = New ByteReader(EncodedValue)
        Return r.ReadUInt16()
    End Function

    Protected Shared Function DecodeAisle(ByVal EncodedAisle As UInt64) As String
        Dim V As String
        Dim w As ByteWriter = New ByteWriter()
        ' Only the low 16 bits are used. This is the inverse of EncodeAisle, provided ByteWriter
        ' and ByteReader use the same byte order.
        w.Write(CUShort(EncodedAisle And &HFFFF))
        ' Trim removes spaces and Replace removes NUL padding. Anything left that is not exactly
        ' two characters from 0-9A-Z throws.
        V = Replace(Trim(Encoding.UTF8.GetString(w.ToBytes(), 0, w.ToBytes().Length)), vbNullChar, "")

        If StringEx.IsRegexMatch(V, UriRegexPatternAisle) = False Then
            Throw Utility.MakeArgumentException("CALVENEX-BayTag", "Aisle", EncodedAisle, "Decoded value is not a match for expression.")
        End If

        Return V
    End Function

#End Region

End Class

#End Region
End Namespace
