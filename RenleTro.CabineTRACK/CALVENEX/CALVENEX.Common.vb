' Plain data holders made of public fields with no behaviour. Callers fill them from outside; the
' master-item loader, for example, sets each MasterItemRecord field from one result column, read
' as a string.
Namespace RenleTro.CabineTRACK.CALVENEX
Public Class MasterItemRecord
    ''' <summary>
    ''' The brackets escape the reserved word Type so it can be used as a field name; callers still
    ''' write .TYPE.
    ''' </summary>
    Public [TYPE] As String
    Public LocationID As String
    Public Code As String
    Public CodeData As String
    Public CodeData2 As String
End Class

Public Class PaintedItemRecord
    Public ComponentItemBase As String
    Public ComponentItemDescription As String
    Public ParentItemColor As String
    Public ParentItemBase As String
    Public ParentItemDescription As String
End Class

Public Class RFIDItemBaseRecord
    Public ItemBase As String
    Public Description As String
    ''' <summary>
    ''' Sizes are Decimal, so they keep exact decimal values rather than binary approximations.
    ''' </summary>
    Public Length As Decimal
    Public Width As Decimal
    Public Thickness As Decimal
    Public Species As String
    Public SpeciesCharacteristic As String
    Public ExteriorColor As String
    Public FinishingCharacteristic As String
    Public Style As String
    Public InsertProfile As String
    Public InsertCharacteristic As String
    Public InsertLength As Decimal
    Public InsertWidth As Decimal
    Public InsertThickness As Decimal
    Public ProductGroup As String
    Public SubType1 As String
    Public PickLocation As String
End Class

Public Class CALVENEXUser
    Public BadgeNumber As String
    Public EmployeeName As String
    Public ReadLocation As String
    Public Location As String
End Class

Public Class RFIDKronosBadgeNo
    Public Badge_Number As String
    Public Employee_Name As String
    Public Location As String
End Class
End Namespace
