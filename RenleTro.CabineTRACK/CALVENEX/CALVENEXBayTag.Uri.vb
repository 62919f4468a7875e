Namespace RenleTro.CabineTRACK.CALVENEX

Partial Public Class CALVENEXBayTag

    ''' <summary>
    ''' The URI body: header, sub-header, warehouse, aisle, bay, shelf, slot and antenna config, as
    ''' UriRegexPatternTagBody reads it.
    ''' </summary>
    Protected Overrides Function GetUriBody() As String
        Return String.Format("{0}.{1}.{2}.{3}.{4:00}.{5:00}.{6:000}.{7:000}", Header, SubHeader, Warehouse, Aisle, Bay, Shelf, Slot, AntennaConfig)
    End Function

End Class

End Namespace
