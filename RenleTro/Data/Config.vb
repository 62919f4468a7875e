Namespace Data
    ''' <summary>
    ''' Settings of the data access classes: how often and how long ODBCConnectionManager retries a
    ''' statement whose connection is in use.
    ''' </summary>
    Public NotInheritable Class Config
        ''' <summary>
        ''' Total number of attempts of one statement.
        ''' </summary>
        Public Shared ODBC_SQLError_MaxRetries As Integer = 3
        ''' <summary>
        ''' Pause between two attempts, in milliseconds.
        ''' </summary>
        Public Shared ODBC_SQLError_SleepTimer As Integer = 100
    End Class

    ''' <summary>
    ''' Error codes compared with OdbcException.ErrorCode. That code is an HRESULT: the driver's own
    ''' errors all come as the HRESULT of OdbcException itself (&amp;H80131937), so only a resource
    ''' reported busy (HRESULT_FROM_WIN32(ERROR_BUSY)) is taken as in use and retried.
    ''' </summary>
    Public Enum ODBC_ERROR As Integer
        IN_USE = &H800700AA
    End Enum
End Namespace
