Namespace RenleTro.CabineTRACK

    ''' <summary>
    ''' Offsets, masks and messages of the CabineTRACK tag classes.
    ''' </summary>
    Public NotInheritable Class Constants

        Private Sub New()
        End Sub

        Public NotInheritable Class MelleLioTag
            Private Sub New()
            End Sub

            ''' <summary>
            ''' Index of the EPC word that holds a field (the special header is EPC word 0).
            ''' </summary>
            Public Enum ByteOffset
                SpecialHeader = 0
                Header = 0
                SubHeader = 0
            End Enum

            Public Enum WordOffset
                SpecialHeader = 0
                UserDefinedData1 = 1
            End Enum

            ''' <summary>
            ''' The header is the high byte of the special-header word.
            ''' </summary>
            Public Enum BitOffset
                Header = 8
            End Enum

            ''' <summary>
            ''' The sub-header is the low byte of the special-header word.
            ''' </summary>
            Public Enum BitAndMask
                SubHeader = &HFF
            End Enum

            Public Enum Header
                None = 0
            End Enum

            Public Enum SubHeader
                None = 0
            End Enum
        End Class

        Public NotInheritable Class Common
            Private Sub New()
            End Sub

            Public Const InvalidEPCDataArray As String = "The EPC data holds no special-header word."
            Public Const InvalidSpecialHeaderByteFmt As String = "The tag header is {0}, expected {1}."
            Public Const InvalidSpecialSubHeaderByteFmt As String = "The tag sub-header is {0}, expected {1}."
            Public Const InvalidTagExceptionParameter As String = "EPCData"
        End Class

        Public NotInheritable Class UriTag
            Private Sub New()
            End Sub

            Public Const TagIdSeparator As String = ":"
        End Class

    End Class

End Namespace
