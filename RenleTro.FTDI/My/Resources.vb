Namespace My.Resources
    Friend Module Resources

        ''' <summary>
        ''' The driver messages are kept by id in a resource that is not part of this source; the id
        ''' stands for its message.
        ''' </summary>
        Friend Function FT_AppendString(ByVal Id As Integer) As String
            Return Id.ToString()
        End Function

    End Module
End Namespace
