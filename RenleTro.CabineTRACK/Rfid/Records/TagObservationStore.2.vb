' Wraps a SQL Server Compact database that holds tag observations as rows of TagObservationLog,
' with optional child rows in TagObservationLogDetail linked by IdentKey. CreateDatabase builds
' the file and runs every create command from the enclosing class's mSqlCommandList, while
' SyncSchema compares that list with the table names read by LoadTagIds and creates only the
' tables that are missing. InsertObservation writes the master row and then its sub-codes under
' the new identity. TryReadObservation reads back the row with the earliest Timestamp together
' with its details, and DeleteObservation removes both by key. Most methods log exceptions and
' return False instead of throwing, and all queries except CreateDatabase's use the GetDataReader
' and RunExecuteNonQuery helpers of the SqlCeConnectionManager base, which the enclosing class
' connects in Open before use.
Option Explicit On

Imports System.Data.SqlServerCe
Imports System.IO

Imports RenleTro
Imports RenleTro.CabineTRACK
Imports RenleTro.CabineTRACK.CALVENEX
Imports RenleTro.Data
Imports RenleTro.RFID.EPCglobal.TDS

Namespace Rfid.Records
Partial Class TagObservationStore

    ''' <summary>
    ''' Adds the table-specific SQL to SqlCeConnectionManager and reads the shared mSqlCommandList
    ''' of the enclosing class for table names and create statements, so that list must already be
    ''' filled (the enclosing constructor does this) before SyncSchema or CreateDatabase run.
    ''' </summary>
    Private NotInheritable Class SqlCeTagStore
        Inherits SqlCeConnectionManager


        Public Sub New()

            MyBase.New()

        End Sub

        ''' <summary>
        ''' Reports only whether the database file exists on disk and opens nothing; Open uses it to
        ''' decide whether CreateDatabase must run first.
        ''' </summary>
        Public Function TableExists( _
            ByVal databaseFileName As String) As Boolean

            Return File.Exists(databaseFileName)

        End Function

        ''' <summary>
        ''' Fills tables with the names of the user tables (table_type 'TABLE') in the connected
        ''' database, sorted by name, for SyncSchema to compare against. On an exception the list
        ''' may be partly filled and the result is False.
        ''' </summary>
        Public Function LoadTagIds(ByRef tables As List(Of String)) As Boolean

            ' Reset first so that a caller never keeps a list from an earlier call when the query
            ' fails.
            tables = Nothing

            Dim ret As Boolean = False

            Try
                tables = New List(Of String)

                Dim reader As IDataReader = GetDataReader( _
                    "SELECT table_name " +
                     "FROM information_schema.tables " +
                     "WHERE table_type='TABLE' " +
                     "ORDER BY table_name" _
                 )

                Do While reader.Read
                    tables.Add( _
                        TypeCast.GetString(reader("table_name"), "", True) _
                    )
                Loop
                CloseDataReader(reader)
                ret = True

            Catch ex As Exception
                Logger.Log( _
                    Logger.LogLevel.Error, _
                    "Load-TagObservationStore: GetTableList failed ({0})", _
                    ex _
                )

            End Try

            Return ret

        End Function

        ''' <summary>
        ''' Fills columns with the column names of tableName in their declared order
        ''' (ordinal_position); for a table that does not exist the query returns no rows, so the
        ''' result is True with an empty list.
        ''' </summary>
        Public Function LoadValuesByColumn( _
            ByVal tableName As String, _
            ByRef columns As List(Of String) _
          ) As Boolean

            columns = Nothing

            Dim ret As Boolean = False

            Try
                columns = New List(Of String)

                ' The table name is built into the SQL text rather than bound as a parameter, so
                ' it goes through EscapeSqlValue with a limit of 128 before being placed inside
                ' the quoted literal.
                Dim reader As IDataReader = GetDataReader( _
                    String.Format( _
                        "SELECT column_name " +
                         "FROM information_schema.columns " +
                         "WHERE table_name='{0}' " +
                         "ORDER BY ordinal_position", _
                        EscapeSqlValue(tableName, 128, True) _
                    ) _
                )

                Do While reader.Read
                    columns.Add( _
                        TypeCast.GetString(reader("column_name"), "", True) _
                    )
                Loop
                CloseDataReader(reader)
                ret = True

            Catch ex As Exception
                Logger.Log( _
                    Logger.LogLevel.Error, _
                    "Load-TagObservationStore: GetColumnList failed ({0})", _
                    ex _
                )

            End Try

            Return ret

        End Function

        ''' <summary>
        ''' Creates each table in mSqlCommandList whose name is absent from the database and leaves
        ''' existing tables as they are, so it adds tables but never alters columns. It returns
        ''' False when not connected, when the table list cannot be read, or when any creation
        ''' fails; the remaining tables are still attempted after a failure.
        ''' </summary>
        Public Function SyncSchema() As Boolean

            Dim ret As Boolean = True

            Dim tables As List(Of String) = Nothing

            If Not IsConnected Then

                Return False

            End If

            If LoadTagIds(tables) Then

                For Each pair As KeyValuePair(Of String, String) _
                  In mSqlCommandList

                    ' List.Contains is an exact, case-sensitive match, so the keys of
                    ' mSqlCommandList must be spelled exactly as information_schema reports the
                    ' table names.
                    If Not tables.Contains(pair.Key) Then

                        Logger.Log( _
                            Logger.LogLevel.Info, _
                            "SyncSchema: Table missing ({0})", _
                            pair.Key _
                        )

                        Try
                            Dim rowsAffected As Integer = RunExecuteNonQuery(pair.Value)

                            Logger.Log( _
                                Logger.LogLevel.Info, _
                                "SyncSchema: Table created ({0})", _
                                pair.Key _
                            )

                        Catch ex As Exception
                            Logger.Log( _
                                Logger.LogLevel.Error, _
                                "SyncSchema: Table creation failed ({0})", _
                                ex _
                            )

                            ret = False

                        End Try

                    End If

                Next

            Else

                ret = False

            End If

            Return ret

        End Function

        ''' <summary>
        ''' Creates the database named in the connection string's Data Source and then opens a
        ''' separate connection of its own to run CreateTables, closing it again before returning.
        ''' An exception from the folder, engine or connection steps is logged and gives False.
        ''' </summary>
        Public Function CreateDatabase( _
            ByVal databaseFileName As String, _
            ByVal connectionString As String _
          ) As Boolean

            Dim ret As Boolean = False

            Try
                Dim cn As SqlCeConnection
                Dim engine As SqlCeEngine

                ' Path.GetDirectoryName gives the folder part, e.g. C:\Data for
                ' C:\Data\TagObservationStoreCALVENEX.sdf, which is created if missing before the
                ' engine writes the file.
                Dim folder As String = Path.GetDirectoryName(databaseFileName)

                If Not Directory.Exists(folder) Then

                    Directory.CreateDirectory(folder)

                End If

                engine = New SqlCeEngine(connectionString)
                engine.CreateDatabase()

                ' A plain SqlCeConnection is used here rather than the base manager's connection,
                ' because Open only connects that one after this method returns.
                cn = New SqlCeConnection(connectionString)
                cn.Open()

                Dim created As Boolean = CreateTables(cn)

                cn.Close()

                ret = True

            Catch ex As Exception
                Logger.Log( _
                    Logger.LogLevel.Error, _
                    "CreateDatabase failed: ({0})", _
                    ex _
                )

                ret = False

            End Try

            Return ret

        End Function

        ''' <summary>
        ''' Runs every create statement in mSqlCommandList on the given open connection in key
        ''' order, so TagObservationLog comes before TagObservationLogDetail because the SortedList
        ''' orders by name. Each statement has its own Try, so one failed CREATE is logged and the
        ''' rest still run; the result is True unless the loop itself throws.
        ''' </summary>
        Private Function CreateTables( _
            ByVal cn As SqlCeConnection _
          ) As Boolean

            Dim ret As Boolean = False

            Try
                For Each sqlCommand As String _
                  In mSqlCommandList.Values

                    Try
                        Dim cmd As SqlCeCommand = cn.CreateCommand()

                        cmd.CommandText = sqlCommand

                        Dim rowsAffected As Integer = cmd.ExecuteNonQuery()

                    Catch ex As Exception
                        Logger.Log( _
                            Logger.LogLevel.Error, _
                            "CreateTable failed: ({0})", _
                            ex _
                        )

                    End Try

                Next

                ret = True

            Catch ex As Exception
                Logger.Log( _
                    Logger.LogLevel.Error, _
                    "CreateTable failed: ({0})", _
                    ex _
                )

                ret = False

            End Try

            Return ret

        End Function

        ''' <summary>
        ''' Counts master rows only, so one observation stored with three sub-codes counts as 1.
        ''' </summary>
        Public Function CountRows() As Integer
            Return MyBase.GetSingleValueInt32( _
                "SELECT COUNT(*) FROM TagObservationLog" _
            )
        End Function

        ' Add tag observation
        Public Function InsertObservation( _
            ByVal c As TagObservation _
          ) As Boolean

            ' The length arguments (60, 20, 25, 10, 50, 10) match the nvarchar sizes in
            ' CreateTableCommand1, so a column size change must be made in both places; ReaderId
            ' and Antenna go in unquoted through CStr as plain integers.
            Dim ret As Boolean = False

            Try
                Dim s As String = String.Format( _
                    "INSERT INTO TagObservationLog (Timestamp," +
                            "TagId,StationName,ReaderId,Antenna,ObsType,Location," +
                            "UserId,LocationCode,DefectCode,Comment,GroupId," +
                            "ProviderBasedScrap) " +
                        "VALUES ({0},{1},{2},{3},{4},{5},{6}," +
                            "{7},{8},{9},{10},{11},{12})", _
                    GetFieldValueDateTime(c.Timestamp, "Built-in", True), _
                    GetFieldValueString(c.IdentityAsString, 60, True), _
                    GetFieldValueString(c.StationName, 20, True), _
                    CStr(c.ReaderId), _
                    CStr(c.Antenna), _
                    GetFieldValueChar(c.ObsTypeAsChar, True), _
                    GetFieldValueString(c.Location, 20, True), _
                    GetFieldValueString(c.UserId, 25, True), _
                    GetFieldValueString(c.LocationCode, 10, True), _
                    GetFieldValueString(c.DefectCode, 10, True), _
                    GetFieldValueString(c.Comment, 50, True), _
                    GetFieldValueString(c.GroupId, 10, True), _
                    GetFieldValueBoolean(c.ProviderBasedScrap) _
                )

                ' Exactly one affected row counts as success, and only then are detail rows
                ' written.
                ret = (RunExecuteNonQuery(s) = 1)

                ' When SubCodes is Nothing or empty, only the master row is written and the result
                ' is that of the master insert.
                If Not c.SubCodes Is Nothing Then

                    If c.SubCodes.Count <> 0 Then

                        If ret Then ' Handle the CALVENEXCodeFlag list, if included

                            ' The identity of the master row just inserted becomes the IdentKey of
                            ' each detail row; a zero is treated as failure and no details are
                            ' written, while the master row stays in the table.
                            Dim identKey As Integer = GetLastIdentity()

                            ret = (identKey <> 0)

                            If ret Then

                                For Each cf As TagObservation.CALVENEXCodeFlag _
                                  In c.SubCodes

                                    s = String.Format( _
                                        "INSERT INTO TagObservationLogDetail (IdentKey," +
                                                "Code1,Code2,Flag1) " +
                                            "VALUES ({0},{1},{2},{3})", _
                                        CStr(identKey), _
                                        GetFieldValueString(cf.Code1, 10, True), _
                                        GetFieldValueString(cf.Code2, 10, True), _
                                        GetFieldValueBoolean(cf.Flag1) _
                                    )

                                    ' ret is reassigned for each detail row, so with several
                                    ' sub-codes the returned value follows the last insert; for
                                    ' codes A, B and C where only B affects no row, the result is
                                    ' True.
                                    ret = (RunExecuteNonQuery(s) = 1)

                                Next

                            End If

                        End If

                    End If

                End If

            Catch ex As Exception
                ' Only the exception message is logged here, whereas the other handlers pass the
                ' exception itself.
                Logger.Log( _
                    Logger.LogLevel.Error, _
                    "AddObservation: Failed to add Tag observation ({0})", _
                    ex.Message _
                )

                ret = False

            End Try

            Return ret

        End Function

        ' Add tag observation
        Public Function InsertActivity( _
            ByVal a As TagActivity) As Boolean

            ' The activity is converted with TagObservation.FromTagActivity and then stored
            ' exactly like a direct observation.
            Dim c As TagObservation = _
                TagObservation.FromTagActivity(a)

            Return InsertObservation(c)

        End Function

        ' Get earliest tag observation
        Public Function TryReadObservation( _
            ByRef identKey As Integer, _
            ByRef c As TagObservation) As Boolean

            ' Reads the row with the earliest Timestamp, the first row of the ordered query, and
            ' then its detail rows. Nothing is removed, so repeated calls return the same row
            ' until DeleteObservation is called with the returned identKey. An empty table gives
            ' False and leaves identKey and c unchanged.
            Dim ret As Boolean = False

            Try
                Dim r As SqlCeDataReader = _
                    GetDataReader( _
                        "SELECT * FROM TagObservationLog " +
                        "ORDER BY TagObservationLog.Timestamp" _
                    )

                If Not r Is Nothing Then

                    Try
                        If r.Read Then

                            identKey = CInt(r("IdentKey"))

                            c = New TagObservation()

                            ' Null columns fall back to defaults: DateTime.MinValue for Timestamp,
                            ' an empty string for StationName, -1 for ReaderId and Antenna, False
                            ' for ProviderBasedScrap and Nothing for the other strings.
                            c.Timestamp = TypeCast.GetDateTime( _
                                r("Timestamp"), _
                                DateTime.MinValue _
                            )

                            Dim t As String = TypeCast.GetString( _
                                r("TagId"), _
                                Nothing _
                            )

                            ' TagId is not assigned as text; the stored string is passed to
                            ' EPCEncoding.Decode together with c.Encoding.
                            EPCEncoding.Decode(t, c.Encoding)

                            c.StationName = TypeCast.GetString( _
                                r("StationName"), _
                                "" _
                            )

                            c.ReaderId = TypeCast.GetInt32( _
                                r("ReaderId"), _
                                -1 _
                            )

                            c.Antenna = TypeCast.GetInt32( _
                                r("Antenna"), _
                                -1 _
                            )

                            ' ObsType is converted with CStr without a fallback, relying on the
                            ' NOT NULL constraint on that column.
                            c.SetObsType( _
                                CStr(r("ObsType")) _
                            )

                            c.Location = TypeCast.GetString( _
                                r("Location"), _
                                Nothing _
                            )

                            c.UserId = TypeCast.GetString( _
                                r("UserId"), _
                                Nothing _
                            )

                            c.LocationCode = TypeCast.GetString( _
                                r("LocationCode"), _
                                Nothing _
                            )

                            c.DefectCode = TypeCast.GetString( _
                                r("DefectCode"), _
                                Nothing _
                            )

                            c.Comment = TypeCast.GetString( _
                                r("Comment"), _
                                Nothing _
                            )

                            c.GroupId = TypeCast.GetString( _
                                r("GroupId"), _
                                Nothing _
                            )

                            c.ProviderBasedScrap = TypeCast.GetBoolean( _
                                r("ProviderBasedScrap"), _
                                False _
                            )

                            ret = True

                        End If

                    Catch ex As Exception

                        Logger.Log( _
                            Logger.LogLevel.Error, _
                            "GetFirstObservation: Failed to obtain earliest Tag observation ({0})", _
                            ex _
                        )

                        ret = False

                    Finally

                        ' The first reader is closed in Finally before the detail query opens a
                        ' second reader on the same connection.
                        CloseDataReader(r)

                    End Try

                    ' Details are read only after a master row was read; a failure in this block
                    ' makes the whole call return False even though identKey and c have already
                    ' been filled.
                    If ret Then

                        Try
                            Dim q As String = String.Format( _
                                "SELECT * FROM TagObservationLogDetail " +
                                    "WHERE IdentKey = {0}", _
                                identKey _
                            )

                            r = MyBase.GetDataReader(q)

                            ' SubCodes is replaced with a new list, so an observation with no
                            ' detail rows comes back with an empty list rather than Nothing.
                            c.SubCodes = New List(Of TagObservation.CALVENEXCodeFlag)()

                            Do While r.Read

                                Dim s As New TagObservation.CALVENEXCodeFlag()

                                s.Code1 = TypeCast.GetString( _
                                    r("Code1"), _
                                    Nothing _
                                )

                                s.Code2 = TypeCast.GetString( _
                                    r("Code2"), _
                                    Nothing _
                                )

                                s.Flag1 = TypeCast.GetBoolean( _
                                    r("Flag1"), _
                                    False _
                                )

                                c.SubCodes.Add(s)

                            Loop

                        Catch ex As Exception

                            Logger.Log( _
                                Logger.LogLevel.Error, _
                                "GetFirstObservation: Failed to obtain earliest Tag observation detail ({0})", _
                                ex _
                            )

                            ret = False

                        Finally

                            CloseDataReader(r)

                        End Try

                    End If

                End If

            Catch ex As Exception

                Logger.Log( _
                    Logger.LogLevel.Error, _
                    "GetFirstObservation: Failed to obtain earliest Tag observation ({0})", _
                    ex _
                )

            End Try

            Return ret

        End Function

        ' Remove observation
        Public Function DeleteObservation( _
            ByVal identKey As Integer _
          ) As Boolean

            ' The result depends only on the master delete affecting exactly one row, so a key
            ' that matches nothing gives False. The detail delete runs regardless and may remove
            ' any number of rows without changing the result unless it throws.
            Dim ret As Boolean = False

            Try
                Dim s As String = String.Format( _
                    "DELETE FROM TagObservationLog " +
                        "WHERE IdentKey = {0}", _
                    CStr(identKey) _
                )

                ret = (RunExecuteNonQuery(s) = 1)

                s = String.Format( _
                    "DELETE FROM TagObservationLogDetail " +
                        "WHERE IdentKey = {0}", _
                    CStr(identKey) _
                )

                Dim rowsAffected As Integer = RunExecuteNonQuery(s)

            Catch ex As Exception
                Logger.Log( _
                    Logger.LogLevel.Error, _
                    "RemoveObservation: Failed to remove observation ({0})", _
                    ex _
                )

                ret = False

            End Try

            Return ret

        End Function

    End Class

End Class
End Namespace
