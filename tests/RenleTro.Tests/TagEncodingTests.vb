Imports RenleTro.CabineTRACK.CALVENEX
Imports RenleTro.RFID.EPCglobal.TDS

Public Class TagEncodingTests

    Public Sub New()
        ' Registration runs in the constructor, which runs again for each test, so every parse
        ' below can recognise all four tag types.
        CALVENEX96.Register()
        CALVENEXPlacardFactory.Register()
        CALVENEXEmployeeFactory.Register()
        CALVENEXBayTagFactory.Register()
    End Sub

    Public Shared ReadOnly Property Tags As IEnumerable(Of Object())
        Get
            ' Each row pairs a type's default PC word with one instance of that type.
            Return {New Object() {CALVENEX96.DefaultPC, New CALVENEX96(CALVENEX96.FilterValues.Vehicle, CALVENEX96.ProcessCodes.AircraftAssembly, "W1234567", 11, 11, 11, New Date(2024, 5, 17), 1, 501)},
                    New Object() {CALVENEXPlacard.DefaultPC, New CALVENEXPlacard("RED")},
                    New Object() {CALVENEXEmployee.DefaultPC, New CALVENEXEmployee("EMP12345")},
                    New Object() {CALVENEXBayTag.DefaultPC, New CALVENEXBayTag("A", "B7", 3, 12, 45, 1)}}
        End Get
    End Property

    <Theory, MemberData(NameOf(Tags))>
    Public Sub EachTagReadsBackFromWordsHexAndUri(ByVal Gen2PC As UInt16, ByVal Tag As EPCEncoding)
        ' The same tag is read back three ways: from its words, from its hex, and from its URI.
        Dim FromWords As EPCEncoding = EPCEncoding.Parse(Gen2PC, Tag.ToWordArray())
        Dim FromHex As EPCEncoding = Nothing, FromUri As EPCEncoding = Nothing
        ' X4 writes the PC as four uppercase hex digits, for example &H3000 as 3000, in front of
        ' the EPC hex.
        Assert.True(EPCEncoding.TryParseTagHex(Gen2PC.ToString("X4") & Tag.ToHexString(), FromHex))
        Assert.True(EPCEncoding.TryParse(Tag.ToString(), FromUri))
        Assert.StartsWith("urn:mellelio:tag:", Tag.ToString())
        For Each Read As EPCEncoding In {FromWords, FromHex, FromUri}
            ' Each route must give back the same concrete type, an equal value and the same URI.
            Assert.IsType(Tag.GetType(), Read)
            Assert.Equal(Tag, Read)
            Assert.Equal(Tag.ToString(), Read.ToString())
        Next
    End Sub

    <Fact>
    Public Sub ProductTagFieldsAndLimits()
        ' Every field is set to the largest value this test accepts, and the 10-character item
        ' number is accepted too.
        Dim Tag As New CALVENEX96(CALVENEX96.FilterValues.Vehicle, CALVENEX96.ProcessCodes.AircraftAssembly, "X012345678", 255, 31, 31, New Date(2031, 12, 31), 3, 16383)
        Assert.Equal("X012345678", Tag.GetTagTypeString())
        Assert.Equal("255.31.31.2031-12-31.3.16383", Tag.TIDAscii)
        Tag.ProcessCode = CALVENEX96.ProcessCodes.QualityValidated
        Tag.ItemNumber = "P1234567"
        ' Values set through the properties after construction must survive a round trip through
        ' the hex.
        Dim Decoded As CALVENEX96 = CALVENEX96.Decode(Tag.ToHexString())
        Assert.Equal({"P1234567", "QualityValidated"}, {Decoded.ItemNumber, Decoded.ProcessCode.ToString()})
        ' An item number of 11 characters throws ArgumentException, while 32 in the second number
        ' field throws ArgumentOutOfRangeException.
        Assert.Throws(Of ArgumentException)(Function() New CALVENEX96(CALVENEX96.FilterValues.Vehicle, CALVENEX96.ProcessCodes.AircraftAssembly, "W1234567890", 11, 11, 11, Date.Today, 1, 501))
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() New CALVENEX96(CALVENEX96.FilterValues.Vehicle, CALVENEX96.ProcessCodes.AircraftAssembly, "W1234567", 11, 32, 11, Date.Today, 1, 501))
    End Sub

    <Fact>
    Public Sub OtherEpcsAreNotProductTags()
        ' A parse that matches no registered type gives UnknownEncoding rather than failing.
        Assert.IsType(Of UnknownEncoding)(EPCEncoding.Parse(&H3000, New UInt16(5) {}))
        ' Decode returns Nothing for hex that is not a product tag, including a placard's hex.
        Assert.Null(CALVENEX96.Decode(New CALVENEXPlacard("RED").ToHexString()))
        Assert.Null(CALVENEX96.Decode("CA0000000000000000000000"))
        Dim Garbage As EPCEncoding = Nothing
        ' Hex this short is refused with False rather than an exception.
        Assert.False(EPCEncoding.TryParseTagHex("3000CA24", Garbage))
    End Sub

    <Fact>
    Public Sub PlacardReadsFromShortUriAndTagData()
        Dim Placard As CALVENEXPlacard = Nothing
        ' A short URI without the urn prefix is also accepted.
        Assert.True(CALVENEXPlacard.TryParseTagEncodingURI("calvenex-placard:1.0.BLU", Placard))
        Assert.Equal("BLU", Placard.ColorCode)
        Dim FromData As EPCEncoding = CALVENEXPlacard.TryConvertTagDataToEPCEncoding(CALVENEXPlacard.DefaultPC, Placard.ToWordArray())
        Assert.Equal(Placard, FromData)
        Assert.Equal(CByte(12), New CALVENEXBayTag("A", "B7", 3, 12, 45, 1).Shelf)
        Assert.Equal("EMP12345", New CALVENEXEmployee("EMP12345").BadgeId)
        ' A badge id shorter than eight characters comes back unchanged.
        Assert.Equal("A12", New CALVENEXEmployee("A12").BadgeId)
        Assert.True(CALVENEXBayTag.IsValidGen2PC(CALVENEXBayTag.DefaultPC))
    End Sub

End Class
