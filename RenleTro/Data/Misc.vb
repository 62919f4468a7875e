' Adjusts the connect timeout in a connection string and copies rows from a query on one
' connection into a table on another, using SQL Server syntax. CopyTable reads the source result's
' schema to build one parameterised INSERT. It then runs that INSERT once per source row inside a
' single destination transaction, returning True only if that transaction commits. Connections
' that are closed are opened, and both connections are closed afterwards.
Imports System.Text.RegularExpressions
Imports RenleTro.Logger

Namespace Data
Public Module Misc

    Public Function SetSqlConnectTimeout(ByVal SqlConnectionString As String, _
                                         ByVal ConnectionTimeout As Integer) As String
        ' The setting carries a leading space, so a timeout of 30 gives " Connect Timeout=30".
        Dim ConnectionTimeoutString As String = " Connect Timeout="
        ConnectionTimeoutString &= ConnectionTimeout
        Try
            ' The setting is used as a regex pattern, so a string holding a different timeout
            ' value does not match and gets a second setting appended.
            If Regex.IsMatch(SqlConnectionString, ConnectionTimeoutString, _
                             RegexOptions.IgnoreCase) Then
                Return SqlConnectionString.Replace( _
                    ConnectionTimeoutString, ConnectionTimeoutString)
            Else
                ' Double quotes are stripped before appending, so "Data Source=x" with 15 becomes
                ' "Data Source=x; Connect Timeout=15".
                Return String.Concat(SqlConnectionString.Replace("""", ""), _
                                     ";", ConnectionTimeoutString)
            End If
        Catch ex As Exception
            ' Any failure, such as a Nothing connection string making Regex.IsMatch throw, returns
            ' the input unchanged.
            Return SqlConnectionString
        End Try
    End Function

    Public Function CopyTable(ByVal Source As IDbConnection, _
                              ByVal Destination As IDbConnection, _
                              ByVal TableName As String) As Boolean
        ' Copies every column of the named table into a table of the same name on the destination.
        Return CopyTable(Source, _
                         String.Concat("select * from ", TableName), _
                         Destination, TableName)
    End Function

    Public Function CopyTable(ByVal Source As IDbConnection, _
                              ByVal SourceSql As String, _
                              ByVal Destination As IDbConnection, _
                              ByVal DstTableName As String) As Boolean
        Dim result As Boolean = False
        Try
            ' Only closed connections are opened, but the Finally block closes both, whatever
            ' their state was on entry.
            If Source.State = ConnectionState.Closed Then Source.Open()
            If Destination.State = ConnectionState.Closed Then Destination.Open()
            Dim SelCmd = Source.CreateCommand
            SelCmd.CommandText = SourceSql
            Dim SelRdr = SelCmd.ExecuteReader
            Dim InsCmd As IDbCommand = Destination.CreateCommand
            Dim ColumnNames As New List(Of String)
            Dim ParamNames As New List(Of String)
            ' The schema table has one row per result column, so the INSERT mirrors the query's
            ' column list and order.
            Dim sch As DataTable = SelRdr.GetSchemaTable
            For Each row As DataRow In sch.Rows
                Dim ColumnName, ParamName As String
                ColumnName = CStr(row.Item("ColumnName"))
                ParamName = String.Concat("@", ColumnName)
                Dim Param As IDbDataParameter = InsCmd.CreateParameter
                ' The parameter name is the bare column name because it is also the key used to
                ' read each row's value from the reader, while the @-prefixed form goes into the
                ' INSERT text.
                Param.ParameterName = ColumnName
                Param.SourceColumn = ParamName
                If row("DataType") Is GetType(Date) Then
                    Param.DbType = DbType.DateTime
                End If
                InsCmd.Parameters.Add(Param)
                ColumnNames.Add(ColumnName)
                ParamNames.Add(ParamName)
            Next
            ' Identity insert is switched on inside the same transaction and connection as the
            ' inserts, so identity values from the source are kept rather than regenerated. A table
            ' with no identity column refuses it, and its rows are copied as they are.
            Dim Tran As IDbTransaction = Destination.BeginTransaction()
            Try
                Dim IdentityInsertCmd As IDbCommand = Destination.CreateCommand
                IdentityInsertCmd.Connection = Destination
                IdentityInsertCmd.Transaction = Tran
                IdentityInsertCmd.CommandText = _
                    String.Format("set identity_insert {0} on", DstTableName)
                Try
                    IdentityInsertCmd.ExecuteNonQuery()
                Catch ex As Exception
                End Try
                ' Table and column names are placed into the SQL text without quoting.
                InsCmd.CommandText = String.Format( _
                    "INSERT INTO {0} ( {1} ) VALUES ( {2} )", _
                    DstTableName, _
                    String.Join(", ", ColumnNames.ToArray), _
                    String.Join(", ", ParamNames.ToArray))
                InsCmd.Connection = Destination
                InsCmd.Transaction = Tran
                While SelRdr.Read
                    Dim ParamValue As Object
                    For Each Param As IDbDataParameter In InsCmd.Parameters
                        ParamValue = SelRdr(Param.ParameterName)
                        If Param.DbType = DbType.DateTime Then
                            If Not IsDBNull(ParamValue) Then
                                Dim value As DateTime = CDate(ParamValue)
                                ' Years before 1753 fall below SQL Server's datetime range, so a
                                ' value such as DateTime.MinValue is written as NULL instead.
                                If value.Year < 1753 Then ParamValue = DBNull.Value
                            End If
                        End If
                        Param.Value = ParamValue
                    Next
                    ' The source reader stays open while each insert runs on the destination
                    ' connection.
                    InsCmd.ExecuteNonQuery()
                End While
                Tran.Commit()
                result = True
            Catch ex As Exception
                ' Any failed insert rolls back every row copied so far, and the function then
                ' returns False.
                Log(LogLevel.Err, "{0}", ex)
                Try
                    Tran.Rollback()
                Catch exRollBack As Exception
                    Log(LogLevel.Err, "{0}", exRollBack)
                End Try
            End Try
        Catch ex As Exception
            Log(LogLevel.Err, "{0}", ex)
        Finally
            Destination.Close()
            Source.Close()
        End Try
        Return result
    End Function

End Module
End Namespace
