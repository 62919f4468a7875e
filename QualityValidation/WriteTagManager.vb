' Keeps WriteTagRecord entries sorted by PadTag and merges repeated tags into one entry.
Imports RenleTro.Logger

Namespace QualityValidation
Public Class WriteTagManager
    Inherits SortedDictionary(Of String, WriteTagRecord)

    Public Sub New()

    End Sub

    Public Sub UpsertTagRecord(ByVal TagRec As WriteTagRecord)
        Try
            ' An existing entry keeps its object and takes only the new Record; failures are
            ' logged, not thrown.
            If ContainsKey(TagRec.PadTag) Then
                Me(TagRec.PadTag).Record = TagRec.Record
            Else
                Me.Add(TagRec.PadTag, TagRec)
            End If
        Catch ex As Exception
            Log(LogLevel.wtf, "Failed to UpsertTagRecord", ex.Message)
        End Try
    End Sub
End Class
End Namespace
