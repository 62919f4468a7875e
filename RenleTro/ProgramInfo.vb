'Names of the running program, from the attributes of its entry assembly
Public NotInheritable Class ProgramInfo

    Public Shared Function GetAppName() As String
        Return My.Application.Info.ProductName
    End Function

    Public Shared Function GetCompanyName() As String
        Return My.Application.Info.CompanyName
    End Function

End Class
