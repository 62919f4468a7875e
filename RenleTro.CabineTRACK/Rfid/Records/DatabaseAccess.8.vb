Imports System.Data.SqlServerCe
Imports System.IO
Imports RenleTro.CabineTRACK.CALVENEX
Imports RenleTro.Logger
Namespace Rfid.Records
Partial Friend NotInheritable Class DatabaseAccess

#Region " Get Records "
    ''' <summary>
    ''' Get a list of Master Location Records From the Database
    ''' </summary>
    ''' <param name="cn">Open DB Connection</param>
    ''' <param name="records">List of records fetched from DB</param>
    ''' <returns>True if successfully fetched data</returns>
    Private Function TryLoadMasterItems(ByVal cn As IDbConnection, _
                             ByRef records As List(Of MasterItemRecord)) As Boolean

        ' Replaced before any work, so old rows never come back. If a failure happens partway
        ' through the read, it still holds the rows read so far while False is returned.
        records = New List(Of MasterItemRecord)

        Dim cmdText As String = My.Resources.RFID_Data_Master_Get
        ' Only a connection opened here is closed again. A connection the caller passed in already
        ' open stays open for its next use.
        Dim closeAfterFetch As Boolean = False
        Dim reader As IDataReader = Nothing
        Try
            ' open the specified database provider
            If cn.State = ConnectionState.Closed Then
                ' open the connection
                OpenConnection(cn)

                ' set the variable for closing after table has been updated
                ' so the connection isn't left open
                closeAfterFetch = True
            End If

            Dim command As IDbCommand = GetCommand(cn)
            ' set the command text
            SetCommandText(command, cmdText)

            reader = ExecuteReader(command)

            Do While reader.Read()
                Dim record As New MasterItemRecord()

                With record
                    .TYPE = GetString(GetValue(reader, My.Resources.RFID_Data_Master_TYPE))
                    .LocationID = GetString(GetValue(reader, My.Resources.RFID_Data_Master_LocationID))
                    .Code = GetString(GetValue(reader, My.Resources.RFID_Data_Master_Code))
                    .CodeData = GetString(GetValue(reader, My.Resources.RFID_Data_Master_CodeData))
                    .CodeData2 = GetString(GetValue(reader, My.Resources.RFID_Data_Master_CodeData2))
                End With

                records.Add(record)
            Loop

            ' set the value for success of data import
            Return True

        Catch ex As Exception
            Log(LogLevel.Error, "RFIDMastListFetch: {0}", ex)
        Finally
            If reader IsNot Nothing Then reader.Close()
            ' see if the current database connection need to be closed
            If closeAfterFetch Then CloseConnection(cn)
        End Try

        ' data was not successfully imported
        Return False

    End Function
    Public Function TryGetTableNames(ByVal cn As IDbConnection, ByRef records As List(Of String)) As Boolean
        ' Stays Nothing if opening the connection fails, so callers must check the result before
        ' touching the list.
        records = Nothing
        Dim closeAfterFetch As Boolean = False
        Dim reader As IDataReader = Nothing
        Try
            ' open the specified database provider
            If cn.State = ConnectionState.Closed Then
                ' open the connection
                OpenConnection(cn)

                ' set the variable for closing after table has been updated
                ' so the connection isn't left open
                closeAfterFetch = True
            End If

            records = New List(Of String)

            Dim command As IDbCommand = GetCommand(cn)
            ' set the command text
            SetCommandText(command, My.Resources.RFID_Data_Get_ItemIDs)

            reader = ExecuteReader(command)

            Do While reader.Read()
                ' One entry per row, taken from the column named by the ItemBase field resource.
                records.Add(GetString(GetValue(reader, My.Resources.RFID_Data_Base_ItemBase_Field_Name)))
            Loop

            Return True

        Catch ex As Exception
            Log(LogLevel.Error, "RFIDItemIDGet: {0}", ex)
        Finally
            If reader IsNot Nothing Then reader.Close()
            ' see if the current database connection need to be closed
            If closeAfterFetch Then CloseConnection(cn)
        End Try

        Return False
    End Function
    Public Function TryGetColumnNames(ByVal cn As IDbConnection, ByVal pid As String, ByRef records As List(Of String)) As Boolean
        records = Nothing
        Dim closeAfterFetch As Boolean = False
        Dim reader As IDataReader = Nothing
        Try
            ' open the specified database provider
            If cn.State = ConnectionState.Closed Then
                ' open the connection
                OpenConnection(cn)

                ' set the variable for closing after table has been updated
                ' so the connection isn't left open
                closeAfterFetch = True
            End If

            records = New List(Of String)

            Dim command As IDbCommand = GetCommand(cn)
            ' set the command text
            SetCommandText(command, My.Resources.RFID_Data_Components_Get_By_ProductGroup)

            ' Only the product group is set, so the query is filtered by pid alone.
            Dim filter As New RFIDComponentItemSearchFilter With {
                .ProductGroup = pid
            }

            AddFilterParameters(command, filter)

            reader = ExecuteReader(command)

            Do While reader.Read()
                records.Add(GetString(GetValue(reader, My.Resources.RFID_Data_Base_ItemBase_Field_Name)))
            Loop

            Return True

        Catch ex As Exception
            Log(LogLevel.Error, "RFIDItemIDGet: {0}", ex)
        Finally
            If reader IsNot Nothing Then reader.Close()
            ' see if the current database connection need to be closed
            If closeAfterFetch Then CloseConnection(cn)
        End Try

        ' data was not successfully imported
        Return False

    End Function
#End Region

#Region " Schema "
    ''' <summary>
    ''' Runs the schema script of every table that is missing from the local database
    ''' </summary>
    Private Function EnsureSchema() As Boolean
        _isBusy = True
        Dim connection As SqlCeConnection
        Dim tableNames As List(Of String) = Nothing
        Dim result As Boolean = False
        connection = New SqlCeConnection(_sqlCeConnectionString)
        connection.Open()

        ' When the names cannot be read, no script runs, because a missing table cannot be told
        ' apart from an existing one, and the check fails.
        If TryGetTableNames(connection, tableNames) Then
            result = True
            For Each script As KeyValuePair(Of String, String) In _schemaScripts
                ' Exact, case-sensitive match between the name read back and the value stored with
                ' the script.
                If Not tableNames.Contains(script.Value) Then
                    Log(LogLevel.Warning, "EnsureSchema: missing table {0}", script.Value)
                    ' A failing script is logged and the loop goes on, so one bad script does not
                    ' stop the remaining tables from being created.
                    Try
                        Dim command As SqlCeCommand = connection.CreateCommand()
                        command.CommandText = script.Key
                        command.ExecuteNonQuery()
                        Log(LogLevel.Info, "EnsureSchema: created table {0}", script.Value)
                    Catch ex As Exception
                        Log(LogLevel.Error, "EnsureSchema: {0}", ex)
                        _isBusy = False
                        result = False
                    End Try
                End If
            Next
        End If

        connection.Close()
        _isBusy = False
        Return result
    End Function

    ''' <summary>
    ''' Creates a new local database and applies the schema scripts to it
    ''' </summary>
    Private Function TryCreateDatabase(ByVal databasePath As String, ByVal connectionString As String) As Boolean
        Try
            Dim connection As SqlCeConnection
            Dim engine As SqlCeEngine
            Dim folder As String = Path.GetDirectoryName(databasePath)
            ' The folder is made first so the engine has somewhere to write the new file.
            If Not Directory.Exists(folder) Then
                Directory.CreateDirectory(folder)
            End If

            ' Only the folder comes from databasePath, so connectionString must point at that same
            ' file. CreateDatabase throws if the file already exists, which ends here with False.
            engine = New SqlCeEngine(connectionString)
            engine.CreateDatabase()

            connection = New SqlCeConnection(connectionString)
            connection.Open()
            ' Every script is run without checking for existing tables, since the file was just
            ' created empty.
            ApplySchemaScripts(connection)
            connection.Close()

            _isBusy = False
            Return True
        Catch ex As Exception
            Log(LogLevel.Error, "TryCreateDatabase: {0}", ex)
        End Try

        Return False
    End Function

    Private Function ApplySchemaScripts(ByVal cn As SqlCeConnection) As Boolean
        Try
            For Each script As String In _schemaScripts.Keys
                ' Each script has its own handler, so True is returned even if some or all scripts
                ' failed. The outer handler only catches errors in walking the list itself.
                Try
                    Dim command As SqlCeCommand = cn.CreateCommand()
                    command.CommandText = script
                    command.ExecuteNonQuery()
                Catch ex As Exception
                    Log(LogLevel.Error, "ApplySchemaScripts: {0}", ex)
                End Try
            Next

            Return True
        Catch ex As Exception
            Log(LogLevel.Error, "ApplySchemaScripts: {0}", ex)
        End Try

        Return False
    End Function
#End Region
End Class
End Namespace
