Namespace RenleTro.CabineTRACK.CALVENEX

    Partial Public Class CALVENEXEmployee

        ''' <summary>
        ''' The program's name of the badge ID.
        ''' </summary>
        Public ReadOnly Property EmployeeNumber() As String
            Get
                Return BadgeId
            End Get
        End Property

        Protected Sub SetTagId(ByVal EmployeeBadgeId As String)
            BadgeId = EmployeeBadgeId
        End Sub

    End Class

End Namespace
