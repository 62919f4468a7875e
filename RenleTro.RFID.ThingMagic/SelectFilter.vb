Imports RenleTro.Utility

Namespace RenleTro.RFID.ThingMagic

    Public Class SelectFilter

        Public SelectOptions As SelectContents

        ''' <summary>
        ''' Inverts the Select Flag.
        ''' </summary>
        Public SelectInvert As Boolean

        Public SelectExtendedData As Boolean

        Public SelectAddress As UInt32
        Public SelectDataLength As UInt16
        Public SelectData() As Byte

        ''' <summary>
        ''' Configures a Select Filter for Tag Read
        ''' </summary>
        Public Sub New(ByVal Options As SelectContents, ByVal InvertFlag As Boolean, ByVal ExtendedDataFlag As Boolean, _
                       ByVal Address As UInt32, ByVal DataLen As UInt16, ByVal Data() As Byte)

            Me.SelectOptions = Options
            Me.SelectInvert = InvertFlag
            Me.SelectExtendedData = ExtendedDataFlag

            Me.SelectAddress = Address
            Me.SelectDataLength = DataLen

            Me.SelectData = ArrayEx.Clone(Data)

        End Sub

        ''' <summary>
        ''' Basic Select Filter Set
        ''' </summary>
        ''' <param name="Options">Option to search by</param>
        ''' <param name="InvertFlag">Whether the data should be inverted please use True/False or 1/0</param>
        ''' <param name="Address">Address to Search For</param>
        ''' <param name="DataLen">Length of the data</param>
        ''' <param name="Data">Select Data</param>
        ''' <remarks>Extended Data is set False</remarks>
        Public Sub New(ByVal Options As SelectContents, ByVal InvertFlag As Boolean, _
                       ByVal Address As UInt32, ByVal DataLen As Byte, ByVal Data() As Byte)

            ' Byte DataLen widens to UInt16, so these overloads cannot give a length above 255,
            ' which matches the one-byte length written when extended data is off.
            Me.New(Options, InvertFlag, False, Address, DataLen, Data)

        End Sub

        ''' <summary>
        ''' Basic Select Filter Set: Inversion is pre-set to 0
        ''' </summary>
        ''' <param name="Options">Option to search by</param>
        ''' <param name="Address">Address to Search For</param>
        ''' <param name="DataLen">Length of the data</param>
        ''' <param name="Data">Select Data</param>
        ''' <remarks>Extended Data is set False, Invert is set to False</remarks>
        Public Sub New(ByVal Options As SelectContents, _
                       ByVal Address As UInt32, ByVal DataLen As Byte, ByVal Data() As Byte)

            Me.New(Options, False, False, Address, DataLen, Data)

        End Sub

        Public Sub New()

            Me.New(SelectContents.SelectOnEPC, False, False, &HFA, &HEF, Nothing)

        End Sub

        ''' <summary>
        ''' Matches GetDataForFrame, where AccessPassword and Disabled add nothing to the payload.
        ''' </summary>
        Public ReadOnly Property HasFrameData As Boolean
            Get
                If Me.SelectOptions = SelectContents.AccessPassword OrElse Me.SelectOptions = SelectContents.Disabled Then
                    Return False
                Else
                    Return True
                End If
            End Get
        End Property

        Public Function GetDataForFrame() As Byte()

            With New ByteWriter

                Dim BaseOption As Byte = CByte(Me.SelectOptions)

                If Me.SelectInvert Then
                    BaseOption += &H20
                End If
                If Me.SelectExtendedData Then
                    BaseOption += &H40
                End If

                Select Case Me.SelectOptions
                    Case SelectContents.SelectOnEPC, SelectContents.SelectOnEPCMemory, SelectContents.SelectOnTID, SelectContents.SelectOnUser

                        ' TID selects carry no address. The other selects write the 32-bit address
                        ' most-significant byte first.
                        If Me.SelectOptions <> SelectContents.SelectOnTID Then
                            .WriteUInt32_MSB(Me.SelectAddress)
                        End If

                        ' The width of the length field follows the extended-data flag. When the
                        ' flag is off, CByte throws OverflowException for lengths above 255.
                        If Me.SelectExtendedData Then
                            .WriteUInt16_MSB(Me.SelectDataLength)
                        Else
                            .WriteByte(CByte(Me.SelectDataLength))
                        End If

                        ' For an EPC select at address &H20 with length 4 and no extended data,
                        ' the payload is 00 00 00 20 04 followed by SelectData.
                        .WriteBytes(Me.SelectData)

                    ' Disabled and AccessPassword write nothing, so the returned array is empty.
                    Case SelectContents.Disabled

                    Case SelectContents.AccessPassword

                End Select

                Return .ToBytes

            End With

        End Function

    End Class

End Namespace
