Public Module VBUtils

    Public Sub AddToCollection(Of T)(ByVal List As List(Of T), ByVal Item As T)
        List.Add(Item)
    End Sub

    Public Function FindInCollection(Of T)(ByVal List As List(Of T), ByVal Item As T) As Boolean
        Return List.Contains(Item)
    End Function

    'Reports an error of the logging itself; never through the loggers, which could recurse
    Public Sub ReportError(ByVal ex As Exception)
        Trace.WriteLine(ex.ToString())
    End Sub

End Module
