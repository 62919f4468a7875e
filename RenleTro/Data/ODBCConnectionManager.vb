Imports System.Data.Odbc
Namespace Data
    ''' <summary>
    ''' Holds a single ODBC connection for the derived class. Every command method except
    ''' ExecuteQuery locks on that connection object. Except for ExecuteQuery, these methods log
    ''' failures and return a default value instead of throwing, so callers cannot tell a failure
    ''' from an empty or zero result.
    ''' </summary>
    Public MustInherit Class ODBCConnectionManager
        Public Const FULL_DATETIME_FORMAT As String = "yyyy-MM-dd HH:mm:ss.fff"
        Protected mOdbcConnection As OdbcConnection
        ''' <summary>
        ''' Determines if the database is open
        ''' </summary>
        Public ReadOnly Property IsOpen() As Boolean
            Get
                Return If(mOdbcConnection Is Nothing OrElse mOdbcConnection.State <> ConnectionState.Open, _
                          False, _
                          True)
            End Get
        End Property
        ''' <summary>
        ''' Opens the database
        ''' </summary>
        Public Sub OpenDatabase(ByVal ConnectionString As String)
            ' Any earlier connection is disposed first, so calling this again reconnects instead
            ' of leaking the old handle.
            If mOdbcConnection IsNot Nothing Then
                mOdbcConnection.Dispose()
                mOdbcConnection = Nothing
            End If

            Try
                mOdbcConnection = New OdbcConnection(ConnectionString)
                mOdbcConnection.Open()
            Catch ex As Exception
                ' If the open fails, the field is left as Nothing, so IsOpen reports False. The
                ' error is only logged, so callers must check IsOpen.
                mOdbcConnection = Nothing
                LogException(ex, Nothing)
            End Try
        End Sub
        ''' <summary>
        ''' Closes the database
        ''' </summary>
        Public Sub CloseDatabase()
            If mOdbcConnection IsNot Nothing Then
                mOdbcConnection.Dispose()
                mOdbcConnection = Nothing
            End If
        End Sub
        ''' <summary>
        ''' Executes an ODBC data reader
        ''' </summary>
        ''' <returns>Returns an ODBC data reader</returns>
        Public Function ExecuteQuery(ByVal CmdText As String) As OdbcDataReader
            ' Create an ODBC command and return the data reader.
            Dim OdbcCmd As OdbcCommand = mOdbcConnection.CreateCommand
            ' The caller owns the returned reader and must close it. Errors propagate to the
            ' caller instead of being logged.
            OdbcCmd.CommandText = CmdText
            Return OdbcCmd.ExecuteReader()
        End Function
        ''' <summary>
        ''' Executes the query and returns the number of effected rows, should be used for
        ''' INSERT, UPDATE and DELETE
        ''' </summary>
        ''' <param name="CmdText">SQL command</param>
        ''' <returns>Returns the number of effected rows</returns>
        Public Function ExecuteNonQuery(ByVal CmdText As String) As Integer
            Dim Ret As Integer = 0

            Dim Retries As Integer
            Dim Retry As Boolean
            ' OpenDatabase must have succeeded first. SyncLock on a Nothing connection throws, and
            ' that happens outside the Try, so the exception reaches the caller.
            SyncLock mOdbcConnection
                Retry = True
                Retries = 0
                While Retry
                    Try
                        ' The count is raised before each attempt, so MaxRetries is the total
                        ' number of executions. For example, a MaxRetries of 3 allows 3 attempts
                        ' and 2 sleeps.
                        Retries += 1
                        ' Create an ODBC command and execute it.
                        Dim OdbcCmd As OdbcCommand = mOdbcConnection.CreateCommand
                        OdbcCmd.CommandText = CmdText
                        Ret = OdbcCmd.ExecuteNonQuery()
                        Retry = False
                    Catch odbcEx As OdbcException
                        ' Only the in-use error is retried. Any other ODBC error, or the last
                        ' in-use failure, is logged and the method returns 0.
                        If odbcEx.ErrorCode = ODBC_ERROR.IN_USE And _
                            Retries < Config.ODBC_SQLError_MaxRetries Then
                            Logger.LogRawWarning("DB ODBC In Use, pausing {1}ms before retrying. Attempt #{0}.", _
                                     Retries, Config.ODBC_SQLError_SleepTimer)
                            ' The sleep happens while the lock is held, so every other thread
                            ' waiting on this connection also waits for the pause.
                            System.Threading.Thread.Sleep(Config.ODBC_SQLError_SleepTimer)
                            Retry = True
                        Else
                            LogException(odbcEx, CmdText)
                            Retry = False
                        End If
                    Catch ex As Exception
                        LogException(ex, CmdText)
                        Retry = False
                    End Try
                End While
            End SyncLock

            Return Ret

        End Function
        ''' <summary>
        ''' Overload for a command the caller has already built, for example with parameters
        ''' attached. Its CommandText is overwritten with CmdText. The command is not disposed here.
        ''' </summary>
        Public Function ExecuteNonQuery(ByVal OdbcCmd As OdbcCommand, ByVal CmdText As String) As Integer
            Dim Ret As Integer = 0

            Dim Retries As Integer
            Dim Retry As Boolean
            SyncLock mOdbcConnection
                Retry = True
                Retries = 0
                While Retry
                    Try
                        Retries += 1
                        ' Execute the ODBC command.
                        OdbcCmd.CommandText = CmdText
                        Ret = OdbcCmd.ExecuteNonQuery()
                        Retry = False
                    Catch odbcEx As OdbcException
                        If odbcEx.ErrorCode = ODBC_ERROR.IN_USE And _
                            Retries < Config.ODBC_SQLError_MaxRetries Then
                            Logger.LogRawWarning("DB ODBC In Use, pausing {1}ms before retrying. Attempt #{0}.", _
                                     Retries, Config.ODBC_SQLError_SleepTimer)
                            System.Threading.Thread.Sleep(Config.ODBC_SQLError_SleepTimer)
                            Retry = True
                        Else
                            LogException(odbcEx, CmdText)
                            Retry = False
                        End If
                    Catch ex As Exception
                        LogException(ex, CmdText)
                        Retry = False
                    End Try
                End While
            End SyncLock

            Return Ret

        End Function
        ''' <summary>
        ''' Executes the given query and returns the object of the first item
        ''' </summary>
        ''' <param name="CmdText">SQL Command</param>
        ''' <returns>Returns the object of the first item</returns>
        Public Function ExecuteSingleItemQuery(ByVal CmdText As String) As Object
            ' Returns Nothing when there is no row or on any failure. A SQL NULL in the first
            ' column comes back as DBNull.Value.
            Dim item As Object = Nothing
            SyncLock mOdbcConnection
                Try
                    ' Create an ODBC command and return a data reader.
                    Dim OdbcCmd As OdbcCommand = mOdbcConnection.CreateCommand
                    OdbcCmd.CommandText = CmdText
                    Dim OdbcReader As OdbcDataReader = OdbcCmd.ExecuteReader()
                    Try
                        If OdbcReader.Read Then
                            Try
                                item = OdbcReader(0)
                            Catch ex As Exception
                                item = Nothing
                                LogException(ex, CmdText)
                            End Try
                        End If
                    Catch exInReader As Exception
                        LogException(exInReader, CmdText)
                    Finally
                        ' The reader is closed before the lock is released, so the connection has
                        ' no open reader when the next command uses it.
                        OdbcReader.Close()
                    End Try
                Catch ex As Exception
                    LogException(ex, CmdText)
                End Try
            End SyncLock

            Return item
        End Function
        ''' <summary>
        ''' Returns 0 for no row, a NULL value, a value that can't be converted to Integer, or a
        ''' failed query. Conversion failures are not logged. Query failures are already logged by
        ''' ExecuteSingleItemQuery.
        ''' </summary>
        Public Function ExecuteCountQuery(ByVal CmdText As String) As Integer
            Dim Ret As Integer = 0

            Try
                Dim rItem As Object = ExecuteSingleItemQuery(CmdText)
                If rItem IsNot Nothing Then
                    Try
                        Ret = CInt(rItem)
                    Catch ex As Exception
                        Ret = 0
                    End Try
                Else
                    Ret = 0
                End If

            Catch ex As Exception
                LogException(ex, CmdText)
            End Try

            Return Ret
        End Function
        ''' <summary>
        ''' Formats the incoming string into a valid SQL string value, ready for
        ''' inserting directly into the database
        ''' </summary>
        ''' <param name="StrVal">String value to be formatted</param>
        ''' <param name="MaxLength">Maximum allowed length of the string.  If the string is
        ''' longer it will be truncated</param>
        ''' <param name="AllowNulls">Sets if NULL values are allowed.  If NULL values are
        ''' allowed NULL will be returned when a NULL string is passed in, if not
        ''' an empty string '' will be returned instead.</param>
        ''' <returns>Returns the formatted SQL string value</returns>
        Public Shared Function AsValueString(ByVal StrVal As String, ByVal MaxLength As Integer, ByVal AllowNulls As Boolean) As String
            ' MaxLength must not be negative, because Substring throws in that case.
            Dim Ret As String = "''"
            If StrVal IsNot Nothing Then
                ' If the length of the string is larger than the MaxLength truncate it.
                If StrVal.Length > MaxLength Then
                    ' Truncation happens before the quotes are doubled, so the doubled quotes
                    ' don't count toward MaxLength and an escape pair is never cut in half. For
                    ' example, ("O'Neil", 4) gives 'O''Ne'.
                    StrVal = StrVal.Substring(0, MaxLength)
                End If
                Ret = String.Concat("'", StrVal.Replace("'", "''"), "'")
            Else
                If AllowNulls Then
                    Ret = "NULL"
                Else
                    Ret = "''"
                End If
            End If

            Return Ret
        End Function
        ''' <summary>
        ''' Formats the incoming character into a valid SQL string value, ready for
        ''' inserting directly into the database
        ''' </summary>
        ''' <param name="CharVal">Character to be formatted</param>
        ''' <param name="AllowNulls">Sets if NULL values are allowed.  If NULL values are
        ''' allowed NULL will be returned when a an empty char #0 is passed in, if not
        ''' an empty string '' will be returned instead.</param>
        ''' <returns>Returns the formatted SQL string value</returns>
        Public Shared Function AsValueString(ByVal CharVal As Char, ByVal AllowNulls As Boolean) As String
            Dim Ret As String = "''"
            ' vbNullChar means "no value" here. It is never written as a character literal.
            If CharVal <> vbNullChar Then
                Ret = String.Concat("'", CStr(CharVal).Replace("'", "''"), "'")
            Else
                If AllowNulls Then
                    Ret = "NULL"
                Else
                    Ret = "''"
                End If
            End If

            Return Ret
        End Function
        ''' <summary>
        ''' Formats the incoming boolean into a valid SQL int value, ready for
        ''' inserting directly into the database.
        ''' </summary>
        ''' <param name="BoolVal">Boolean value to be formatted</param>
        ''' <returns>Returns the formatted SQL string value</returns>
        Public Shared Function AsValueString(ByVal BoolVal As Boolean) As String
            ' Booleans are written as 1 or 0, not as TRUE or FALSE.
            Return CStr(IIf(BoolVal, 1, 0))
        End Function
        ''' <summary>
        ''' Formats the incoming integer into a valid SQL int value, ready for
        ''' inserting directly into the database
        ''' </summary>
        ''' <param name="IntVal">Integer value to be formatted</param>
        ''' <returns>Returns the formatted SQL string value</returns>
        Public Shared Function AsValueString(ByVal IntVal As Integer) As String
            Return IntVal.ToString()
        End Function
        ''' <summary>
        ''' Formats the incoming long into a valid SQL long value, ready for
        ''' inserting directly into the database
        ''' </summary>
        ''' <param name="LongVal">Long value to be formatted</param>
        ''' <returns>Returns the formatted SQL string value</returns>
        Public Shared Function AsValueString(ByVal LongVal As Long) As String
            Return LongVal.ToString()
        End Function
        ''' <summary>
        ''' Formats the incoming unsigned integer into a valid SQL unsigned integer
        ''' value, ready for inserting directly into the database
        ''' </summary>
        ''' <param name="UIntVal">Unsigned integer to be formatted</param>
        ''' <returns>Returns the formatted SQL string value</returns>
        Public Shared Function AsValueString(ByVal UIntVal As UInteger) As String
            Return UIntVal.ToString()
        End Function
        ''' <summary>
        ''' Formats the incoming unsigned long into a valid SQL unisgned long value,
        ''' ready for inserting directly into the database.
        ''' </summary>
        ''' <param name="ULongVal">Unsigned long to be formatted</param>
        ''' <returns>Returns the formatted SQL string value</returns>
        Public Shared Function AsValueString(ByVal ULongVal As ULong) As String
            Return ULongVal.ToString()
        End Function
        ''' <summary>
        ''' Formats the incoming datetime into a valid SQL datetime value, ready for
        ''' inserting directly into the database.
        ''' </summary>
        ''' <param name="DateTimeVal">Datetime to be formatted</param>
        ''' <param name="DateFmt">Datetime format</param>
        ''' <param name="AllowNull">Allows NULL to be used in place of DateTime.MinValue as ''</param>
        ''' <returns>Returns the formatted SQL string value</returns>
        Public Shared Function AsValueString(ByVal DateTimeVal As Date, _
                                             Optional ByVal DateFmt As String = FULL_DATETIME_FORMAT, _
                                             Optional ByVal AllowNull As Boolean = False) As String
            ' Date.MinValue becomes NULL only when AllowNull is set. Otherwise it is written as a
            ' quoted literal like any other date.
            If AllowNull Then
                If DateTimeVal = Date.MinValue Then
                    Return "NULL"
                End If
            End If
            ' FULL_DATETIME_FORMAT keeps milliseconds (fff), so a round trip through SQL keeps
            ' sub-second precision as far as the column type allows.
            Return String.Concat("'", DateTimeVal.ToString(DateFmt), "'")
        End Function

        Public Shared Function GetStringValue(ByVal Item As Object, ByVal NULLValue As String) As String
            ' Only DBNull maps to NULLValue. Any other value goes through CType, so a value that
            ' can't be converted throws to the caller.
            If IsDBNull(Item) Then
                Return NULLValue
            Else
                Return CType(Item, String)
            End If
        End Function
        Public Shared Function GetIntegerValue(ByVal Item As Object, ByVal NULLValue As Integer) As Integer
            If IsDBNull(Item) Then
                Return NULLValue
            Else
                Return CType(Item, Integer)
            End If
        End Function
        ''' <summary>
        ''' Used as a general exception handler if a query fails.
        ''' </summary>
        ''' <param name="Ex">Exception to be output</param>
        Public Sub LogException(ByVal Ex As Exception, ByVal CmdText As String)
            Dim odbcEx As OdbcException = TryCast(Ex, OdbcException)
            ' For ODBC failures, each error in the collection is logged with its native code and
            ' SQLState. The SQL text is logged only at DEBUG level, and only when it is given.
            If odbcEx IsNot Nothing Then
                Logger.Log(Logger.LogLevel.ERR, _
                    "ODBC Database Error [TID:{0}]: {1}", System.Threading.Thread.CurrentThread.ManagedThreadId, odbcEx.Errors.Count)

                Dim i As Integer = 0
                For Each odbcErr As OdbcError In odbcEx.Errors

                    Logger.Log(Logger.LogLevel.ERR, _
                               "--- SQLError #{0}: NativeError:{1}, SQLState:{2}, Message:""{3}""", _
                               i, odbcErr.NativeError, odbcErr.SQLState, odbcErr.Message)

                    i += 1
                Next

                If CmdText IsNot Nothing Then
                    Logger.Log(Logger.LogLevel.DEBUG, "--- Failed SQL CMD: {0}", CmdText)
                End If
            Else
                Logger.Log(Logger.LogLevel.ERR, _
                    "Database Error [TID:{0}]: {1}", System.Threading.Thread.CurrentThread.ManagedThreadId, Ex.Message)
            End If
        End Sub
    End Class
End Namespace
