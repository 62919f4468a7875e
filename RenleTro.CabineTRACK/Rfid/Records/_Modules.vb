Option Compare Text

Imports RenleTro

Namespace Rfid.Records
Partial Friend NotInheritable Class DatabaseAccess

    ''' <summary>
    ''' Returns True only after every row is read. On failure it returns False, and records is
    ''' Nothing if the open failed, or a partly filled list if reading failed.
    ''' </summary>
    Private Function TryReadItemRecords(ByVal connection As IDbConnection, ByRef records As List(Of RenleTro.CabineTRACK.CALVENEX.RFIDItemBaseRecord)) As Boolean
        records = Nothing
        ' Columns are matched by name below, so their order in the table does not matter. Columns
        ' with no matching property are ignored.
        Const query As String = "Select * From RFIDItemBase"
        Dim openedHere As Boolean = False
        Dim reader As IDataReader = Nothing
        Try
            'Open the connection if it is in the wrong state
            If connection.State = ConnectionState.Closed Then
                'Oops, what happened?
                connection.Open()
                ' This is set only after Open succeeds, so a failed open never leads to a Close in
                ' the Finally block.
                openedHere = True
            End If

            'At this point we have an item base object to hold our result
            records = New List(Of RenleTro.CabineTRACK.CALVENEX.RFIDItemBaseRecord)

            'At this point we have an open and a datareader should be able to run the select statement with it and return the datareader we use
            'to populate the record set. Let's try to do it
            Dim command As IDbCommand = connection.CreateCommand()
            command.CommandText = query
            reader = command.ExecuteReader()

            'Now build the records
            While reader.Read()
                'Get a new record
                Dim record As RenleTro.CabineTRACK.CALVENEX.RFIDItemBaseRecord = New RenleTro.CabineTRACK.CALVENEX.RFIDItemBaseRecord()

                'Loop through the record and build the record using property paths
                For index As Integer = 0 To reader.FieldCount - 1
                    Dim columnName As String = reader.GetName(index)
                    ' Option Compare Text makes these name tests case-insensitive. A column
                    ' missing from the table leaves that property at its default.
                    If columnName = "ItemBase" Then
                        ' A DBNull in a text column becomes an empty string.
                        record.ItemBase = System.Convert.ToString(reader.Item(index))
                    ElseIf columnName = "Description" Then
                        record.Description = System.Convert.ToString(reader.Item(index))
                    ElseIf columnName = "Length" Then
                        ' A DBNull in a numeric column throws InvalidCastException, and then the
                        ' whole load fails.
                        record.Length = System.Convert.ToDecimal(reader.Item(index))
                    ElseIf columnName = "Width" Then
                        record.Width = System.Convert.ToDecimal(reader.Item(index))
                    ElseIf columnName = "Thickness" Then
                        record.Thickness = System.Convert.ToDecimal(reader.Item(index))
                    ElseIf columnName = "Species" Then
                        record.Species = System.Convert.ToString(reader.Item(index))
                    ElseIf columnName = "SpeciesCharacteristic" Then
                        record.SpeciesCharacteristic = System.Convert.ToString(reader.Item(index))
                    ElseIf columnName = "ExteriorColor" Then
                        record.ExteriorColor = System.Convert.ToString(reader.Item(index))
                    ElseIf columnName = "FinishingCharacteristic" Then
                        record.FinishingCharacteristic = System.Convert.ToString(reader.Item(index))
                    ElseIf columnName = "Style" Then
                        record.Style = System.Convert.ToString(reader.Item(index))
                    ElseIf columnName = "InsertProfile" Then
                        record.InsertProfile = System.Convert.ToString(reader.Item(index))
                    ElseIf columnName = "InsertCharacteristic" Then
                        record.InsertCharacteristic = System.Convert.ToString(reader.Item(index))
                    ElseIf columnName = "InsertLength" Then
                        record.InsertLength = System.Convert.ToDecimal(reader.Item(index))
                    ElseIf columnName = "InsertWidth" Then
                        record.InsertWidth = System.Convert.ToDecimal(reader.Item(index))
                    ElseIf columnName = "InsertThickness" Then
                        record.InsertThickness = System.Convert.ToDecimal(reader.Item(index))
                    ElseIf columnName = "ProductGroup" Then
                        record.ProductGroup = System.Convert.ToString(reader.Item(index))
                    ElseIf columnName = "SubType1" Then
                        record.SubType1 = System.Convert.ToString(reader.Item(index))
                    ElseIf columnName = "PickLocation" Then
                        record.PickLocation = System.Convert.ToString(reader.Item(index))
                    End If
                Next

                'Add the record
                records.Add(record)
            End While


            'return a success
            Return True

        Catch ex As Exception
            ' The exception is logged and not rethrown, so the caller only sees False.
            Call Logger.WriteLine(Logger.LogLevel.NORMAL, "Exception raised when reading item base: {0}", ex)

        Finally
            If reader IsNot Nothing Then reader.Close()
            ' A connection the caller passed in already open is left open for the caller.
            If openedHere Then
                'We opened the connection in this method
                connection.Close()
            End If

        End Try

        'Return a failure
        Return False
    End Function

End Class
End Namespace
