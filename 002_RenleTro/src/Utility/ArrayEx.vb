Namespace Utility
    Public Module ArrayEx

        ''' <summary>
        ''' Count items of Source from Offset on, as a new array.
        ''' </summary>
        Public Function GetSubset(Of T)(ByVal Source() As T, ByVal Offset As Integer, ByVal Count As Integer) As T()
            Dim Result(Count - 1) As T
            Array.Copy(Source, Offset, Result, 0, Count)
            Return Result
        End Function

    End Module
End Namespace
