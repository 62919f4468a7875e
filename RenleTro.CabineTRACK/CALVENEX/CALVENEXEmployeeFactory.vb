Imports System.Text.RegularExpressions
Imports RenleTro.CabineTRACK.MelleLio
Imports RenleTro.RFID.EPCglobal.TDS
Imports RenleTro.RFID.EPCglobal.TDS.EPCEncoding


Namespace RenleTro.CabineTRACK.CALVENEX


    ''' <summary>
    ''' Factory for employee tags. Register adds the one shared instance to NonEPCTagFactory.
    ''' </summary>
    Public Class CALVENEXEmployeeFactory
        Inherits NonEPCTagSubFactory

        ''' <summary>
        ''' The single instance is built on first use of the class, and both Instance and Register
        ''' hand out this same object.
        ''' </summary>
        Protected Shared mInstance As New CALVENEXEmployeeFactory()


        Protected Sub New()
        End Sub


        Public Shared ReadOnly Property Instance() As CALVENEXEmployeeFactory
            Get
                Return mInstance
            End Get
        End Property


        Public Shared Sub Register()
            ' Each call passes the same shared instance, so repeated calls never register a second
            ' object.
            NonEPCTagFactory.Register(mInstance)
        End Sub


        Public Overrides Function IsValidAFI(AFI As Byte) As Boolean
            ' Only POLY_ITEM_AFI gives True, and every other byte gives False; Create relies on
            ' this to drop tags.
            Select Case AFI
                Case POLY_ITEM_AFI
                    Return True
                Case Else
                    Return False
            End Select
        End Function


        Public Overrides Function IsValidTagEncoding(Uri As String) As Boolean
            ' The body is matched case-sensitively, so
            ' "urn:mellelio:tag:calvenex-employee:1.1.ab12" fails. The bare
            ' "calvenex-employee:1.1.AB12" form also fails here, though ParseTagEncodingUri
            ' accepts it.
            Return Regex.IsMatch(Uri, CALVENEXEmployee.UriRegexPatternTag)
        End Function


        Public Overrides Function Create(Gen2PC As UInt16, EPCData() As UInt16) As NonEPCTag
            ' Forwards the 96-bit size to the full overload.
            Return Create(CALVENEXEmployee.NumBits, Gen2PC, EPCData)
        End Function


        Public Overrides Function Create(NumBits As Integer, Gen2PC As UInt16, EPCData() As UInt16) As NonEPCTag
            ' The constructor throws ArgumentException when the PC subheader is not
            ' POLY_ITEM_SUBHEADER. A wrong AFI returns Nothing instead. NumBits is not used.
            Dim newTag As CALVENEXEmployee = New CALVENEXEmployee(Gen2PC, EPCData)
            If Not IsValidAFI(newTag.AFI) Then
                newTag = Nothing
            End If
            Return newTag
        End Function


        Public Overrides Function ParseTagEncodingUri(Uri As String) As NonEPCTag
            ' A URI that matches neither form throws an exception rather than returning Nothing.
            Return CALVENEXEmployee.ParseTagEncodingURI(Uri)
        End Function

    End Class


End Namespace
