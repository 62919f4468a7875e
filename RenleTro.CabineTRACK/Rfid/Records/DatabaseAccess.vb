' Keeps a local SQL Server Compact cache file of host database tables and answers lookups from the
' host first, falling back to that cache. The constructor registers eight CREATE TABLE scripts
' against their table names and creates the cache file when it is missing. SyncTables then copies
' each registered table from the host into the cache and stamps the time of the last successful
' copy. Each TryGet function calls a read helper with a host connection and, on a miss, calls it
' again with a cache connection. The caller learns how fresh the answer is from a ByRef timestamp:
' the current time, that sync stamp, or DateTime.MinValue. Both connections are passed to the read
' helpers as IDbConnection, so one helper serves both databases.
Imports RenleTro.CabineTRACK
Imports RenleTro.CabineTRACK.CALVENEX
Imports RenleTro.Logger

Namespace Rfid.Records
Partial Friend NotInheritable Class DatabaseAccess

       ''' <summary>
       ''' Each schema constant is a complete CREATE TABLE statement for the cache file. The
       ''' statement text is also the key under which the constructor registers its table name, so
       ''' no two scripts may be identical, or SortedList.Add throws.
       ''' </summary>
       Private Const MasterTableSchema As String = "CREATE TABLE MasterTable ( " & _
                                                    "[TYPE] [nchar](6) NOT NULL, " & _
                                                    "[LocationID] [nchar](2) NOT NULL, " & _
                                                    "[Code] [nchar](10) NOT NULL, " & _
                                                    "[CodeData] [nchar](50) NOT NULL, " & _
                                                    "[CodeData2] [nchar](50) NOT NULL " & _
                                                    ")"
       Private Const MasterTableXRefSchema As String = "CREATE TABLE MasterTableXRef ( " & _
                                                        "[GroupingType] [char](12) NOT NULL, " & _
                                                        "[LocationID] [char](2) NOT NULL, " & _
                                                        "[Code1] [char](10) NOT NULL, " & _
                                                        "[Code2] [char](10) NOT NULL " & _
                                                        ")"
       Private Const PaintedItemStructureSchema As String = "CREATE TABLE PaintedItemStructure ( " & _
                                                             "ComponentItemBase nchar(13) NOT NULL, " & _
                                                             "ComponentItemDescription nchar(30) NOT NULL, " & _
                                                             "ParentItemColor nchar(2) NOT NULL, " & _
                                                             "ParentItemBase nchar(13) NOT NULL, " & _
                                                             "ParentItemDescription nchar(30) NOT NULL " & _
                                                             ")"
       Private Const RFIDItemBaseSchema As String = "CREATE TABLE RFIDItemBase ( " & _
                                                     "ItemBase nchar(13) NOT NULL, " & _
                                                     "Description nchar(30) NOT NULL, " & _
                                                     "Length numeric(6,3) NOT NULL, " & _
                                                     "Width numeric(6,3) NOT NULL, " & _
                                                     "Thickness numeric(6,3) NOT NULL, " & _
                                                     "Species nchar(5) NOT NULL, " & _
                                                     "SpeciesCharacteristic nchar(10) NOT NULL, " & _
                                                     "ExteriorColor nchar(10) NOT NULL, " & _
                                                     "FinishingCharacteristic nchar(10) NOT NULL, " & _
                                                     "Style nchar(5) NOT NULL, " & _
                                                     "InsertProfile nchar(5) NOT NULL, " & _
                                                     "InsertCharacteristic nchar(10) NOT NULL, " & _
                                                     "InsertLength numeric(6,3), " & _
                                                     "InsertWidth numeric(6,3), " & _
                                                     "InsertThickness numeric(6,3), " & _
                                                     "ProductGroup nchar(20) NOT NULL, " & _
                                                     "SubType1 nchar(25), " & _
                                                     "PickLocation nchar(11) " & _
                                                     ")"
       Private Const RFIDProcessCodeSchema As String = "CREATE TABLE [RFIDProcessCode] ( " & _
                                                        "[ProductGroup] [nchar](30) NOT NULL, " & _
                                                        "[FinishingCharacteristic] [nchar](10) NOT NULL, " & _
                                                        "[ProcessCode] [int] NOT NULL " & _
                                                        ")"
       Private Const RFIDKronosBadgeNoSchema As String = "CREATE TABLE [RFIDKronosBadgeNo] ( " & _
                                                          "[Badge_Number] [nchar](8) NOT NULL, " & _
                                                          "[Employee_Name] [nchar] (30) NOT NULL, " & _
                                                          "[Location] [nchar] (3) NOT NULL " & _
                                                          ")"
       Private Const RFIDBadgeNoRightsSchema As String = "CREATE TABLE [RFIDBadgeNoRights] ( " & _
                                                          "[Badge_Number] [nchar](8) NOT NULL, " & _
                                                          "[ReadLocation] [nchar] (10) NOT NULL " & _
                                                          ")"
       Private Const RFIDReadLocationSchema As String = "CREATE TABLE [RFIDReadLocation] ( " & _
                                                         "[RFIDAntennaID] [int] NOT NULL, " & _
                                                         "[ReadLocation] [nchar](10) NOT NULL, " & _
                                                         "[TransactionStyle] [nchar](10) NOT NULL, " & _
                                                         "[PPHLocation] [nchar](10) NOT NULL, " & _
                                                         "[DefaultPalletID] [nchar](8) NOT NULL, " & _
                                                         "[AuditType] [nchar](10) NOT NULL, " & _
                                                         "[ItemLevel] [nchar](1) NOT NULL, " & _
                                                         "[TransactionMode] [nchar](1) NOT NULL, " & _
                                                         "[InventoryStatus] [nchar](10) NOT NULL, " & _
                                                         "[Active] [bit] NOT NULL, " & _
                                                         "[Description] [nchar](40) NOT NULL, " & _
                                                         "[PlantArea] [nchar](3) NOT NULL, " & _
                                                         "[PalletIDSuffix] [nchar](3) NOT NULL " & _
                                                         ")"
       ''' <summary>
       ''' The filename for the cache database.
       ''' </summary>
       Private Const CacheFileName As String = "HostCache.sdf"

       ''' <summary>
       ''' The list is Shared across instances but rebuilt in every constructor, so creating another
       ''' DatabaseAccess replaces the list that every instance iterates in SyncTables. Because the
       ''' keys are the scripts, the visiting order follows the CREATE TABLE text rather than the
       ''' table names.
       ''' </summary>
       Private Shared _schemaScripts As SortedList(Of String, String)

       Private _sqlServerConnectionString As String
       ''' <summary>
       ''' When this is True, SyncTables skips EnsureSchema and goes straight to copying tables.
       ''' </summary>
       Private _isBusy As Boolean = False
       Private _cacheFilePath As String
       Private _sqlCeConnectionString As String
       ''' <summary>
       ''' Holds the time of the most recent successful table copy in SyncTables, and every cache
       ''' hit reports it as its as-of time. It stays DateTime.MinValue until a copy succeeds.
       ''' Example: a fresh instance that serves a badge from a cache file left by an earlier run
       ''' reports MinValue, the same value a miss gets.
       ''' </summary>
       Private _cachedTimestamp As DateTime = DateTime.MinValue

       Public Sub New(ByVal HostDBConnectionString As String, ByVal CacheDirectory As String)
              _schemaScripts = New SortedList(Of String, String)
              With _schemaScripts
                     ' The script text is the key and the table name is the value, so SyncTables
                     ' can iterate table names alone through Values.
                     .Add(MasterTableSchema, gc_MasterTable)
                     .Add(MasterTableXRefSchema, gc_MasterTableXRef)
                     .Add(PaintedItemStructureSchema, gc_PaintedItemStructure)
                     .Add(RFIDItemBaseSchema, gc_RFIDItemBase)
                     .Add(RFIDProcessCodeSchema, gc_RFIDProcessCode)
                     .Add(RFIDKronosBadgeNoSchema, gc_RFIDKronosBadgeNo)
                     .Add(RFIDBadgeNoRightsSchema, gc_RFIDBadgeNoRights)
                     .Add(RFIDReadLocationSchema, gc_RFIDReadLocation)
              End With
              Me._sqlServerConnectionString = HostDBConnectionString
              ' The CE connection string and the file path are built from the same directory and
              ' file name, so the existence check below and all later cache connections refer to
              ' the same HostCache.sdf.
              Me._sqlCeConnectionString = SQLServerCEUtilities.CreateSQLServerConnectionString(CacheDirectory, _
                                                                                              CacheFileName)
              Me._cacheFilePath = IO.Path.Combine(CacheDirectory, CacheFileName)
              ' The file is only created when it is absent; an existing cache file is reused as it
              ' is. SyncTables repeats this check, so a file that could not be created here is
              ' tried again on the next sync.
              If Not IO.File.Exists(_cacheFilePath) Then
                     Dim created As Boolean = TryCreateDatabase(_cacheFilePath, _sqlCeConnectionString)
              End If
       End Sub
       ''' <summary>
       ''' simple method which assumes there is a connection to the HOST DB and will simply update the cache from the HOSt DB.
       ''' </summary>
       Public Function SyncTables() As Boolean
              Dim success As Boolean = True
              ' This recreates the cache file if it was removed after construction, before any
              ' table is copied into it.
              If Not IO.File.Exists(_cacheFilePath) Then
                     Dim created As Boolean = TryCreateDatabase(_cacheFilePath, _sqlCeConnectionString)
              End If
              Try
                     ' Neither connection is opened in this method; both are passed to
                     ' CacheHostTable for every table in the loop.
                     Dim hostConn As SqlClient.SqlConnection = New SqlClient.SqlConnection(_sqlServerConnectionString)
                     Dim frc As SqlServerCe.SqlCeConnection = New SqlServerCe.SqlCeConnection(_sqlCeConnectionString)
                     If Not _isBusy Then
                            EnsureSchema()
                     End If
                     ' Tables are visited in the sorted order of the list keys; each value is the
                     ' table name.
                     For Each tableName As String In _schemaScripts.Values
                            ' A failed table marks the whole sync as failed but does not stop the
                            ' loop, so later tables are still copied. Example: with three tables
                            ' where only the second fails, the first and third are refreshed,
                            ' _cachedTimestamp holds the time of the third copy, and the function
                            ' returns False.
                            If CacheHostTable(hostConn, frc, tableName) Then
                                   _cachedTimestamp = DateTime.Now

                                   ' VB's And evaluates both sides, so TableUpdate is read after
                                   ' every successful copy, and a single False from it makes the
                                   ' final result False.
                                   success = success And TableUpdate
                            Else
                                   success = False
                            End If
                     Next
                     Return success

              Catch ex As Exception
                     ' Any exception ends the sync and returns False. Tables copied before the
                     ' throw remain in the cache, and _cachedTimestamp keeps the time of the last
                     ' one copied.
                     m_ApexLogger.Log(LogLevel.Error, "Throw on folder {0}", ex)
              End Try
              Return False
       End Function

       ''' <summary>
       ''' gets user data from the Host database if available -- attempts to get data from the Host DB first and
       ''' then uses the cache as a secondary source.
       ''' </summary>
       ''' <param name="BadgeNo">BadgeNo of the user.</param>
       ''' <param name="TheUser">ByRef user record.</param>
       ''' <param name="LocalDataFound">Boolean set true if data is found.</param>
       ''' <param name="DataAsof">Set to the date of the data that was found.</param>
       ''' <returns>True on completion.</returns>
       Public Function TryGetCalvenexUser(ByVal BadgeNo As String, _
                                     ByRef TheUser As CALVENEXUser, _
                                     ByRef LocalDataFound As Boolean, _
                                     ByRef DataASOF As DateTime) As Boolean
              ' The host is always asked first, and only a miss there falls through to the cache.
              ' A host hit reports the current time because the record was just read live.
              Try
                     Dim hostConn As SqlClient.SqlConnection = _
                            New SqlClient.SqlConnection(_sqlServerConnectionString)
                     ' a little bit cumbersome to coerce the overload but I would be breaking the 
                     ' interface contracts with InventoryApp's cache interface and I guess there was a reason
                     ' this is an artifact of a pre-dot(net) 4.5 environment lacking the ability to just limit
                     ' the scope of the overload based on the dataTYpe of the parameter.
                     If LoadBadgeUser(CType(hostConn, IDbConnection), BadgeNo, TheUser) Then
                            LocalDataFound = True
                            DataASOF = DateTime.Now
                            Return True
                     Else
                            ' The cache connection is built only after a host miss, so the cache
                            ' is never queried when the host answers.
                            Dim cacheConn As SqlServerCe.SqlCeConnection = _
                                   New SqlServerCe.SqlCeConnection(_sqlCeConnectionString)
                            If LoadBadgeUser(CType(cacheConn, IDbConnection), BadgeNo, TheUser) Then
                                   LocalDataFound = True
                                   ' For a cache hit, the as-of time is the last sync stamp rather
                                   ' than the time of this call, which lets callers judge how old
                                   ' the record is.
                                   DataASOF = _cachedTimestamp
                                   Return True
                            End If
                     End If
              Catch ex As Exception
                     m_ApexLogger.Log(LogLevel.Error, "Throw on GetUserData {0}", ex)
              End Try
              ' This is reached on a miss in both sources or on an exception, yet True is still
              ' returned. Callers must judge the outcome from DataASOF being MinValue, and
              ' LocalDataFound keeps whatever value the caller passed in.
              DataASOF = DateTime.MinValue
              Return True
       End Function

#Region "With LocalOrHost Keyword"
       ''' <summary>
       ''' Attempts to find machine:: 
       ''' </summary>
       ''' <remarks>attempts to get the genmachine record first from the host and then a second time ofrom the cache if that fails.</remarks>
       Public Function TryGetLocationName(ByVal MachineID As String, _
                                          ByRef ComputerName As String, _
                                          ByRef LocalOrHost As Boolean, _
                                          ByRef LocalDataAsof As DateTime) As Boolean
              ' This follows the same host-then-cache order, reading the computer name through
              ' TryReadColumnValue. LocalOrHost is set False on both hits, so only LocalDataAsof
              ' (current time versus sync stamp) tells the two sources apart.
              Try
                     Dim hostconn = New SqlClient.SqlConnection(_sqlServerConnectionString)
                     If TryReadColumnValue(CType(hostconn, IDbConnection), MachineID, ComputerName) Then
                            LocalOrHost = False
                            LocalDataAsof = DateTime.Now
                            Return True
                     Else
                            Dim cacheConn = New SqlServerCe.SqlCeConnection(_sqlCeConnectionString)
                            If TryReadColumnValue(CType(cacheConn, IDbConnection), MachineID, ComputerName) Then
                                   LocalOrHost = False
                                   LocalDataAsof = _cachedTimestamp
                                   Return True
                            End If
                     End If
              Catch ex As Exception
                     m_ApexLogger.Log(LogLevel.Error, "Throw on GetGenMachine {0}", ex)
              End Try

              ' A miss or an exception leaves LocalOrHost as the caller passed it, sets
              ' LocalDataAsof to MinValue, and still returns True.
              LocalDataAsof = DateTime.MinValue
              Return True
       End Function
       ''' <summary>
       ''' Looks up an item base record from the host first, then the cache. Unlike
       ''' TryGetLocationName, LocalOrHost here is True for a host hit and False for a cache hit,
       ''' with the as-of time set to the current time or the sync stamp respectively.
       ''' </summary>
       Public Function TryGetItemBase(ByVal ItemBaseNumber As String, _
                                      ByRef ItemBaseData As CALVENEX.RFIDItemBaseRecord, _
                                      ByRef LocalOrHost As Boolean, _
                                      ByRef LocalDataAsOf As DateTime) As Boolean
              Try
                     Dim hostconn = New SqlClient.SqlConnection(_sqlServerConnectionString)
                     If TryLoadItemBaseRecord(CType(hostconn, IDbConnection), ItemBaseNumber, ItemBaseData) Then
                            LocalOrHost = True
                            LocalDataAsOf = DateTime.Now
                            Return True
                     Else
                            Dim cacheConn = New SqlServerCe.SqlCeConnection(_sqlCeConnectionString)
                            If TryLoadItemBaseRecord(CType(cacheConn, IDbConnection), ItemBaseNumber, ItemBaseData) Then
                                   LocalOrHost = False
                                   LocalDataAsOf = _cachedTimestamp
                                   Return True
                            End If
                     End If
              Catch ex As Exception
                     m_ApexLogger.Log(LogLevel.Error, "Throw on TryGetItemBase {0}", ex)
              End Try
              ' On a miss or an exception, the as-of time becomes MinValue and True is still
              ' returned, so the Boolean result never signals failure.
              LocalDataAsOf = DateTime.MinValue
              Return True
       End Function

       ''' <summary>
       ''' Looks up by a partial code through TryLoadItemRecord, which also receives ComponentCount.
       ''' A hit in either source sets LocalDataFound True, with the current time for the host or
       ''' the sync stamp for the cache.
       ''' </summary>
       Public Function TryGetItemBaseByCode(ByVal PartialCode As String, _
                                            ByRef SkuData As CALVENEX.RFIDItemBaseRecord, _
                                            ByRef ComponentCount As Byte, _
                                            ByRef LocalDataFound As Boolean, _
                                            ByRef LocalDataAsof As DateTime) As Boolean
              Try
                     Dim hostconn = New SqlClient.SqlConnection(_sqlServerConnectionString)
                     If TryLoadItemRecord(CType(hostconn, IDbConnection), PartialCode, SkuData, ComponentCount) Then
                            LocalDataFound = True
                            LocalDataAsof = DateTime.Now
                            Return True
                     Else
                            Dim cacheConn = New SqlServerCe.SqlCeConnection(_sqlCeConnectionString)
                            If TryLoadItemRecord(CType(cacheConn, IDbConnection), PartialCode, SkuData, ComponentCount) Then
                                   LocalDataFound = True
                                   LocalDataAsof = _cachedTimestamp
                                   Return True
                            End If
                     End If
              Catch ex As Exception
                     m_ApexLogger.Log(LogLevel.Error, "Throw on GetTagMasterData {0}", ex)
              End Try
              ' Unlike the other lookups, a miss or an exception here does not reset
              ' LocalDataAsof, so it keeps the caller's value, and True is returned in every case.
              Return True
       End Function

       ''' <summary>
       ''' Reads a process code into a Byte through TryReadFlag, host first and then cache. The
       ''' as-of rules are the same: current time for a host hit, the sync stamp for a cache hit,
       ''' MinValue otherwise.
       ''' </summary>
       Public Function TryGetProcessCode(ByVal ItemBaseNumber As String, _
                                         ByRef ProcessCode As Byte, _
                                         ByRef LocalDataFound As Boolean, _
                                         ByRef LocalDataAsof As DateTime) As Boolean
              Try
                     Dim hostconn = New SqlClient.SqlConnection(_sqlServerConnectionString)
                     If TryReadFlag(CType(hostconn, IDbConnection), ItemBaseNumber, ProcessCode) Then
                            LocalDataFound = True
                            LocalDataAsof = DateTime.Now
                            Return True
                     Else
                            Dim cacheConn = New SqlServerCe.SqlCeConnection(_sqlCeConnectionString)
                            If TryReadFlag(CType(cacheConn, IDbConnection), ItemBaseNumber, ProcessCode) Then
                                   LocalDataFound = True
                                   LocalDataAsof = _cachedTimestamp
                                   Return True
                            End If
                     End If
              Catch ex As Exception
                     m_ApexLogger.Log(LogLevel.Error, "Throw on TryGetProcessCode {0}", ex)
              End Try
              ' A miss in both sources or an exception still returns True and leaves
              ' LocalDataFound untouched, so only the MinValue as-of time marks the failure.
              LocalDataAsof = DateTime.MinValue
              Return True
       End Function

#End Region  ' with localOrHost keyword

End Class
End Namespace
