' Holds a badge number and a read location as two plain public string fields, with no behavior.
Imports RenleTro.Utility
Namespace RenleTro.CabineTRACK.CALVENEX

Public Class RFIDBadgeNoRights
    Public Badge_Number As String
    Public ReadLocation As String

End Class
End Namespace
