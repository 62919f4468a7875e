Imports System.Data.SqlServerCe
Imports RenleTro
Imports RenleTro.CabineTRACK

Namespace Rfid.Records

    'Stores and retrieves TagActivity objects to/from an SDF file
    Friend NotInheritable Class TagActivityStore

        Private Const DATABASE_FILENAME As String = "TagActivityStore2.sdf"

        Private _dbFullPath As String
        Private _simpleConnString As String
        Private _connMgr As SqlCeStoreConnection

        Private _evtFlowControlTaResume As Threading.ManualResetEvent
        Private _simpleCachedCount As Integer 'Caches the active count so we don't have to query the db repeatedly

        Public Sub New(ByVal dbDirectory As String)
            _connMgr = New SqlCeStoreConnection

            ' Initial event state and count are placeholders until Load assigns CachedCount, which
            ' re-evaluates the event.
            _evtFlowControlTaResume = New Threading.ManualResetEvent(PackedResource.ReadInt(6112) <> 0)
            _simpleCachedCount = PackedResource.ReadInt(6116)

            _dbFullPath = IO.Path.Combine(dbDirectory, PackedStrings.ReadString(26189))
            _simpleConnString = PackedStrings.ReadString(17361) & _dbFullPath & PackedStrings.ReadString(17386)
        End Sub

        Public ReadOnly Property Count() As Integer
            Get
                ' This is the cached value, not a database query, so it only stays exact while
                ' every insert and delete goes through Add and Remove.
                Return CachedCount
            End Get
        End Property

        Public ReadOnly Property IsEmpty() As Boolean
            Get
                Return CachedCount = PackedResource.ReadInt(6068)
            End Get
        End Property

        'Percolates the flow control state change event
        Public ReadOnly Property ReadyHandle() As Threading.WaitHandle
            Get
                ' A ManualResetEvent stays signalled until reset, so every waiter passes for as
                ' long as the count remains below the limit.
                Return _evtFlowControlTaResume
            End Get
        End Property

        Public Sub Load()
            'Create database if required
            If Not _connMgr.Exists(_dbFullPath) Then
                ' The result is ignored, and Open is attempted even if creation failed.
                Dim created = _connMgr.CreateDatabase(_dbFullPath, _simpleConnString)
            End If

            _connMgr.Open(_simpleConnString)

            'Initialily populate tag activity Count
            If _connMgr.IsOpen Then
                ' Assigning through the property also sets the flow control event to match the
                ' stored backlog.
                CachedCount = _connMgr.QueryCount()
            Else
                ' When the connection did not open, the count still falls back to a fixed value so
                ' the event state is set.
                CachedCount = PackedResource.ReadInt(6072)
            End If
        End Sub

        Public Sub Shutdown()
            _connMgr.Close()
        End Sub

        Public Sub Add(ByVal activity As TagActivity)
            If _connMgr.InsertActivity(activity) Then
                CachedCount += PackedResource.ReadInt(6076)
            Else
                Logger.Log(CType(PackedResource.ReadInt(6080), Logger.LogLevel), PackedStrings.ReadString(25906), activity)
                ' A failed insert may leave the cached count out of step with the file, so it is
                ' re-read instead of left unchanged.
                CachedCount = _connMgr.QueryCount() 'exact number of records pending upload
            End If
        End Sub

        Public Function TryRead(ByRef id As Integer, ByRef activity As TagActivity) As Boolean
            ' Reading does not change the count; only Remove lowers it, so a record stays queued
            ' until it is removed by id.
            Return _connMgr.ReadNext(id, activity)
        End Function

        Public Sub Remove(ByVal id As Integer)
            ' The cache is only decremented after a confirmed delete, so a Remove that fails never
            ' lowers it blindly.
            If _connMgr.DeleteActivity(id) Then
                CachedCount -= PackedResource.ReadInt(6092)
            Else
                Logger.Log(CType(PackedResource.ReadInt(6096), Logger.LogLevel), PackedStrings.ReadString(26025), id)
                ' A failed delete leaves the row count uncertain, so the cache is resynced from
                ' the database.
                CachedCount = _connMgr.QueryCount() 'exact number of records pending upload
            End If
        End Sub

        'Flow control, pauses when the high limit is hit and resumes otherwise
        Private Property CachedCount() As Integer
            Get
                Return _simpleCachedCount
            End Get
            Set(ByVal value As Integer)
                _simpleCachedCount = value
                ' Every assignment comes through here, including += and -= and the re-queries, so
                ' the pause or resume state always follows the latest count. Above the high limit
                ' the event is reset and waiters on ReadyHandle block; at or below it they pass.
                If _simpleCachedCount > PackedResource.ReadInt(6108) Then
                    Dim b = _evtFlowControlTaResume.Reset() 'Pause
                Else
                    Dim b = _evtFlowControlTaResume.Set() 'Resume
                End If
            End Set
        End Property

        'Manages database connections for the TagActivityStore
        Private NotInheritable Class SqlCeStoreConnection
            Inherits RenleTro.Data.SqlCeConnectionManager

            'Tests whether the specified database file exists
            Public Function Exists(ByVal databasePath As String) As Boolean
                Return IO.File.Exists(databasePath)
            End Function

            'Creates the directory structure and a new database file with the supplied connection string
            Public Function CreateDatabase(ByVal databasePath As String, ByVal connectionString As String) As Boolean
                Try 'to create the new database file
                    Dim directoryPath = IO.Path.GetDirectoryName(databasePath)
                    ' The database file is created inside this directory, so the directory must
                    ' exist first.
                    If Not IO.Directory.Exists(directoryPath) Then
                        Dim createdDirectory = IO.Directory.CreateDirectory(directoryPath)
                    End If

                    'Create the new database
                    Dim engine = New SqlCeEngine(connectionString)
                    engine.CreateDatabase()

                    Dim conn = New SqlCeConnection(connectionString)
                    conn.Open()
                    Dim cmd = conn.CreateCommand()
                    ' This command only runs when the file is first created, never on an existing
                    ' file.
                    cmd.CommandText = PackedStrings.ReadString(26232)
                    Dim rowsAffected = cmd.ExecuteNonQuery()
                    conn.Close()

                    Return PackedResource.ReadInt(6120) <> 0
                Catch ex As Exception
                    Logger.Log(CType(PackedResource.ReadInt(6124), Logger.LogLevel), PackedStrings.ReadString(26816), ex)
                End Try

                Return PackedResource.ReadInt(6136) <> 0
            End Function

            Public Function QueryCount() As Integer
                Return RunScalar(Me, PackedStrings.ReadString(26931))
            End Function

            'Attempts to insert the supplied tag activity record into the store database and returns whether the operation was successful or not
            Public Function InsertActivity(ByVal activity As TagActivity) As Boolean
                Try 'to add a tag activity to the database
                    Dim commandString = String.Format(PackedStrings.ReadString(27004),
                        ConvertTypeToDb(activity.Timestamp, PackedStrings.ReadString(20319), PackedResource.ReadInt(6148) <> 0),
                        ConvertTypeToDb(activity.StationId, PackedResource.ReadInt(6156), PackedResource.ReadInt(6160) <> 0),
                        ConvertTypeToDb(activity.Location, PackedResource.ReadInt(6168), PackedResource.ReadInt(6172) <> 0),
                        ConvertTypeToDb(activity.Compressed, PackedResource.ReadInt(6180) <> 0),
                        ConvertTypeToDb(activity.ReaderId),
                        ConvertTypeToDb(activity.Antenna),
                        ConvertTypeToDb(activity.TagId, PackedResource.ReadInt(6196), PackedResource.ReadInt(6200) <> 0),
                        ConvertTypeToDb(activity.Code, PackedResource.ReadInt(6208), PackedResource.ReadInt(6212) <> 0),
                        ConvertTypeToDb(activity.Comment, PackedResource.ReadInt(6220), PackedResource.ReadInt(6224) <> 0))

                    ' Only the expected affected-row count counts as success; any other count
                    ' returns False and makes Add re-query the total.
                    Return RunQuery(Me, commandString) = PackedResource.ReadInt(6228)
                Catch ex As Exception
                    Logger.Log(CType(PackedResource.ReadInt(6232), Logger.LogLevel), PackedStrings.ReadString(27326), ex.Message)

                    'This db may be corrupt - do not throw the error to the calling code, so as not to disturb the radio loop
                End Try

                'Error occured
                Return PackedResource.ReadInt(6244) <> 0
            End Function

            'Attempts to retrieve a tag activity record from the store database and returns whether the operation was successful or not
            Public Function ReadNext(ByRef id As Integer, ByRef activity As TagActivity) As Boolean
                Try 'to retrieve a tag activity
                    Dim reader As SqlCeDataReader = RunSelector(Me, PackedStrings.ReadString(27419))
                    If reader IsNot Nothing Then
                        Try
                            If reader.Read() Then
                                ' id is assigned before the remaining fields are converted, so a
                                ' later conversion failure can leave id set while the call returns
                                ' False. Callers should use id and activity only when the result
                                ' is True.
                                id = CInt(reader.Item(PackedStrings.ReadString(20774)))
                                activity = New TagActivity
                                activity.Timestamp = reader.Item(PackedStrings.ReadString(20791))
                                activity.StationId = reader.Item(PackedStrings.ReadString(25832))
                                activity.Location = ConvertDbToType(reader.Item(PackedStrings.ReadString(20891)), Nothing)
                                activity.Compressed = CBool(reader.Item(PackedStrings.ReadString(25851)))
                                activity.ReaderId = CInt(reader.Item(PackedStrings.ReadString(20844)))
                                activity.Antenna = CInt(reader.Item(PackedStrings.ReadString(20861)))
                                activity.TagId = reader.Item(PackedStrings.ReadString(20810))
                                activity.Code = ConvertDbToType(reader.Item(PackedStrings.ReadString(11431)), Nothing)
                                activity.Comment = ConvertDbToType(reader.Item(PackedStrings.ReadString(20967)), Nothing)
                                Return PackedResource.ReadInt(6248) <> 0
                            End If
                        Catch ex As Exception
                            Logger.Log(CType(PackedResource.ReadInt(6252), Logger.LogLevel), PackedStrings.ReadString(27508), ex)

                            'This db may be corrupt - do not throw the error to the calling code, so as not to disturb the radio loop
                        Finally
                            ' This runs on every path: a successful return, no row, or a
                            ' conversion error. That way a failed read never leaves the reader
                            ' open.
                            reader.Close()
                        End Try
                    End If
                Catch ex As Exception
                    Logger.Log(CType(PackedResource.ReadInt(6264), Logger.LogLevel), PackedStrings.ReadString(27508), ex)

                    'This db may be corrupt - do not throw the error to the calling code, so as not to disturb the radio loop
                End Try

                Return PackedResource.ReadInt(6276) <> 0
            End Function

            'Attempts to delete a tag activity record from the store database and returns whether the operation was successful or not
            Public Function DeleteActivity(ByVal id As Integer) As Boolean
                Try 'to run the delete command on the database
                    Dim commandString = String.Format(PackedStrings.ReadString(27605), ConvertTypeToDb(id))

                    Return RunQuery(Me, commandString) = PackedResource.ReadInt(6280)
                Catch ex As Exception
                    Logger.Log(CType(PackedResource.ReadInt(6284), Logger.LogLevel), PackedStrings.ReadString(27696), ex)

                    'This db may be corrupt - do not throw the error to the calling code, so as not to disturb the radio loop
                End Try

                'Error occured
                Return PackedResource.ReadInt(6296) <> 0
            End Function
        End Class
    End Class

End Namespace
