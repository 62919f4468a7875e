' Each public method reads one kind of record by trying the SQL Server database first and, only
' when that lookup returns False without throwing, trying the local SQL Server Compact database
' through the same helper. The helper takes either connection type and fills the ByRef output. On
' success the method sets fromServer and dataTimestamp: the timestamp comes from InstanceHolder39
' on the server path and from the shared _cachedTimestamp field on the Compact path. An exception
' from either attempt goes to InstanceHolder023 and is then logged and flushed. If nothing is
' found or an exception occurs, dataTimestamp is reset to DateTime.MinValue.
Imports System.Data.SqlClient
Imports System.Data.SqlServerCe
Imports RenleTro.CabineTRACK.CALVENEX

Namespace Rfid.Records
Partial Friend NotInheritable Class DatabaseAccess

#Region "Property Members"

#End Region

#Region "Audit"

    ''' <summary>
    ''' Loads the item record list; rfidItems is passed ByRef so TryReadItemRecords can fill or
    ''' replace the caller's list on whichever connection answers.
    ''' </summary>
    Public Function LoadRfidItems(ByRef rfidItems As List(Of RFIDItemBaseRecord), ByRef fromServer As Boolean, ByRef dataTimestamp As DateTime) As Boolean

        Try

            ' The connection is built from _sqlServerConnectionString by InstanceHolder009 and
            ' handed to the helper; an exception here jumps straight to the Catch, so the Compact
            ' fallback is not tried.
            Dim oSqlCn As SqlConnection = InstanceHolder009.Create(_sqlServerConnectionString)
            If TryReadItemRecords(oSqlCn, rfidItems) Then

                ' The flag and the return value are both read from packed integers and become True
                ' for any nonzero value.
                fromServer = PackedResource.ReadInt(2284) <> 0
                ' Only the server path takes its timestamp from InstanceHolder39; callers can
                ' compare it with the Compact path's cached value to judge freshness.
                dataTimestamp = InstanceHolder39.GetValue()

                Return PackedResource.ReadInt(2288) <> 0

            End If

            ' Reached only when the server helper returned False; a throw from the server attempt
            ' skips this fallback entirely.
            Dim oCeCn As SqlCeConnection = InstanceHolder13.Create(_sqlCeConnectionString)
            If TryReadItemRecords(oCeCn, rfidItems) Then

                fromServer = PackedResource.ReadInt(2292) <> 0
                ' The Compact path reports _cachedTimestamp, a field shared by every method in
                ' this class, so all fallback results carry the same stamp until that field
                ' changes.
                dataTimestamp = _cachedTimestamp
                Return PackedResource.ReadInt(2296) <> 0

            End If

        Catch ex As Exception

            ' The exception goes to InstanceHolder023 first, so it is handled even if the logging
            ' steps below throw.
            InstanceHolder023.Invoke(ex)
            Dim logLevel As Integer = PackedResource.ReadInt(2300)
            Dim logMessage As String = PackedStrings.ReadString(5758)
            ' VB array bounds are upper limits, so subtracting one yields exactly the packed count
            ' of elements; a count of N gives indices 0 to N-1.
            Dim logArgs As Object() = New Object(PackedResource.ReadInt(2304) - 1) {}
            ' The packed index must fall inside that array, or the Catch block itself throws and
            ' the exception reaches the caller.
            logArgs(PackedResource.ReadInt(2308)) = ex
            LogWriter.Write(CType(logLevel, RenleTro.Logger.LogLevel), logMessage, logArgs)
            ' Flushing straight after the write ensures the entry is persisted before control
            ' returns.
            LogFlusher.Flush()

        End Try

        ' Reached when neither source found data or an exception was caught; fromServer is not
        ' assigned on this path and keeps whatever value the caller passed in.
        dataTimestamp = DateTime.MinValue
        Return PackedResource.ReadInt(2312) <> 0

    End Function

#End Region

#Region "Session Item Data"

    ''' <summary>
    ''' Looks up a single painted item that matches both itemName and itemKey, trying the server
    ''' first and then the Compact database.
    ''' </summary>
    Public Function TryFindPaintedItemByKeys(ByVal itemName As String, ByVal itemKey As String, ByRef paintedItem As PaintedItemRecord, ByRef fromServer As Boolean, ByRef dataTimestamp As DateTime) As Boolean

        Try

            Dim oSqlCn As SqlConnection = InstanceHolder009.Create(_sqlServerConnectionString)
            ' TryFindItemByKeys receives both keys unchanged; paintedItem is set by the helper
            ' only on the attempt that succeeds.
            If TryFindItemByKeys(oSqlCn, itemName, itemKey, paintedItem) Then

                fromServer = PackedResource.ReadInt(2316) <> 0
                dataTimestamp = InstanceHolder39.GetValue()

                Return PackedResource.ReadInt(2320) <> 0

            End If

            Dim oCeCn As SqlCeConnection = InstanceHolder13.Create(_sqlCeConnectionString)
            If TryFindItemByKeys(oCeCn, itemName, itemKey, paintedItem) Then

                fromServer = PackedResource.ReadInt(2324) <> 0
                ' As with every fallback in this class, the timestamp is the cached one, not a
                ' fresh reading.
                dataTimestamp = _cachedTimestamp
                Return PackedResource.ReadInt(2328) <> 0

            End If

        Catch ex As Exception

            InstanceHolder023.Invoke(ex)
            Dim logLevel As Integer = PackedResource.ReadInt(2332)
            Dim logMessage As String = PackedStrings.ReadString(5865)
            Dim logArgs As Object() = New Object(PackedResource.ReadInt(2336) - 1) {}
            logArgs(PackedResource.ReadInt(2340)) = ex
            LogWriter.Write(CType(logLevel, RenleTro.Logger.LogLevel), logMessage, logArgs)
            LogFlusher.Flush()

        End Try

        dataTimestamp = DateTime.MinValue
        ' A miss on both databases and a caught exception give the same result here, so callers
        ' cannot tell them apart from the return value alone.
        Return PackedResource.ReadInt(2344) <> 0

    End Function

    ''' <summary>
    ''' Finds a painted item by name only, through TryFindItemByName, so it can match where the
    ''' keyed lookup above needs the extra itemKey to agree.
    ''' </summary>
    Public Function TryGetPaintedItem(ByVal itemName As String, ByRef paintedItem As PaintedItemRecord, ByRef fromServer As Boolean, ByRef dataTimestamp As DateTime) As Boolean

        Try

            Dim oSqlCn As SqlConnection = InstanceHolder009.Create(_sqlServerConnectionString)
            ' The same itemName is passed to both attempts; nothing normalises it, so any matching
            ' rules belong to TryFindItemByName.
            If TryFindItemByName(oSqlCn, itemName, paintedItem) Then

                fromServer = PackedResource.ReadInt(2348) <> 0
                dataTimestamp = InstanceHolder39.GetValue()
                Return PackedResource.ReadInt(2352) <> 0

            End If

            Dim oCeCn As SqlCeConnection = InstanceHolder13.Create(_sqlCeConnectionString)
            If TryFindItemByName(oCeCn, itemName, paintedItem) Then

                fromServer = PackedResource.ReadInt(2356) <> 0
                dataTimestamp = _cachedTimestamp
                Return PackedResource.ReadInt(2360) <> 0

            End If

        Catch ex As Exception

            InstanceHolder023.Invoke(ex)
            Dim logLevel As Integer = PackedResource.ReadInt(2364)
            Dim logMessage As String = PackedStrings.ReadString(5986)
            Dim logArgs As Object() = New Object(PackedResource.ReadInt(2368) - 1) {}
            logArgs(PackedResource.ReadInt(2372)) = ex
            LogWriter.Write(CType(logLevel, RenleTro.Logger.LogLevel), logMessage, logArgs)
            LogFlusher.Flush()

        End Try

        dataTimestamp = DateTime.MinValue
        ' On failure paintedItem holds whatever the helpers left in it, so the return value, not
        ' the record, tells success.
        Return PackedResource.ReadInt(2376) <> 0

    End Function

    ''' <summary>
    ''' Collects item names as plain strings through TryLoadItemNames, filling the caller's list by
    ''' reference.
    ''' </summary>
    Public Function LoadItemIdentifiers(ByRef itemNames As List(Of String), ByRef fromServer As Boolean, ByRef dataTimestamp As DateTime) As Boolean

        Try

            Dim oSqlCn As SqlConnection = InstanceHolder009.Create(_sqlServerConnectionString)
            ' If the server helper returns False after partly filling itemNames, the Compact
            ' attempt receives that same list reference.
            If TryLoadItemNames(oSqlCn, itemNames) Then

                fromServer = PackedResource.ReadInt(2380) <> 0
                dataTimestamp = InstanceHolder39.GetValue()

                Return PackedResource.ReadInt(2384) <> 0

            End If

            Dim oCeCn As SqlCeConnection = InstanceHolder13.Create(_sqlCeConnectionString)
            If TryLoadItemNames(oCeCn, itemNames) Then

                fromServer = PackedResource.ReadInt(2388) <> 0
                dataTimestamp = _cachedTimestamp
                Return PackedResource.ReadInt(2392) <> 0

            End If

        Catch ex As Exception

            InstanceHolder023.Invoke(ex)
            Dim logLevel As Integer = PackedResource.ReadInt(2396)
            Dim logMessage As String = PackedStrings.ReadString(6107)
            Dim logArgs As Object() = New Object(PackedResource.ReadInt(2400) - 1) {}
            logArgs(PackedResource.ReadInt(2404)) = ex
            LogWriter.Write(CType(logLevel, RenleTro.Logger.LogLevel), logMessage, logArgs)
            LogFlusher.Flush()

        End Try

        dataTimestamp = DateTime.MinValue
        ' dataTimestamp of DateTime.MinValue marks the failure case for callers that check the
        ' stamp rather than the return value.
        Return PackedResource.ReadInt(2408) <> 0

    End Function

    ''' <summary>
    ''' Loads the painted items belonging to groupCode; the group code is passed unchanged to
    ''' TryLoadItems on each connection.
    ''' </summary>
    Public Function LoadPaintedItems(ByVal groupCode As String, ByRef paintedItems As List(Of PaintedItemRecord), ByRef fromServer As Boolean, ByRef dataTimestamp As DateTime) As Boolean

        Try

            Dim oSqlCn As SqlConnection = InstanceHolder009.Create(_sqlServerConnectionString)
            ' An empty match on the server counts as success or failure only according to
            ' TryLoadItems' return value, which decides whether the Compact database is consulted.
            If TryLoadItems(oSqlCn, groupCode, paintedItems) Then

                fromServer = PackedResource.ReadInt(2412) <> 0
                dataTimestamp = InstanceHolder39.GetValue()

                Return PackedResource.ReadInt(2416) <> 0

            End If

            Dim oCeCn As SqlCeConnection = InstanceHolder13.Create(_sqlCeConnectionString)
            If TryLoadItems(oCeCn, groupCode, paintedItems) Then

                fromServer = PackedResource.ReadInt(2420) <> 0
                dataTimestamp = _cachedTimestamp

                Return PackedResource.ReadInt(2424) <> 0

            End If

        Catch ex As Exception

            InstanceHolder023.Invoke(ex)
            Dim logLevel As Integer = PackedResource.ReadInt(2428)
            Dim logMessage As String = PackedStrings.ReadString(6232)
            Dim logArgs As Object() = New Object(PackedResource.ReadInt(2432) - 1) {}
            logArgs(PackedResource.ReadInt(2436)) = ex
            LogWriter.Write(CType(logLevel, RenleTro.Logger.LogLevel), logMessage, logArgs)
            LogFlusher.Flush()

        End Try

        dataTimestamp = DateTime.MinValue
        ' Shares the failure path of the other loaders: a MinValue stamp and an unassigned
        ' fromServer.
        Return PackedResource.ReadInt(2440) <> 0

    End Function

    ''' <summary>
    ''' Finds one painted item by itemCode within groupCode; unlike the other single-item lookups,
    ''' both values go to LoadPaintedItem.
    ''' </summary>
    Public Function TryFindPaintedItemByCode(ByVal itemCode As String, ByVal groupCode As String, ByRef paintedItem As PaintedItemRecord, ByRef fromServer As Boolean, ByRef dataTimestamp As DateTime) As Boolean

        Try

            Dim oSqlCn As SqlConnection = InstanceHolder009.Create(_sqlServerConnectionString)
            ' Code and group are passed in that order to both overloads of LoadPaintedItem.
            If LoadPaintedItem(oSqlCn, itemCode, groupCode, paintedItem) Then

                fromServer = PackedResource.ReadInt(2444) <> 0
                dataTimestamp = InstanceHolder39.GetValue()

                Return PackedResource.ReadInt(2448) <> 0

            End If

            Dim oCeCn As SqlCeConnection = InstanceHolder13.Create(_sqlCeConnectionString)
            If LoadPaintedItem(oCeCn, itemCode, groupCode, paintedItem) Then

                fromServer = PackedResource.ReadInt(2452) <> 0
                dataTimestamp = _cachedTimestamp

                Return PackedResource.ReadInt(2456) <> 0

            End If

        Catch ex As Exception

            InstanceHolder023.Invoke(ex)
            Dim logLevel As Integer = PackedResource.ReadInt(2460)
            Dim logMessage As String = PackedStrings.ReadString(6337)
            Dim logArgs As Object() = New Object(PackedResource.ReadInt(2464) - 1) {}
            logArgs(PackedResource.ReadInt(2468)) = ex
            LogWriter.Write(CType(logLevel, RenleTro.Logger.LogLevel), logMessage, logArgs)
            LogFlusher.Flush()

        End Try

        dataTimestamp = DateTime.MinValue
        ' Reached when neither database held a match for the code and group pair, or after an
        ' exception was logged.
        Return PackedResource.ReadInt(2472) <> 0

    End Function

#End Region

#Region "Master Item Data"

    ''' <summary>
    ''' Loads master item records through LoadMasterItemsSet1; the sibling LoadMasterRecords fills
    ''' the same record type through LoadMasterItemsSet2.
    ''' </summary>
    Public Function LoadMasterItems(ByRef masterItems As List(Of MasterItemRecord), ByRef fromServer As Boolean, ByRef dataTimestamp As DateTime) As Boolean

        Try

            Dim oSqlCn As SqlConnection = InstanceHolder009.Create(_sqlServerConnectionString)
            ' masterItems is passed ByRef so the helper can hand back a new list instance.
            If LoadMasterItemsSet1(oSqlCn, masterItems) Then

                fromServer = PackedResource.ReadInt(2476) <> 0
                dataTimestamp = InstanceHolder39.GetValue()

                Return PackedResource.ReadInt(2480) <> 0

            End If

            Dim oCeCn As SqlCeConnection = InstanceHolder13.Create(_sqlCeConnectionString)
            If LoadMasterItemsSet1(oCeCn, masterItems) Then

                fromServer = PackedResource.ReadInt(2484) <> 0
                dataTimestamp = _cachedTimestamp

                Return PackedResource.ReadInt(2488) <> 0

            End If

        Catch ex As Exception

            InstanceHolder023.Invoke(ex)
            Dim logLevel As Integer = PackedResource.ReadInt(2492)
            Dim logMessage As String = PackedStrings.ReadString(6507)
            Dim logArgs As Object() = New Object(PackedResource.ReadInt(2496) - 1) {}
            logArgs(PackedResource.ReadInt(2500)) = ex
            LogWriter.Write(CType(logLevel, RenleTro.Logger.LogLevel), logMessage, logArgs)
            LogFlusher.Flush()

        End Try

        dataTimestamp = DateTime.MinValue
        ' The caller's list is only as complete as whatever each helper left in it before failing.
        Return PackedResource.ReadInt(2504) <> 0

    End Function

    ''' <summary>
    ''' Same flow as LoadMasterItems, but the result comes from LoadMasterItemsSet2, so the two
    ''' methods can return different sets of MasterItemRecord.
    ''' </summary>
    Public Function LoadMasterRecords(ByRef masterRecords As List(Of MasterItemRecord), ByRef fromServer As Boolean, ByRef dataTimestamp As DateTime) As Boolean

        Try

            Dim oSqlCn As SqlConnection = InstanceHolder009.Create(_sqlServerConnectionString)
            ' The Set2 helper is used for both connection types, keeping the server and fallback
            ' results consistent in form.
            If LoadMasterItemsSet2(oSqlCn, masterRecords) Then

                fromServer = PackedResource.ReadInt(2508) <> 0
                dataTimestamp = InstanceHolder39.GetValue()

                Return PackedResource.ReadInt(2512) <> 0

            End If

            Dim oCeCn As SqlCeConnection = InstanceHolder13.Create(_sqlCeConnectionString)
            If LoadMasterItemsSet2(oCeCn, masterRecords) Then

                fromServer = PackedResource.ReadInt(2516) <> 0
                dataTimestamp = _cachedTimestamp

                Return PackedResource.ReadInt(2520) <> 0

            End If

        Catch ex As Exception

            InstanceHolder023.Invoke(ex)
            Dim logLevel As Integer = PackedResource.ReadInt(2524)
            Dim logMessage As String = PackedStrings.ReadString(6630)
            Dim logArgs As Object() = New Object(PackedResource.ReadInt(2528) - 1) {}
            logArgs(PackedResource.ReadInt(2532)) = ex
            LogWriter.Write(CType(logLevel, RenleTro.Logger.LogLevel), logMessage, logArgs)
            LogFlusher.Flush()

        End Try

        dataTimestamp = DateTime.MinValue
        ' Failure leaves masterRecords in whatever state the helpers produced and resets only the
        ' timestamp.
        Return PackedResource.ReadInt(2536) <> 0

    End Function

#End Region

End Class
End Namespace
