Imports RenleTro.CabineTRACK.CALVENEX

Namespace Rfid.Records
Partial Friend NotInheritable Class DatabaseAccess
    ''' <summary>
    ''' Reads at most one row for itemCode and copies each recognized column into a new
    ''' RFIDItemBaseRecord, and also fills resultCode from one column. record stays Nothing when no
    ''' row comes back. After an exception in the column loop it can be left partly filled, so
    ''' callers should go by the returned Boolean and not by record.
    ''' </summary>
    Private Function TryLoadItemRecord( _
        ByVal connection As IDbConnection, _
        ByVal itemCode As String, _
        ByRef record As RFIDItemBaseRecord, _
        ByRef resultCode As Byte _
    ) As Boolean

        ' Reset the result code.
        resultCode = CByte(PackedResource.ReadInt(3172) And &HFF)

        ' Clear the record by default.
        record = Nothing

        'Create the select statement given the parameter name.
        Dim template As String = PackedStrings.ReadString(8666)
        ' itemCode first passes through SingletonHolder07 with two packed arguments, and
        ' InstanceHolder82 then combines that result with the template. The query is built before
        ' the Try, so an exception from these helpers goes straight to the caller and is not
        ' logged here.
        Dim sql As String = InstanceHolder82.CallStatic(template, SingletonHolder07.CallStatic(itemCode, PackedResource.ReadInt(3176), PackedResource.ReadInt(3180) <> 0))

        'Get whether we should close the connection on exit of this function.
        Dim closeConnection As Boolean = (PackedResource.ReadInt(3184) And &HFF) <> 0

        Dim reader As IDataReader = Nothing
        Try

            ' The connection is opened here only when the value InstanceHolder53 returns for it
            ' equals the packed constant. Any other connection is used in the state the caller
            ' left it.
            If CInt(InstanceHolder53.CallInstance(connection)) = PackedResource.ReadInt(3188) Then

                ConnectionOpener.CallInstance(connection)
                ' closeConnection is overwritten only on this path, so the Finally block closes
                ' the connection only when this method did the opening. If ConnectionOpener
                ' throws, the flag keeps its earlier value.
                closeConnection = (PackedResource.ReadInt(3192) And &HFF) <> 0

            End If

            Dim command As IDbCommand = InstanceHolder118.CallInstance(connection)
            InstanceHolder040.CallInstance(command, sql)

            ' The reader is assigned before any row is read, so the Finally block can close it on
            ' every later path, including an exception in the column loop.
            reader = InstanceHolder062.CallInstance(command)

            ' This is a single read, not a loop, so only the first row is used and any further
            ' rows the query returns are ignored.
            If InstanceHolder126.CallInstance(reader) Then

                ' record exists from this point on. An exception while the columns are read leaves
                ' it partly filled while the method takes the exception path.
                record = ItemBaseRecordFactory.CallStatic()

                ' VB evaluates the end and step of a For loop once, at entry, so ColumnCounter is
                ' read a single time. Columns are visited by position, and each column's name
                ' decides which field it fills, so the order of columns in the query does not
                ' matter.
                For column As Integer = PackedResource.ReadInt(3196) To ColumnCounter.CallInstance(reader) - PackedResource.ReadInt(3200) Step PackedResource.ReadInt(3408)

                    Dim columnName As String = SharedHolder02.CallInstance(reader, column)

                    ' The ElseIf chain stops at the first name that compares equal. A column whose
                    ' name matches no branch is skipped without error, and the field it would have
                    ' filled keeps the value ItemBaseRecordFactory gave it.
                    If TextComparer.CallStatic(columnName, PackedStrings.ReadString(8060), PackedResource.ReadInt(3204) <> 0) = PackedResource.ReadInt(3208) Then

                        ' String fields go through InstanceHolder94 and then InstanceHolder12 with
                        ' "" as the second argument. The size fields below use InstanceHolder008
                        ' with 0D in that place instead.
                        record.ItemBase = InstanceHolder12.CallStatic(InstanceHolder94.CallStatic(ColumnValueReader.CallInstance(reader, column)), "", PackedResource.ReadInt(3212) <> 0)

                    ElseIf TextComparer.CallStatic(columnName, PackedStrings.ReadString(8077), PackedResource.ReadInt(3216) <> 0) = PackedResource.ReadInt(3220) Then

                        record.Description = InstanceHolder12.CallStatic(InstanceHolder94.CallStatic(ColumnValueReader.CallInstance(reader, column)), "", PackedResource.ReadInt(3224) <> 0)

                    ElseIf TextComparer.CallStatic(columnName, PackedStrings.ReadString(8100), PackedResource.ReadInt(3228) <> 0) = PackedResource.ReadInt(3232) Then

                        ' Length, Width, Thickness and the three Insert sizes all follow this
                        ' Decimal pattern through InstanceHolder008, each with 0D as its second
                        ' argument.
                        record.Length = InstanceHolder008.CallStatic(InstanceHolder94.CallStatic(ColumnValueReader.CallInstance(reader, column)), 0D)

                    ElseIf TextComparer.CallStatic(columnName, PackedStrings.ReadString(8113), PackedResource.ReadInt(3236) <> 0) = PackedResource.ReadInt(3240) Then

                        record.Width = InstanceHolder008.CallStatic(InstanceHolder94.CallStatic(ColumnValueReader.CallInstance(reader, column)), 0D)

                    ElseIf TextComparer.CallStatic(columnName, PackedStrings.ReadString(8124), PackedResource.ReadInt(3244) <> 0) = PackedResource.ReadInt(3248) Then

                        record.Thickness = InstanceHolder008.CallStatic(InstanceHolder94.CallStatic(ColumnValueReader.CallInstance(reader, column)), 0D)

                    ElseIf TextComparer.CallStatic(columnName, PackedStrings.ReadString(8143), PackedResource.ReadInt(3252) <> 0) = PackedResource.ReadInt(3256) Then

                        record.Species = InstanceHolder12.CallStatic(InstanceHolder94.CallStatic(ColumnValueReader.CallInstance(reader, column)), "", PackedResource.ReadInt(3260) <> 0)

                    ElseIf TextComparer.CallStatic(columnName, PackedStrings.ReadString(8158), PackedResource.ReadInt(3264) <> 0) = PackedResource.ReadInt(3268) Then

                        ' Unlike every other string field here, SpeciesCharacteristic passes
                        ' Nothing instead of "" as the second argument to InstanceHolder12. Keep
                        ' this difference in mind before making the branches uniform.
                        record.SpeciesCharacteristic = InstanceHolder12.CallStatic(InstanceHolder94.CallStatic(ColumnValueReader.CallInstance(reader, column)), Nothing, PackedResource.ReadInt(3272) <> 0)

                    ElseIf TextComparer.CallStatic(columnName, PackedStrings.ReadString(8201), PackedResource.ReadInt(3276) <> 0) = PackedResource.ReadInt(3280) Then

                        record.ExteriorColor = InstanceHolder12.CallStatic(InstanceHolder94.CallStatic(ColumnValueReader.CallInstance(reader, column)), "", PackedResource.ReadInt(3284) <> 0)

                    ElseIf TextComparer.CallStatic(columnName, PackedStrings.ReadString(8228), PackedResource.ReadInt(3288) <> 0) = PackedResource.ReadInt(3292) Then

                        record.FinishingCharacteristic = InstanceHolder12.CallStatic(InstanceHolder94.CallStatic(ColumnValueReader.CallInstance(reader, column)), "", PackedResource.ReadInt(3296) <> 0)

                    ElseIf TextComparer.CallStatic(columnName, PackedStrings.ReadString(8275), PackedResource.ReadInt(3300) <> 0) = PackedResource.ReadInt(3304) Then

                        record.Style = InstanceHolder12.CallStatic(InstanceHolder94.CallStatic(ColumnValueReader.CallInstance(reader, column)), "", PackedResource.ReadInt(3308) <> 0)

                    ElseIf TextComparer.CallStatic(columnName, PackedStrings.ReadString(8286), PackedResource.ReadInt(3312) <> 0) = PackedResource.ReadInt(3316) Then

                        record.InsertProfile = InstanceHolder12.CallStatic(InstanceHolder94.CallStatic(ColumnValueReader.CallInstance(reader, column)), "", PackedResource.ReadInt(3320) <> 0)

                    ElseIf TextComparer.CallStatic(columnName, PackedStrings.ReadString(8313), PackedResource.ReadInt(3324) <> 0) = PackedResource.ReadInt(3328) Then

                        record.InsertCharacteristic = InstanceHolder12.CallStatic(InstanceHolder94.CallStatic(ColumnValueReader.CallInstance(reader, column)), "", PackedResource.ReadInt(3332) <> 0)

                    ElseIf TextComparer.CallStatic(columnName, PackedStrings.ReadString(8354), PackedResource.ReadInt(3336) <> 0) = PackedResource.ReadInt(3340) Then

                        record.InsertLength = InstanceHolder008.CallStatic(InstanceHolder94.CallStatic(ColumnValueReader.CallInstance(reader, column)), 0D)

                    ElseIf TextComparer.CallStatic(columnName, PackedStrings.ReadString(8379), PackedResource.ReadInt(3344) <> 0) = PackedResource.ReadInt(3348) Then

                        record.InsertWidth = InstanceHolder008.CallStatic(InstanceHolder94.CallStatic(ColumnValueReader.CallInstance(reader, column)), 0D)

                    ElseIf TextComparer.CallStatic(columnName, PackedStrings.ReadString(8402), PackedResource.ReadInt(3352) <> 0) = PackedResource.ReadInt(3356) Then

                        record.InsertThickness = InstanceHolder008.CallStatic(InstanceHolder94.CallStatic(ColumnValueReader.CallInstance(reader, column)), 0D)

                    ElseIf TextComparer.CallStatic(columnName, PackedStrings.ReadString(8433), PackedResource.ReadInt(3360) <> 0) = PackedResource.ReadInt(3364) Then

                        record.ProductGroup = InstanceHolder12.CallStatic(InstanceHolder94.CallStatic(ColumnValueReader.CallInstance(reader, column)), "", PackedResource.ReadInt(3368) <> 0)

                    ElseIf TextComparer.CallStatic(columnName, PackedStrings.ReadString(8458), PackedResource.ReadInt(3372) <> 0) = PackedResource.ReadInt(3376) Then

                        record.SubType1 = InstanceHolder12.CallStatic(InstanceHolder94.CallStatic(ColumnValueReader.CallInstance(reader, column)), "", PackedResource.ReadInt(3380) <> 0)

                    ElseIf TextComparer.CallStatic(columnName, PackedStrings.ReadString(8475), PackedResource.ReadInt(3384) <> 0) = PackedResource.ReadInt(3388) Then

                        record.PickLocation = InstanceHolder12.CallStatic(InstanceHolder94.CallStatic(ColumnValueReader.CallInstance(reader, column)), "", PackedResource.ReadInt(3392) <> 0)

                    ElseIf TextComparer.CallStatic(columnName, PackedStrings.ReadString(9052), PackedResource.ReadInt(3396) <> 0) = PackedResource.ReadInt(3400) Then

                        ' If no column carries this name, resultCode keeps the value set at the
                        ' top of the method. CByte raises an overflow for a value outside 0 to
                        ' 255, and that overflow lands in the Catch below.
                        resultCode = CByte(ByteConverter.CallStatic(InstanceHolder94.CallStatic(ColumnValueReader.CallInstance(reader, column)), PackedResource.ReadInt(3404)))

                    End If

                Next

                ' A Return inside the Try still runs the Finally block, so the reader and any
                ' connection opened here are closed before the caller gets the result.
                Return PackedResource.ReadInt(3412) <> 0

            End If

            ' Reached when the query returned no row. record is still Nothing and resultCode still
            ' holds its reset value.
            Return PackedResource.ReadInt(3416) <> 0

        Catch ex As Exception

            ' InstanceHolder023 receives the exception before the log entry is built.
            InstanceHolder023.CallStatic(ex)
            Dim level As Integer = PackedResource.ReadInt(3420)
            Dim message As String = PackedStrings.ReadString(5488)
            ' VB declares arrays by their upper bound, so subtracting one makes the array exactly
            ' as long as the packed count. ex then goes into the packed index as the message
            ' argument.
            Dim args(PackedResource.ReadInt(3424) - 1) As Object
            args(PackedResource.ReadInt(3428)) = ex
            LogWriter.CallStatic(CType(level, RenleTro.Logger.LogLevel), message, args)
            LogFlusher.CallStatic()

            Return PackedResource.ReadInt(3432) <> 0

        Finally
            ' The reader is closed before the connection, so a connection the caller keeps open is
            ' not left with an active reader on it.
            If reader IsNot Nothing Then reader.Close()

            If closeConnection Then

                InstanceHolder49.CallInstance(connection)

            End If

        End Try

    End Function

    ''' <summary>
    ''' Follows the same build, open, read and cleanup steps as TryLoadItemRecord but creates no
    ''' record. It reads only the first row's value for the column named by string 9052, and fetches
    ''' it by name with InstanceHolder41 instead of scanning the columns.
    ''' </summary>
    Private Function TryReadFlag( _
        ByVal connection As IDbConnection, _
        ByVal itemCode As String, _
        ByRef resultCode As Byte _
    ) As Boolean

        ' Reset the result code.
        resultCode = CByte(PackedResource.ReadInt(3436) And &HFF)

        'Create the select statement given the parameter name.
        Dim template As String = PackedStrings.ReadString(9075)
        ' Built before the Try, as in TryLoadItemRecord, so a failure while building the query is
        ' not caught or logged by this method.
        Dim sql As String = InstanceHolder82.CallStatic(template, SingletonHolder07.CallStatic(itemCode, PackedResource.ReadInt(3440), PackedResource.ReadInt(3444) <> 0))

        'Get whether we should close the connection on exit of this function.
        Dim closeConnection As Boolean = (PackedResource.ReadInt(3448) And &HFF) <> 0

        Dim reader As IDataReader = Nothing
        Try

            If CInt(InstanceHolder53.CallInstance(connection)) = PackedResource.ReadInt(3452) Then

                ConnectionOpener.CallInstance(connection)
                closeConnection = (PackedResource.ReadInt(3456) And &HFF) <> 0

            End If

            Dim command As IDbCommand = InstanceHolder118.CallInstance(connection)
            InstanceHolder040.CallInstance(command, sql)

            reader = InstanceHolder062.CallInstance(command)

            If InstanceHolder126.CallInstance(reader) Then

                ' This is the same column name that TryLoadItemRecord matches for its resultCode,
                ' converted through ByteConverter and CByte in the same way.
                resultCode = CByte(ByteConverter.CallStatic(InstanceHolder94.CallStatic(InstanceHolder41.CallInstance(reader, PackedStrings.ReadString(9052))), PackedResource.ReadInt(3460)))

                Return PackedResource.ReadInt(3464) <> 0

            End If

            ' No row came back, so resultCode keeps the value from the top of the method.
            Return PackedResource.ReadInt(3468) <> 0

        Catch ex As Exception

            InstanceHolder023.CallStatic(ex)
            Dim level As Integer = PackedResource.ReadInt(3472)
            Dim message As String = PackedStrings.ReadString(5624)
            Dim args(PackedResource.ReadInt(3476) - 1) As Object
            args(PackedResource.ReadInt(3480)) = ex
            LogWriter.CallStatic(CType(level, RenleTro.Logger.LogLevel), message, args)
            LogFlusher.CallStatic()

            Return PackedResource.ReadInt(3484) <> 0

        Finally
            ' The reader is closed before the connection, for the same reason as in
            ' TryLoadItemRecord.
            If reader IsNot Nothing Then reader.Close()

            If closeConnection Then

                InstanceHolder49.CallInstance(connection)

            End If

        End Try

    End Function

End Class
End Namespace
