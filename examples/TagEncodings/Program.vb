' Example of the tag encodings (RenleTro.RFID.EPCglobal, RenleTro.CabineTRACK): builds a CALVENEX96
' product tag, a placard, an employee badge and a bay tag, shows each as PC and EPC words, hex and
' URI, and reads each back from all three.
' Usage: TagEncodings.exe [item number]
Imports RenleTro.CabineTRACK
Imports RenleTro.CabineTRACK.CALVENEX
Imports RenleTro.RFID.EPCglobal.TDS

''' <summary>
''' Registers four encodings and builds a product tag from the item number; a refused number ends
''' with exit code 1. Each tag goes to Show, which encodes it as words, hex and URI, parses each
''' form back, and prints whether each result Equals the original.
''' </summary>
Public Module Program

    Function Main(ByVal Args() As String) As Integer
        ' These registrations come before every Parse and TryParse call in this module.
        CALVENEX96.Register()
        CALVENEXPlacardFactory.Register()
        CALVENEXEmployeeFactory.Register()
        CALVENEXBayTagFactory.Register()

        Dim ItemNumber As String = If(Args.Length > 0, Args(0), "W1234567")
        Dim Product As CALVENEX96
        Try
            Product = New CALVENEX96(CALVENEX96.FilterValues.Vehicle, CALVENEX96.ProcessCodes.AircraftAssembly, ItemNumber, 11, 11, 11, Date.Today, 1, 501)
        Catch ex As ArgumentException
            Console.WriteLine("Refused: {0}", ex.Message)
            Return 1
        End Try

        Show(CALVENEX96.DefaultPC, Product)
        Show(CALVENEXPlacard.DefaultPC, New CALVENEXPlacard("RED"))
        Show(CALVENEXEmployee.DefaultPC, New CALVENEXEmployee("EMP12345"))
        Show(CALVENEXBayTag.DefaultPC, New CALVENEXBayTag("A", "B7", 3, 12, 45, 1))

        ' &H3000 holds 00110 in its top five bits, a length of six EPC words, which matches the
        ' six-word array.
        Console.WriteLine("Blank EPC: {0}", EPCEncoding.Parse(&H3000, New UInt16(5) {}).GetType().Name)
        Dim Read As New TagData With {.Timestamp = Date.Now, .ReaderId = 1, .Antenna = 1, .TagId = Product.ToString()}
        Console.WriteLine("Read as XML: {0}", Read.BuildXml())
        Return 0
    End Function

    Private Sub Show(ByVal Gen2PC As UInt16, ByVal Tag As EPCEncoding)
        Dim Words() As UInt16 = Tag.ToWordArray()
        Dim Hex As String = Gen2PC.ToString("X4") & Tag.ToHexString()
        Dim FromHex As EPCEncoding = Nothing, FromUri As EPCEncoding = Nothing
        ' Neither TryParse result is tested, so a failed parse shows only in the printed
        ' comparison.
        EPCEncoding.TryParseTagHex(Hex, FromHex)
        EPCEncoding.TryParse(Tag.ToString(), FromUri)
        Dim FromWords As EPCEncoding = EPCEncoding.Parse(Gen2PC, Words)
        Console.WriteLine("{0}: {1}", Tag.GetType().Name, Tag.ConvertToString())
        Console.WriteLine("  PC and EPC words: {0:X4} {1}", Gen2PC, String.Join(" ", Words.Select(Function(Word) Word.ToString("X4"))))
        Console.WriteLine("  hex: {0}", Hex)
        Console.WriteLine("  URI: {0}", Tag)
        Console.WriteLine("  read back from words, hex, URI: {0}, {1}, {2}", Tag.Equals(FromWords), Tag.Equals(FromHex), Tag.Equals(FromUri))
    End Sub

End Module
