Imports Microsoft.Win32
Imports System.IO
Imports RenleTro.RFID.EPCglobal
Imports RenleTro.NAAP
Imports RenleTro.CabineTRACK
Imports System.Data.SqlClient
Imports System.Data.SqlServerCe


Namespace RenleTro.CabineTRACK.PRITAVIK

    ''' <summary>
    ''' Plain holder for one tag's data, filled field by field from a single result row in
    ''' ReadRecord; it has no constructor logic, so any field not assigned there keeps its type
    ''' default.
    ''' </summary>
    Public Class CWSRFIDRecord
        Public WareHouse As String
        Public RunNumber As String
        Public ItemNumber As String
        Public Quantity As Integer
        Public PanelWidth As Double
        Public PanelLength As Double
        Public PanelWidthASCII As String
        Public PanelLengthASCII As String
        Public OrderNumberLow As Double
        Public OrderNumberHigh As Double
        Public Customer As String
        Public Component As String
        Public Model As String
        Public DoorWidth As Double
        Public DoorLength As Double
        Public JobNumber As Integer
        Public CreateDate As Integer
        Public CreateTime As Integer
        Public LoadTimestamp As DateTime
    End Class
End Namespace

Namespace Rfid.Records
    ''' <summary>
    ''' Reads a tag's record from a server database and, when that read gives no record, from a
    ''' local SQL Server Compact file; EnsureDatabase creates that file if it is missing and passes
    ''' both connections to InstanceHolder1332, noting when that call succeeded.
    ''' </summary>
    Friend NotInheritable Class HostCacheStore

        Private Const SqlCeFileName As String = "HostCache.sdf"

        Private Const DbVersion As Integer = 1

        Private _connectionString As String 'Connection String
        Private _cacheFilePath As String
        Private _cacheConnectionString As String 'SQL CE Connection String 

        ''' <summary>
        ''' Starts at DateTime.MinValue and changes only when InstanceHolder1332 returns True in
        ''' EnsureDatabase, so a cache hit before any such success reports MinValue as its load
        ''' time.
        ''' </summary>
        Private _cacheLoadedAt As DateTime = DateTime.MinValue

#Region "New()"
        ''' <summary>
        ''' The cache connection string wraps _cacheFilePath between two fixed pieces, so the file
        ''' that EnsureDatabase checks and creates is the one the connection string opens.
        ''' </summary>
        Public Sub New(connectionString As String, cacheFolder As String)
            _connectionString = InstanceHolder1172.Invoke(connectionString, PackedResource.ReadInt(5108))
            _cacheFilePath = InstanceHolder65.Invoke(cacheFolder, PackedStrings.ReadString(17334))
            _cacheConnectionString = PackedStrings.ReadString(17361) & _cacheFilePath & PackedStrings.ReadString(17386)
        End Sub
#End Region

        Public Property ConnectionString As String
            Get
                Return _connectionString
            End Get
            Set(value As String)
                ' The setter stores the result of InstanceHolder1172, as the constructor does, so
                ' the getter returns that result and not necessarily the string that was assigned.
                _connectionString = InstanceHolder1172.Invoke(value, PackedResource.ReadInt(4904))
            End Set
        End Property

        Public Function EnsureDatabase() As Boolean
            ' The code goes on to InstanceHolder1332 whatever CreateDatabase returned.
            If (Not File.Exists(_cacheFilePath)) Then
                Dim created As Boolean = CreateDatabase(_cacheFilePath, _cacheConnectionString)
            End If
            Try
                Dim cacheConnection As SqlCeConnection
                ' Both connections are created here unopened and handed to InstanceHolder1332
                ' along with a fixed string.
                Dim serverConnection As SqlConnection = New SqlConnection(_connectionString)
                cacheConnection = New SqlCeConnection(_cacheConnectionString)
                If InstanceHolder1332.Invoke(serverConnection, cacheConnection, PackedStrings.ReadString(21723)) Then
                    ' The timestamp is set only on this path, so _cacheLoadedAt records the last
                    ' time this call returned True.
                    _cacheLoadedAt = InstanceHolder39.Invoke()
                    Return PackedResource.ReadInt(4908) <> 0
                End If
            Catch EX As Exception
                ' A logged exception falls through to the same final return as a False result from
                ' InstanceHolder1332.
                LogWriter.Invoke(CType(PackedResource.ReadInt(4912), RenleTro.Logger.LogLevel), PackedStrings.ReadString(21740), EX)
            End Try
            Return PackedResource.ReadInt(4924) <> 0
        End Function

        ''' <summary>
        ''' Checks the server first and the cache only when the server branch did not return; a
        ''' server hit stamps loadedAt from InstanceHolder39, and a cache hit stamps it with
        ''' _cacheLoadedAt. found is assigned only on a hit, so on a miss it keeps the caller's
        ''' value.
        ''' </summary>
        Public Function TryLoadRecord(ByVal tagId As String, ByRef record As PRITAVIK.CWSRFIDRecord, ByRef found As Boolean,
                                      ByRef loadedAt As System.DateTime) As Boolean
            Try

                Dim serverConnection As SqlConnection = New SqlConnection(_connectionString)
                ' ReadRecord catches and logs its own exceptions, so an unreachable server does
                ' not reach this method's Catch; what happens next depends only on ReadRecord's
                ' return value.
                If ReadRecord(serverConnection, tagId, record) Then
                    found = PackedResource.ReadInt(4928) <> 0
                    loadedAt = InstanceHolder39.Invoke()
                    Return PackedResource.ReadInt(4932) <> 0
                End If

                ' ReadRecord reset record to Nothing before this second lookup, so a row found
                ' here replaces the server attempt entirely.
                Dim cacheConnection As SqlCeConnection = New SqlCeConnection(_cacheConnectionString)
                If ReadRecord(cacheConnection, tagId, record) Then
                    found = PackedResource.ReadInt(4936) <> 0
                    loadedAt = _cacheLoadedAt
                    Return PackedResource.ReadInt(4940) <> 0
                End If
            Catch EX As Exception
                LogWriter.Invoke(CType(PackedResource.ReadInt(4944), RenleTro.Logger.LogLevel), PackedStrings.ReadString(21845), EX)
            End Try
            ' Assigning Nothing to a DateTime gives DateTime.MinValue, so on a miss or an
            ' exception loadedAt reads as MinValue.
            loadedAt = Nothing
            Return PackedResource.ReadInt(4956) <> 0
        End Function

        ''' <summary>
        ''' Resets record first, so a failed call never leaves a record from an earlier call; the
        ''' query is a fixed prefix joined to tagId as processed by SingletonHolder07, and only the
        ''' first row returned is read.
        ''' </summary>
        Private Function ReadRecord(connection As IDbConnection, tagId As String,
                                    ByRef record As PRITAVIK.CWSRFIDRecord) As Boolean
            record = Nothing

            Dim queryStart As String = PackedStrings.ReadString(21962)
            Dim query As String = InstanceHolder82.Invoke(queryStart, SingletonHolder07.Invoke(tagId, PackedResource.ReadInt(4960), PackedResource.ReadInt(4964) <> 0))

            ' mustClose is reassigned only after this method calls Open, so the Close in Finally
            ' depends on whether the connection's state matched at entry.
            Dim mustClose As Boolean = (PackedResource.ReadInt(4968) And &HFF) <> 0
            Try
                ' The state is compared as an integer, so this test depends on the ConnectionState
                ' numbering.
                If CInt(connection.State) = PackedResource.ReadInt(4972) Then
                    'Why is this closing immeadiatly????
                    connection.Open()
                    mustClose = (PackedResource.ReadInt(4976) And &HFF) <> 0
                End If

                Dim reader As IDataReader
                Dim command As IDbCommand = connection.CreateCommand()
                command.CommandText = query

                reader = command.ExecuteReader()
                If reader.Read() Then
                    ' The record is created before its columns are read, so an exception partway
                    ' through leaves record set and only partly filled when the Catch runs.
                    record = New PRITAVIK.CWSRFIDRecord()
                    record.WareHouse = InstanceHolder12.Invoke(reader(PackedStrings.ReadString(22426)), String.Empty, PackedResource.ReadInt(4980) <> 0)
                    record.RunNumber = InstanceHolder12.Invoke(reader(PackedStrings.ReadString(22435)), String.Empty, PackedResource.ReadInt(4984) <> 0)
                    record.OrderNumberLow = ByteConverter.Invoke(reader(PackedStrings.ReadString(22448)), PackedResource.ReadInt(4988))
                    record.OrderNumberHigh = ByteConverter.Invoke(reader(PackedStrings.ReadString(22461)), PackedResource.ReadInt(4992))
                    record.Customer = InstanceHolder12.Invoke(reader(PackedStrings.ReadString(22474)), String.Empty, PackedResource.ReadInt(4996) <> 0)
                    record.Component = InstanceHolder12.Invoke(reader(PackedStrings.ReadString(22487)), String.Empty, PackedResource.ReadInt(5000) <> 0)
                    ' Model is the only string column given Nothing rather than String.Empty as
                    ' the second argument, so callers may see Nothing there.
                    record.Model = InstanceHolder12.Invoke(reader(PackedStrings.ReadString(22500)), Nothing, PackedResource.ReadInt(5004) <> 0)
                    record.ItemNumber = InstanceHolder12.Invoke(reader(PackedStrings.ReadString(22513)), String.Empty, PackedResource.ReadInt(5008) <> 0)
                    record.Quantity = ByteConverter.Invoke(reader(PackedStrings.ReadString(22526)), PackedResource.ReadInt(5012))
                    record.PanelWidth = SingletonHolder01.Invoke(reader(PackedStrings.ReadString(22537)), PackedResource.ReadDouble(5016))
                    record.PanelLength = SingletonHolder01.Invoke(reader(PackedStrings.ReadString(22550)), PackedResource.ReadDouble(5024))
                    record.PanelWidthASCII = InstanceHolder12.Invoke(reader(PackedStrings.ReadString(22563)), String.Empty, PackedResource.ReadInt(5032) <> 0)
                    record.PanelLengthASCII = InstanceHolder12.Invoke(reader(PackedStrings.ReadString(22576)), String.Empty, PackedResource.ReadInt(5036) <> 0)
                    record.DoorWidth = SingletonHolder01.Invoke(reader(PackedStrings.ReadString(22589)), PackedResource.ReadDouble(5040))
                    record.DoorLength = SingletonHolder01.Invoke(reader(PackedStrings.ReadString(22602)), PackedResource.ReadDouble(5048))
                    record.JobNumber = ByteConverter.Invoke(reader(PackedStrings.ReadString(22615)), PackedResource.ReadInt(5056))
                    record.CreateDate = ByteConverter.Invoke(reader(PackedStrings.ReadString(22626)), PackedResource.ReadInt(5060))
                    record.CreateTime = ByteConverter.Invoke(reader(PackedStrings.ReadString(22639)), PackedResource.ReadInt(5064))
                    record.LoadTimestamp = InstanceHolder40.Invoke(reader(PackedStrings.ReadString(22652)), DateTime.MinValue)
                    Return PackedResource.ReadInt(5068) <> 0
                End If
            Catch ex As Exception
                LogWriter.Invoke(CType(PackedResource.ReadInt(5072), RenleTro.Logger.LogLevel), PackedStrings.ReadString(22679), ex)
            Finally
                If mustClose Then
                    connection.Close()
                End If
            End Try

            Return PackedResource.ReadInt(5084) <> 0
        End Function


        ''' <summary>
        ''' Creates the parent folder if needed, creates the database file with SqlCeEngine, then
        ''' runs one setup command on a fresh connection; a bare file name gives an empty folder
        ''' string, which CreateDirectory rejects, so that case is logged as a failure.
        ''' </summary>
        Private Function CreateDatabase(filePath As String, cacheConnectionString As String) As Boolean
            Try
                Dim connection As SqlCeConnection
                Dim engine As SqlCeEngine
                Dim folder As String = Path.GetDirectoryName(filePath)
                If Not Directory.Exists(folder) Then
                    Directory.CreateDirectory(folder)
                End If

                engine = New SqlCeEngine(cacheConnectionString)
                ' SqlCeEngine.CreateDatabase fails when the file already exists, which is why
                ' EnsureDatabase calls this only after File.Exists returned False.
                engine.CreateDatabase()

                connection = New SqlCeConnection(cacheConnectionString)
                connection.Open()
                Dim command As SqlCeCommand = connection.CreateCommand()
                command.CommandText = PackedStrings.ReadString(22790)
                Dim rows As Integer = command.ExecuteNonQuery()
                connection.Close()

            Catch ex As Exception
                ' If the setup command fails after the engine has made the file, the file stays on
                ' disk, so the next EnsureDatabase finds it and skips creation.
                LogWriter.Invoke(CType(PackedResource.ReadInt(5092), RenleTro.Logger.LogLevel), PackedStrings.ReadString(13075), ex)
                Return PackedResource.ReadInt(5104) <> 0
            End Try
            Return PackedResource.ReadInt(5088) <> 0
        End Function

    End Class
End Namespace
