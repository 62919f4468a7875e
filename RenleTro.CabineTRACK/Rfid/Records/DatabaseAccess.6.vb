Namespace Rfid.Records
Partial Friend NotInheritable Class DatabaseAccess

    ''' <summary>
    ''' Looks up one painted-item row by two keys and fills five string fields of a
    ''' PaintedItemRecord by reading each column by name. record is Nothing when no row is found. If
    ''' reading a field throws, record is left partly filled, so only the Boolean result tells
    ''' success.
    ''' </summary>
    Private Function TryFindItemByKeys( _
        ByVal connection As System.Data.IDbConnection, _
        ByVal firstKey As String, _
        ByVal secondKey As String, _
        ByRef record _
            As RenleTro.CabineTRACK.CALVENEX.PaintedItemRecord) As Boolean

        record = Nothing


        Dim queryTemplate As String = _
            PackedStrings.ReadString(9451)

        ' Each key goes through SingletonHolder07 with its own pair of packed arguments, and
        ' QueryBuilder then combines both results with the template in firstKey, secondKey order.
        ' This is outside the Try, so an exception here reaches the caller unlogged.
        Dim query As String = _
            QueryBuilder.Invoke( _
                queryTemplate, _
                SingletonHolder07.Invoke( _
                    firstKey, _
                    PackedResource.ReadInt(3488), _
                    PackedResource.ReadInt(3492) <> 0), _
                    SingletonHolder07.Invoke( _
                        secondKey, _
                        PackedResource.ReadInt(3496), _
                        PackedResource.ReadInt(3500) <> 0))

        Dim closeConnection As Boolean = (PackedResource.ReadInt(3504) And &HFF) <> 0
        Dim reader As System.Data.IDataReader = Nothing
        Try
            ' Only a connection for which InstanceHolder53 returns the packed value is opened
            ' here. Any other connection is used as the caller left it.
            If InstanceHolder53.InvokeOn(connection) _
                = PackedResource.ReadInt(3508) Then


                ConnectionOpener.InvokeOn(connection)

                closeConnection = (PackedResource.ReadInt(3512) And &HFF) <> 0
            End If

            Dim command As System.Data.IDbCommand = _
                InstanceHolder118.InvokeOn(connection)
            InstanceHolder040.InvokeOn(command, query)


            reader = _
                InstanceHolder062.InvokeOn(command)


            ' This is a single read, so only the first matching row fills record.
            If InstanceHolder126.InvokeOn(reader) Then

                ' Each field below reads its column by name through InstanceHolder41, converts it
                ' with InstanceHolder094, then passes it to InstanceHolder12 with "" as the second
                ' argument. The same five column-name strings appear in TryFindItemByName and
                ' TryLoadItems, so a column rename has to change all three.
                record = InstanceHolder140.Invoke()

                'component item base
                record.ComponentItemBase = _
                    InstanceHolder12.Invoke( _
                        InstanceHolder094.Invoke( _
                            InstanceHolder41.InvokeOn( _
                                reader, _
                                PackedStrings.ReadString(9827))), _
                    "", _
                    PackedResource.ReadInt(3516) <> 0)


                'component item description
                record.ComponentItemDescription = _
                    InstanceHolder12.Invoke( _
                        InstanceHolder094.Invoke( _
                            InstanceHolder41.InvokeOn( _
                                reader, _
                                PackedStrings.ReadString(9862))), _
                    "", _
                    PackedResource.ReadInt(3520) <> 0)


                'parent item color
                record.ParentItemColor = _
                    InstanceHolder12.Invoke( _
                        InstanceHolder094.Invoke( _
                            InstanceHolder41.InvokeOn( _
                                reader, _
                                PackedStrings.ReadString(9911))), _
                    "", _
                    PackedResource.ReadInt(3524) <> 0)


                'parent item base
                record.ParentItemBase = _
                    InstanceHolder12.Invoke( _
                        InstanceHolder094.Invoke( _
                            InstanceHolder41.InvokeOn( _
                                reader, _
                                PackedStrings.ReadString(9942))), _
                    "", _
                    PackedResource.ReadInt(3528) <> 0)


                'parent item description
                record.ParentItemDescription = _
                    InstanceHolder12.Invoke( _
                        InstanceHolder094.Invoke( _
                            InstanceHolder41.InvokeOn( _
                                reader, _
                                PackedStrings.ReadString(9971))), _
                    "", _
                    PackedResource.ReadInt(3532) <> 0)


                ' The Finally block runs before this value reaches the caller.
                Return PackedResource.ReadInt(3536) <> 0

            End If

            ' No row matched, so record is still Nothing.
            Return PackedResource.ReadInt(3540) <> 0

        Catch ex As Exception
            InstanceHolder023.Invoke(ex)
            Dim level As Integer = PackedResource.ReadInt(3544)
            Dim message As String = PackedStrings.ReadString(5865)
            ' The bound is the packed count minus one, so the array length equals the packed
            ' count. ex is stored at the packed index.
            Dim logArgs As Object() = New Object(PackedResource.ReadInt(3548) - 1) {}
            logArgs(PackedResource.ReadInt(3552)) = ex
            LogWriter.Invoke( _
                CType(level, RenleTro.Logger.LogLevel), _
                message, _
                logArgs)

            LogFlusher.Invoke()
        Finally
            ' The reader is released before the connection is closed, and also when the caller
            ' keeps the connection open.
            If reader IsNot Nothing Then reader.Close()
            If closeConnection Then
                InstanceHolder49.InvokeOn(connection)
            End If
        End Try

        ' Reached only from the Catch block, because both paths inside the Try return earlier.
        Return PackedResource.ReadInt(3556) <> 0

    End Function

    ''' <summary>
    ''' Uses the same steps, cleanup and five-column mapping as TryFindItemByKeys, with a single
    ''' lookup value. record is Nothing when no row is found and may be partly filled after an
    ''' exception.
    ''' </summary>
    Private Function TryFindItemByName(ByVal connection As System.Data.IDbConnection, _
                                       ByVal itemName As String, _
                                       ByRef record _
                                           As RenleTro.CabineTRACK.CALVENEX.PaintedItemRecord) _
                                                As Boolean

        record = Nothing


        Dim queryTemplate As String = _
            PackedStrings.ReadString(10014)

        ' Unlike the keys in TryFindItemByKeys, itemName goes straight to InstanceHolder82 without
        ' passing through SingletonHolder07. Like the other queries, it is built outside the Try.
        Dim query As String = _
            InstanceHolder82.Invoke(queryTemplate, _
                                    itemName)

        Dim closeConnection As Boolean = (PackedResource.ReadInt(3560) And &HFF) <> 0
        Dim reader As System.Data.IDataReader = Nothing
        Try
            If InstanceHolder53.InvokeOn(connection) _
                = PackedResource.ReadInt(3564) Then


                ConnectionOpener.InvokeOn(connection)

                closeConnection = (PackedResource.ReadInt(3568) And &HFF) <> 0
            End If

            Dim command As System.Data.IDbCommand = _
                InstanceHolder118.InvokeOn(connection)
            InstanceHolder040.InvokeOn(command, query)


            reader = _
                InstanceHolder062.InvokeOn(command)


            ' Only the first returned row is used.
            If InstanceHolder126.InvokeOn(reader) Then

                record = InstanceHolder140.Invoke()

                'component item base
                record.ComponentItemBase = _
                    InstanceHolder12.Invoke( _
                        InstanceHolder094.Invoke( _
                            InstanceHolder41.InvokeOn( _
                                reader, _
                                PackedStrings.ReadString(9827))), _
                    "", _
                    PackedResource.ReadInt(3572) <> 0)


                'component item description
                record.ComponentItemDescription = _
                    InstanceHolder12.Invoke( _
                        InstanceHolder094.Invoke( _
                            InstanceHolder41.InvokeOn( _
                                reader, _
                                PackedStrings.ReadString(9862))), _
                    "", _
                    PackedResource.ReadInt(3576) <> 0)


                'parent item color
                record.ParentItemColor = _
                    InstanceHolder12.Invoke( _
                        InstanceHolder094.Invoke( _
                            InstanceHolder41.InvokeOn( _
                                reader, _
                                PackedStrings.ReadString(9911))), _
                    "", _
                    PackedResource.ReadInt(3580) <> 0)


                'parent item base
                record.ParentItemBase = _
                    InstanceHolder12.Invoke( _
                        InstanceHolder094.Invoke( _
                            InstanceHolder41.InvokeOn( _
                                reader, _
                                PackedStrings.ReadString(9942))), _
                    "", _
                    PackedResource.ReadInt(3584) <> 0)


                'parent item description
                record.ParentItemDescription = _
                    InstanceHolder12.Invoke( _
                        InstanceHolder094.Invoke( _
                            InstanceHolder41.InvokeOn( _
                                reader, _
                                PackedStrings.ReadString(9971))), _
                    "", _
                    PackedResource.ReadInt(3588) <> 0)


                Return PackedResource.ReadInt(3592) <> 0

            End If

            Return PackedResource.ReadInt(3596) <> 0

        Catch ex As Exception
            InstanceHolder023.Invoke(ex)
            Dim level As Integer = PackedResource.ReadInt(3600)
            Dim message As String = PackedStrings.ReadString(5986)
            Dim logArgs As Object() = New Object(PackedResource.ReadInt(3604) - 1) {}
            logArgs(PackedResource.ReadInt(3608)) = ex
            LogWriter.Invoke( _
                CType(level, RenleTro.Logger.LogLevel), _
                message, _
                logArgs)

            LogFlusher.Invoke()
        Finally
            If reader IsNot Nothing Then reader.Close()
            If closeConnection Then
                InstanceHolder49.InvokeOn(connection)
            End If
        End Try

        ' Reached only after the Catch block has logged.
        Return PackedResource.ReadInt(3612) <> 0

    End Function
    ''' <summary>
    ''' Runs a fixed query that takes no caller input and collects one string per row from the
    ''' column named by string 9911. The painted-item methods read that same column name into
    ''' ParentItemColor.
    ''' </summary>
    Private Function TryLoadItemNames( _
        ByVal connection As System.Data.IDbConnection, _
        ByRef itemNames As System.Collections.Generic.List(Of String)) As Boolean

        itemNames = Nothing

        Dim closeConnection As Boolean = (PackedResource.ReadInt(3616) And &HFF) <> 0
        Dim reader As System.Data.IDataReader = Nothing
        Try
            If InstanceHolder53.InvokeOn(connection) _
                = PackedResource.ReadInt(3620) Then


                ConnectionOpener.InvokeOn(connection)

                closeConnection = (PackedResource.ReadInt(3624) And &HFF) <> 0
            End If

            ' Created after the open and before the query. A failure once rows are being read
            ' therefore leaves the names added so far in the list.
            itemNames = InstanceHolder1032.Invoke()


            Dim command As System.Data.IDbCommand = _
                InstanceHolder118.InvokeOn(connection)
            InstanceHolder040.InvokeOn(command, _
                                       PackedStrings.ReadString(10344))


            reader = _
                InstanceHolder062.InvokeOn(command)


            ' Each row adds one entry, in reader order, with no duplicate check here, so a
            ' repeated value appears as many times as the rows contain it.
            Do While InstanceHolder126.InvokeOn(reader)

                InstanceHolder145.InvokeOn(itemNames, _
                                           InstanceHolder12.Invoke( _
                                                InstanceHolder094.Invoke( _
                                                    InstanceHolder41.InvokeOn(reader, _
                                                                              PackedStrings.ReadString(9911))), _
                                           "", _
                                           PackedResource.ReadInt(3628) <> 0))
            Loop

            ' Reached after the last row. When the query returns no rows, itemNames is an empty
            ' list rather than Nothing.
            Return PackedResource.ReadInt(3632) <> 0

        Catch ex As Exception
            InstanceHolder023.Invoke(ex)
            Dim level As Integer = PackedResource.ReadInt(3636)
            Dim message As String = PackedStrings.ReadString(6107)
            Dim logArgs As Object() = New Object(PackedResource.ReadInt(3640) - 1) {}
            logArgs(PackedResource.ReadInt(3644)) = ex
            LogWriter.Invoke( _
                CType(level, RenleTro.Logger.LogLevel), _
                message, _
                logArgs)

            LogFlusher.Invoke()
        Finally
            If reader IsNot Nothing Then reader.Close()
            If closeConnection Then
                InstanceHolder49.InvokeOn(connection)
            End If
        End Try

        ' Only the exception path reaches this line.
        Return PackedResource.ReadInt(3648) <> 0

    End Function

    ''' <summary>
    ''' Loads one new PaintedItemRecord per row of a base query, optionally narrowed by filterValue,
    ''' and maps the same five columns by name as TryFindItemByKeys.
    ''' </summary>
    Private Function TryLoadItems(ByVal connection As System.Data.IDbConnection, _
                                  ByVal filterValue As String, _
                                  ByRef records _
                                      As System.Collections.Generic.List(Of RenleTro.CabineTRACK.CALVENEX.PaintedItemRecord)) As Boolean

        records = Nothing

        Dim query As String = _
            PackedStrings.ReadString(10492)
        ' Only Nothing skips the filter. An empty string is not Nothing, so it is still formatted
        ' into string 10758 and joined to the base query by InstanceHolder144.
        If filterValue Is Nothing Then

        Else
            query = _
                InstanceHolder144.Invoke(query, _
                                         InstanceHolder82.Invoke( _
                                             PackedStrings.ReadString(10758), _
                                             filterValue))
        End If

        Dim closeConnection As Boolean = (PackedResource.ReadInt(3652) And &HFF) <> 0
        Dim reader As System.Data.IDataReader = Nothing
        Try
            If InstanceHolder53.InvokeOn(connection) _
                = PackedResource.ReadInt(3656) Then


                ConnectionOpener.InvokeOn(connection)

                closeConnection = (PackedResource.ReadInt(3660) And &HFF) <> 0
            End If

            ' Created after the connection is opened, so records stays Nothing if opening throws.
            ' After the query starts, an exception leaves the records already added in the list.
            records = InstanceHolder077.Invoke()

            Dim command As System.Data.IDbCommand = _
                InstanceHolder118.InvokeOn(connection)
            InstanceHolder040.InvokeOn(command, query)


            reader = _
                InstanceHolder062.InvokeOn(command)

            Do While InstanceHolder126.InvokeOn(reader)

                'add to list
                Dim record As RenleTro.CabineTRACK.CALVENEX.PaintedItemRecord

                ' Each pass creates a fresh record before its fields are set, and InstanceHolder90
                ' then adds that record to records.
                record = InstanceHolder140.Invoke()

                'component item base
                record.ComponentItemBase = _
                    InstanceHolder12.Invoke( _
                        InstanceHolder094.Invoke( _
                            InstanceHolder41.InvokeOn( _
                                reader, _
                                PackedStrings.ReadString(9827))), _
                        "", _
                        PackedResource.ReadInt(3664) <> 0)


                'component item description
                record.ComponentItemDescription = _
                    InstanceHolder12.Invoke( _
                        InstanceHolder094.Invoke( _
                            InstanceHolder41.InvokeOn( _
                                reader, _
                                PackedStrings.ReadString(9862))), _
                        "", _
                        PackedResource.ReadInt(3668) <> 0)


                'parent item color
                record.ParentItemColor = _
                    InstanceHolder12.Invoke( _
                        InstanceHolder094.Invoke( _
                            InstanceHolder41.InvokeOn( _
                                reader, _
                                PackedStrings.ReadString(9911))), _
                        "", _
                        PackedResource.ReadInt(3672) <> 0)


                'parent item base
                record.ParentItemBase = _
                    InstanceHolder12.Invoke( _
                        InstanceHolder094.Invoke( _
                            InstanceHolder41.InvokeOn( _
                                reader, _
                                PackedStrings.ReadString(9942))), _
                        "", _
                        PackedResource.ReadInt(3676) <> 0)


                'parent item description
                record.ParentItemDescription = _
                    InstanceHolder12.Invoke( _
                        InstanceHolder094.Invoke( _
                            InstanceHolder41.InvokeOn( _
                                reader, _
                                PackedStrings.ReadString(9971))), _
                        "", _
                        PackedResource.ReadInt(3680) <> 0)

                'add
                InstanceHolder90.InvokeOn(records, record)

            Loop

            ' Reached after the last row. If the query returned no rows, records is an empty list.
            Return PackedResource.ReadInt(3684) <> 0

        Catch ex As Exception
            InstanceHolder023.Invoke(ex)
            Dim level As Integer = PackedResource.ReadInt(3688)
            Dim message As String = PackedStrings.ReadString(6232)
            Dim logArgs As Object() = New Object(PackedResource.ReadInt(3692) - 1) {}
            logArgs(PackedResource.ReadInt(3696)) = ex
            LogWriter.Invoke( _
                CType(level, RenleTro.Logger.LogLevel), _
                message, _
                logArgs)

            LogFlusher.Invoke()
        Finally
            If reader IsNot Nothing Then reader.Close()
            If closeConnection Then
                InstanceHolder49.InvokeOn(connection)
            End If
        End Try

        ' Reached only after the Catch block has logged the exception.
        Return PackedResource.ReadInt(3700) <> 0

    End Function
End Class
End Namespace
