' Loads CALVENEX item data from a database connection into record objects. One method looks up a
' single painted item using two string parameters, and three methods read master item rows, each
' with its own query. Each loader opens the connection only if it finds it closed, and its Finally
' block closes it only in that case, so a caller that passes an open connection keeps it open
' across several calls. Results come back through ByRef arguments, and the Boolean return reports
' success. Exceptions are logged and turned into a False return rather than rethrown.
Imports RenleTro
Imports RenleTro.CabineTRACK

Namespace Rfid.Records
Partial Friend NotInheritable Class DatabaseAccess

#Region " SQL Queries: Select "


#Region " CALVENEX Item Select "

    ''' <summary>
    ''' Returns True only when the query yields a row. Only the first row is mapped, and any further
    ''' rows are ignored. On no match or on an error, item stays Nothing and the result is False, so
    ''' the two cases differ only by the log entry.
    ''' </summary>
    Private Function LoadPaintedItem(ByVal dataContext As IDbConnection, ByVal queryComponent As String, ByVal querySelected As String, ByRef item As CALVENEX.PaintedItemRecord) As Boolean
        item = Nothing

        ' The format constant is filled with the placeholder names, not the values. The real
        ' values are attached below as command parameters, so they never become part of the SQL
        ' text.
        Dim query As String = String.Format(See.Database.Query.CALVENEX.SELECT_PAINTED_ITEM_QUERY_FORMAT, "@queryComponent", "@querySelected")
        Dim closeConnection As Boolean = False

        Dim reader As IDataReader = Nothing
        Try
            ' closeConnection records that this method opened the connection. Finally then closes
            ' only connections opened here and leaves a caller's open connection untouched.
            If dataContext.State = ConnectionState.Closed Then
                dataContext.Open()
                closeConnection = True
            End If

            Dim comm As IDbCommand = dataContext.CreateCommand
            comm.CommandText = query
            AddStringParameter(comm, "@queryComponent", queryComponent)
            AddStringParameter(comm, "@querySelected", querySelected)
            reader = comm.ExecuteReader
            If reader.Read Then
                item = New CALVENEX.PaintedItemRecord
                With item
                    ' Each column is passed through ReadString with "" as its fallback argument. A
                    ' column name the query does not return makes the lookup fail, which the Catch
                    ' logs.
                    .ComponentItemBase = ReadString(reader(See.Database.Field.CALVENEX.PAINTED_ITEM.COMPONENT_ITEM_BASE), "", True)
                    .ComponentItemDescription = ReadString(reader(See.Database.Field.CALVENEX.PAINTED_ITEM.COMPONENT_ITEM_DESCRIPTION), "", True)
                    .ParentItemColor = ReadString(reader(See.Database.Field.CALVENEX.PAINTED_ITEM.PARENT_ITEM_COLOR), "", True)
                    .ParentItemBase = ReadString(reader(See.Database.Field.CALVENEX.PAINTED_ITEM.PARENT_ITEM_BASE), "", True)
                    .ParentItemDescription = ReadString(reader(See.Database.Field.CALVENEX.PAINTED_ITEM.PARENT_ITEM_DESCRIPTION), "", True)
                End With

                ' Returning inside Try still runs Finally, so the reader and any connection opened
                ' here are closed before the caller sees True.
                Return True
            End If

        Catch ex As Exception

            ' The exception is logged and suppressed, so control falls through to Return False.
            Logger.Write(Logger.LogLevel.Error, "Managers Failed to Execute Get Item Query, Query Istruction {0}", ex)

        Finally
            If reader IsNot Nothing Then reader.Close()
            If closeConnection Then
                dataContext.Close()
            End If
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Adds a named string parameter to the command. A Nothing value is sent as DBNull.Value, so it
    ''' reaches the database as NULL. An empty string is not Nothing and is sent as an empty string.
    ''' </summary>
    Private Shared Sub AddStringParameter(ByVal comm As IDbCommand, ByVal name As String, ByVal value As String)
        Dim param As IDbDataParameter = comm.CreateParameter()
        param.ParameterName = name
        param.DbType = DbType.String
        If value Is Nothing Then
            param.Value = DBNull.Value
        Else
            param.Value = value
        End If
        comm.Parameters.Add(param)
    End Sub

#End Region

#Region " CALVENEX Master Item Get "

    ''' <summary>
    ''' outItems is replaced with a new empty list before any work, so the caller never gets Nothing
    ''' back. If an exception hits on the fourth row, the list keeps the three records already added
    ''' while the method returns False.
    ''' </summary>
    Private Function LoadMasterItemsSet1(ByVal dataContext As IDbConnection, ByRef outItems As List(Of CALVENEX.MasterItemRecord)) As Boolean
        outItems = New List(Of CALVENEX.MasterItemRecord)

        Dim query As String = See.Database.Query.CALVENEX.SELECT_MASTER_ITEM_LOCATION_QUERY
        Dim closeConnection As Boolean = False

        Dim reader As IDataReader = Nothing
        Try
            If dataContext.State = ConnectionState.Closed Then
                dataContext.Open()
                closeConnection = True
            End If

            Dim comm As IDbCommand = dataContext.CreateCommand
            comm.CommandText = query
            reader = comm.ExecuteReader
            ' Each row becomes one record. A query returning zero rows leaves the list empty and
            ' still returns True.
            While reader.Read
                Dim rcd As New CALVENEX.MasterItemRecord
                With rcd
                    .TYPE = ReadString(reader(See.Database.Field.CALVENEX.MASTER_ITEM.TYPE), "", True)
                    .LocationID = ReadString(reader(See.Database.Field.CALVENEX.MASTER_ITEM.LOCATION_ID), "", True)
                    .Code = ReadString(reader(See.Database.Field.CALVENEX.MASTER_ITEM.CODE), "", True)
                    .CodeData = ReadString(reader(See.Database.Field.CALVENEX.MASTER_ITEM.CODE_DATA), "", True)
                    .CodeData2 = ReadString(reader(See.Database.Field.CALVENEX.MASTER_ITEM.CODE_DATA_2), "", True)
                End With
                outItems.Add(rcd)
            End While

            Return True

        Catch ex As Exception

            Logger.Write(Logger.LogLevel.Error, "Managers Failed to Execute Get Master Item Location Query, Query Istruction {0}", ex)

        Finally
            ' The reader is closed first, then the connection, and only if this method opened it.
            If reader IsNot Nothing Then reader.Close()

            If closeConnection Then
                dataContext.Close()
            End If

        End Try

        Return False
    End Function

#End Region

#Region " CALVENEX Master Item Get Per Item "

    ''' <summary>
    ''' Follows the same flow as LoadMasterItemsSet1 and differs only in the query constant and the
    ''' log text. Its query must return the same five MASTER_ITEM column names, or the column lookup
    ''' fails and the call returns False.
    ''' </summary>
    Private Function LoadMasterItemsSet2(ByVal dataContext As IDbConnection, ByRef outItems As List(Of CALVENEX.MasterItemRecord)) As Boolean
        outItems = New List(Of CALVENEX.MasterItemRecord)

        Dim query As String = See.Database.Query.CALVENEX.SELECT_MASTER_ITEM_QUERY
        Dim closeConnection As Boolean = False

        Dim reader As IDataReader = Nothing
        Try
            If dataContext.State = ConnectionState.Closed Then
                dataContext.Open()
                closeConnection = True
            End If

            Dim comm As IDbCommand = dataContext.CreateCommand
            comm.CommandText = query
            reader = comm.ExecuteReader
            While reader.Read
                Dim rcd As New CALVENEX.MasterItemRecord
                With rcd
                    .TYPE = ReadString(reader(See.Database.Field.CALVENEX.MASTER_ITEM.TYPE), "", True)
                    .LocationID = ReadString(reader(See.Database.Field.CALVENEX.MASTER_ITEM.LOCATION_ID), "", True)
                    .Code = ReadString(reader(See.Database.Field.CALVENEX.MASTER_ITEM.CODE), "", True)
                    .CodeData = ReadString(reader(See.Database.Field.CALVENEX.MASTER_ITEM.CODE_DATA), "", True)
                    .CodeData2 = ReadString(reader(See.Database.Field.CALVENEX.MASTER_ITEM.CODE_DATA_2), "", True)
                End With
                outItems.Add(rcd)
            End While

            Return True

        Catch ex As Exception

            Logger.Write(Logger.LogLevel.Error, "Managers Failed to Execute Get Master Item Per Location Query, Query Istruction {0}", ex)

        Finally
            If reader IsNot Nothing Then reader.Close()
            If closeConnection Then
                dataContext.Close()
            End If
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Third variant of the same loader with the component query. The partial-list-on-error and
    ''' empty-list-on-no-rows behaviour is the same as in the other two.
    ''' </summary>
    Private Function LoadMasterItemsSet3(ByVal dataContext As IDbConnection, ByRef outItems As List(Of CALVENEX.MasterItemRecord)) As Boolean
        outItems = New List(Of CALVENEX.MasterItemRecord)

        Dim query As String = See.Database.Query.CALVENEX.SELECT_MASTER_ITEM_COMPONENT_QUERY
        Dim closeConnection As Boolean = False

        Dim reader As IDataReader = Nothing
        Try
            If dataContext.State = ConnectionState.Closed Then
                dataContext.Open()
                closeConnection = True
            End If

            Dim comm As IDbCommand = dataContext.CreateCommand
            comm.CommandText = query
            reader = comm.ExecuteReader
            While reader.Read
                Dim rcd As New CALVENEX.MasterItemRecord
                With rcd
                    .TYPE = ReadString(reader(See.Database.Field.CALVENEX.MASTER_ITEM.TYPE), "", True)
                    .LocationID = ReadString(reader(See.Database.Field.CALVENEX.MASTER_ITEM.LOCATION_ID), "", True)
                    .Code = ReadString(reader(See.Database.Field.CALVENEX.MASTER_ITEM.CODE), "", True)
                    .CodeData = ReadString(reader(See.Database.Field.CALVENEX.MASTER_ITEM.CODE_DATA), "", True)
                    .CodeData2 = ReadString(reader(See.Database.Field.CALVENEX.MASTER_ITEM.CODE_DATA_2), "", True)
                End With
                outItems.Add(rcd)
            End While

            Return True

        Catch ex As Exception

            ' The log text is the only thing that tells this failure apart from the other two
            ' master item loaders.
            Logger.Write(Logger.LogLevel.Error, "Managers Failed to Execute Get Master Item Per Component Item Query, Query Istruction {0}", ex)

        Finally
            If reader IsNot Nothing Then reader.Close()
            If closeConnection Then
                dataContext.Close()
            End If
        End Try

        Return False
    End Function

#End Region

#End Region

End Class
End Namespace
