#Region "Imports"

Imports RenleTro.CabineTRACK

#End Region

Namespace Rfid.Records
Partial Friend NotInheritable Class DatabaseAccess

#Region "Private Class Members"

#Region "Public Functions: General Tracking & Utility Functions"

    ''' <summary>
    ''' Two sources are tried in turn. The connection built from _sqlServerConnectionString goes
    ''' first, and the one built from _sqlCeConnectionString is used only when LoadMasterItemsSet3
    ''' reports failure for the first. On each path, fromServer and the return value come from
    ''' stored PackedResource integers compared with zero, so the stored entries decide those flags.
    ''' </summary>
    Public Function TryLoadMasterItems(ByRef masterItems As List(Of CALVENEX.MasterItemRecord), ByRef fromServer As Boolean, ByRef timestamp As Date) As Boolean

        Try

            Dim serverConnection As SqlClient.SqlConnection = InstanceHolder009.Invoke(Me._sqlServerConnectionString)
            If Me.LoadMasterItemsSet3(serverConnection, masterItems) Then
                fromServer = PackedResource.ReadInt(2540) <> 0
                timestamp = InstanceHolder39.Invoke()
                Return PackedResource.ReadInt(2544) <> 0
            Else
                Dim localConnection As SqlServerCe.SqlCeConnection = InstanceHolder13.Invoke(Me._sqlCeConnectionString)
                If Me.LoadMasterItemsSet3(localConnection, masterItems) Then
                    fromServer = PackedResource.ReadInt(2548) <> 0
                    ' The fallback path reports the cached field _cachedTimestamp and does not
                    ' call InstanceHolder39, so timestamp is only as current as that field.
                    timestamp = Me._cachedTimestamp
                    Return PackedResource.ReadInt(2552) <> 0
                End If
            End If

        Catch ex As Exception

            InstanceHolder023.Invoke(ex)
            Dim level As Integer = PackedResource.ReadInt(2556)
            Dim message As String = PackedStrings.ReadString(6764)
            Dim logArgs As Object() = New Object(PackedResource.ReadInt(2560) - 1) {}
            ' ex is stored at an index read from PackedResource, so that index must be below the
            ' array length read just above, or the Catch block itself throws.
            logArgs(PackedResource.ReadInt(2564)) = ex
            LogWriter.Invoke(CType(level, RenleTro.Logger.LogLevel), message, logArgs)
            LogFlusher.Invoke()
        End Try

        ' This point is reached when both loads report failure or an exception was caught. Only
        ' timestamp is reset here. masterItems keeps whatever the calls above left in it, and
        ' fromServer is not assigned.
        timestamp = Nothing
        Return PackedResource.ReadInt(2568) <> 0

    End Function

    ''' <summary>
    ''' This follows the same two-source order as TryLoadMasterItems but goes through the
    ''' TryLoadMasterItems overload that takes an IDbConnection. Both typed connections implement
    ''' IDbConnection, so the casts succeed. This method reads its own set of stored flag and
    ''' message entries.
    ''' </summary>
    Public Function TryLoadMasterItemsAny(ByRef masterItems As List(Of CALVENEX.MasterItemRecord), ByRef fromServer As Boolean, ByRef timestamp As Date) As Boolean

        Try

            Dim serverConnection As SqlClient.SqlConnection = InstanceHolder009.Invoke(Me._sqlServerConnectionString)
            If Me.TryLoadMasterItems(CType(serverConnection, IDbConnection), masterItems) Then
                fromServer = PackedResource.ReadInt(2572) <> 0
                timestamp = InstanceHolder39.Invoke()
                Return PackedResource.ReadInt(2576) <> 0
            Else
                Dim localConnection As SqlServerCe.SqlCeConnection = InstanceHolder13.Invoke(Me._sqlCeConnectionString)
                If Me.TryLoadMasterItems(CType(localConnection, IDbConnection), masterItems) Then
                    fromServer = PackedResource.ReadInt(2580) <> 0
                    timestamp = Me._cachedTimestamp
                    Return PackedResource.ReadInt(2584) <> 0
                End If
            End If

        Catch ex As Exception

            InstanceHolder023.Invoke(ex)
            Dim level As Integer = PackedResource.ReadInt(2588)
            Dim message As String = PackedStrings.ReadString(6900)
            Dim logArgs As Object() = New Object(PackedResource.ReadInt(2592) - 1) {}
            logArgs(PackedResource.ReadInt(2596)) = ex
            LogWriter.Invoke(CType(level, RenleTro.Logger.LogLevel), message, logArgs)
            LogFlusher.Invoke()
        End Try

        timestamp = Nothing
        Return PackedResource.ReadInt(2600) <> 0

    End Function

#End Region

#Region "Private Functions: Report Based Functions"

    Private Function LoadBadgeUser(ByVal connection As IDbConnection, ByVal badgeNumber As String, ByRef user As CALVENEX.CALVENEXUser) As Boolean
        Dim sqlTemplate As String = PackedStrings.ReadString(7023)
        Dim sqlText As String = InstanceHolder82.Invoke(sqlTemplate, badgeNumber)
        ' The flag starts from a stored value masked to its low byte. It is reassigned only when
        ' the connection is opened below, and the Finally block uses it to decide whether to call
        ' InstanceHolder49.
        Dim closeConnection As Boolean = (PackedResource.ReadInt(2604) And &HFF) <> 0

        Dim reader As IDataReader = Nothing
        Try

            ' The connection is opened through ConnectionOpener only when the InstanceHolder53
            ' result equals the stored case value. A connection in any other state is used as it
            ' is.
            Select Case CInt(InstanceHolder53.Run(connection))
                Case PackedResource.ReadInt(2608)
                    ConnectionOpener.Run(connection)
                    closeConnection = (PackedResource.ReadInt(2612) And &HFF) <> 0
            End Select

            Dim command As IDbCommand = InstanceHolder118.Run(connection)
            InstanceHolder40.Run(command, sqlText)
            reader = InstanceHolder62.Run(command)

            ' Only the first row is read. user is assigned only when a row exists, so on every
            ' other path the caller's value is left unchanged.
            If InstanceHolder126.Run(reader) Then
                user = CalvenexUserFactory.Invoke()
                ' Each column is fetched by a stored name and passed through InstanceHolder94 and
                ' then InstanceHolder12 with "" as the second argument. BadgeNumber, EmployeeName
                ' and ReadLocation all follow the same chain.
                user.BadgeNumber = InstanceHolder12.Invoke(InstanceHolder94.Invoke(InstanceHolder41.Run(reader, PackedStrings.ReadString(7371))), "", PackedResource.ReadInt(2616) <> 0)
                user.EmployeeName = InstanceHolder12.Invoke(InstanceHolder94.Invoke(InstanceHolder41.Run(reader, PackedStrings.ReadString(7396))), "", PackedResource.ReadInt(2620) <> 0)
                user.ReadLocation = InstanceHolder12.Invoke(InstanceHolder94.Invoke(InstanceHolder41.Run(reader, PackedStrings.ReadString(7423))), "", PackedResource.ReadInt(2624) <> 0)
                Return PackedResource.ReadInt(2628) <> 0
            End If

        Catch ex As Exception

            InstanceHolder023.Invoke(ex)
            Dim level As Integer = PackedResource.ReadInt(2632)
            Dim message As String = PackedStrings.ReadString(7448)
            Dim logArgs As Object() = New Object(PackedResource.ReadInt(2636) - 1) {}
            logArgs(PackedResource.ReadInt(2640)) = ex
            LogWriter.Invoke(CType(level, RenleTro.Logger.LogLevel), message, logArgs)
            LogFlusher.Invoke()
        Finally
            ' This Finally also runs on the successful return path, so the reader is closed, and
            ' the connection may be closed, before the result reaches the caller.
            If reader IsNot Nothing Then reader.Close()

            If closeConnection Then
                InstanceHolder49.Run(connection)
            End If
        End Try

        Return PackedResource.ReadInt(2644) <> 0

    End Function

    Public Function TryReadColumnValue(ByVal connection As IDbConnection, ByVal lookupValue As String, ByRef result As String) As Boolean

        Dim sqlTemplate As String = PackedStrings.ReadString(7561)
        ' result is preset before any database work, so this stored string is what the caller
        ' receives when no row is found or an error is caught.
        result = PackedStrings.ReadString(7699)
        ' lookupValue passes through SingletonHolder07 with two stored arguments before it is
        ' placed into the SQL template by InstanceHolder82.
        Dim sqlText As String = InstanceHolder82.Invoke(sqlTemplate, SingletonHolder07.Invoke(lookupValue, PackedResource.ReadInt(2648), PackedResource.ReadInt(2652) <> 0))
        Dim closeConnection As Boolean = PackedResource.ReadInt(2656) <> 0

        Dim reader As IDataReader = Nothing
        Try

            Select Case CInt(InstanceHolder53.Run(connection))
                Case PackedResource.ReadInt(2660)
                    ConnectionOpener.Run(connection)
                    closeConnection = PackedResource.ReadInt(2664) <> 0
            End Select

            Dim command As IDbCommand = InstanceHolder118.Run(connection)
            InstanceHolder40.Run(command, sqlText)
            reader = InstanceHolder62.Run(command)

            ' The inner Try covers only reading the first row. Its Finally passes the reader to
            ' SharedHolder05, and the outer Finally then calls Close on the same reader, so both
            ' steps run once the reader exists.
            Try

                If InstanceHolder126.Run(reader) Then
                    result = ValueConverter.Run(InstanceHolder73.Invoke(InstanceHolder41.Run(reader, PackedStrings.ReadString(7706))))
                    Return PackedResource.ReadInt(2668) <> 0
                End If

            Catch ex As Exception

                InstanceHolder023.Invoke(ex)
                Dim level As Integer = PackedResource.ReadInt(2672)
                Dim message As String = PackedStrings.ReadString(7735)
                Dim logArgs As Object() = New Object(PackedResource.ReadInt(2676) - 1) {}
                logArgs(PackedResource.ReadInt(2680)) = ex
                LogWriter.Invoke(CType(level, RenleTro.Logger.LogLevel), message, logArgs)
                LogFlusher.Invoke()
            Finally

                SharedHolder05.Run(reader)
            End Try

        Catch ex As Exception

            ' The outer Catch handles failures in opening, building or executing the command. It
            ' logs a different stored message from the inner Catch, so the two failure points show
            ' up separately in the log.
            InstanceHolder023.Invoke(ex)
            Dim level As Integer = PackedResource.ReadInt(2684)
            Dim message As String = PackedStrings.ReadString(7848)
            Dim logArgs As Object() = New Object(PackedResource.ReadInt(2688) - 1) {}
            logArgs(PackedResource.ReadInt(2692)) = ex
            LogWriter.Invoke(CType(level, RenleTro.Logger.LogLevel), message, logArgs)
            LogFlusher.Invoke()
        Finally
            If reader IsNot Nothing Then reader.Close()
        End Try

        ' This point is reached when there was no row or an error was caught in either Catch.
        ' result then still holds the preset string, unless the failure came after its assignment.
        Return PackedResource.ReadInt(2696) <> 0

    End Function

#End Region

#End Region

End Class
End Namespace
