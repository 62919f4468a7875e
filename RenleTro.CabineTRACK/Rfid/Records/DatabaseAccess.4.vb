Imports RenleTro
Imports RenleTro.CabineTRACK.CALVENEX
Imports RenleTro.Logger

Namespace Rfid.Records

    Partial Friend NotInheritable Class DatabaseAccess

#Region "Private Methods"

        ''' <summary> 
        ''' Loads a RFIDItemBase object from a connection. 
        ''' </summary> 
        ''' <param name="connection">The connection.</param> 
        ''' <param name="sql">The sql statement.</param> 
        ''' <param name="item">The RFIDItemBase object.</param> 
        ''' <returns>A boolean indicating success.</returns> 
        Private Function TryLoadItemBaseRecord(ByVal connection As IDbConnection, ByVal sql As String, ByRef item As RFIDItemBaseRecord) As Boolean

            'Set the output to nothing, so that if Load fails
            'but doesn't throw an exception, the values will not linger.
            item = Nothing

            'Get the column names.
            Dim names = RFIDItemBaseRecordManager.ColumnNames.RFIDItemBase
            ' The sql argument is used as a format string, and its {0} placeholder receives this
            ' comma-separated list of the 18 column names. The Select Case below matches returned
            ' field names against these same names. A column added here but not given a case is
            ' read and then ignored. A case without a column here keeps whatever default
            ' RFIDItemBaseRecord gives it.
            Dim columns = String.Format("{0}, {1}, {2}, {3}, {4}, {5}, {6}, {7}, {8}, {9}, {10}, {11}, {12}, {13}, {14}, {15}, {16}, {17}",
                 names.ItemBase,
                 names.Description,
                 names.Length,
                 names.Width,
                 names.Thickness,
                 names.Species,
                 names.SpeciesCharacteristic,
                 names.ExteriorColor,
                 names.FinishingCharacteristic,
                 names.Style,
                 names.InsertProfile,
                 names.InsertCharacteristic,
                 names.InsertLength,
                 names.InsertWidth,
                 names.InsertThickness,
                 names.ProductGroup,
                 names.SubType1,
                 names.PickLocation
             )

            'Get the formatted sql command text.
            Dim commandText = String.Format(sql, columns)

            'Store whether or not we needed to open the connection, so we know
            'whether or not we should close it.
            Dim openedConnection = False
            ' Only the first row is read, and any further rows are ignored. If an exception is
            ' raised after the record is constructed, item keeps the partly filled record while
            ' False is returned, so callers should go by the return value and not by item being
            ' non-Nothing.
            'Create the data reader.
            Dim reader As IDataReader = Nothing
            Try
                ' Only a Closed connection is opened here. A connection in any other state is used
                ' as it is, and this method never closes it, because the caller owns it.
                If ConnectionState.Closed = connection.State Then
                    'Connection is not open, so open it.
                    connection.Open()
                    'Since we had to open it, we have to close it.
                    openedConnection = True
                End If

                'Create the command.
                Dim command = connection.CreateCommand()

                'Set the command text.
                command.CommandText = commandText

                'Execute the reader.
                reader = command.ExecuteReader()

                'If there were results,
                If reader.Read() Then

                    'Construct the entity.
                    item = New RFIDItemBaseRecord()

                    'Iterate through the returned fields.
                    For i = 0 To reader.FieldCount - 1

                        'Get the current field name.
                        Dim fieldName = reader.GetName(i)

                        'Set the corresponding value.
                        Select Case fieldName

                            'When the current field name is ItemBase,
                            Case names.ItemBase

                                'Assign the value.
                                item.ItemBase = RenleTro.Entity.EntityHelper.ParseString(reader.GetValue(i), "")

                            'When the current field name is Description,
                            Case names.Description

                                'Assign the value.
                                item.Description = RenleTro.Entity.EntityHelper.ParseString(reader.GetValue(i), "")

                            'When the current field name is Length,
                            Case names.Length

                                'Assign the value.
                                item.Length = RenleTro.Entity.EntityHelper.ParseDecimal(reader.GetValue(i), Decimal.Zero)

                            'When the current field name is Width,
                            Case names.Width

                                'Assign the value.
                                item.Width = RenleTro.Entity.EntityHelper.ParseDecimal(reader.GetValue(i), Decimal.Zero)

                            'When the current field name is Thickness,
                            Case names.Thickness

                                'Assign the value.
                                item.Thickness = RenleTro.Entity.EntityHelper.ParseDecimal(reader.GetValue(i), Decimal.Zero)

                            'When the current field name is Species,
                            Case names.Species

                                'Assign the value.
                                item.Species = RenleTro.Entity.EntityHelper.ParseString(reader.GetValue(i), "")

                            'When the current field name is SpeciesCharacteristic,
                            Case names.SpeciesCharacteristic

                                'Assign the value.
                                item.SpeciesCharacteristic = RenleTro.Entity.EntityHelper.ParseString(reader.GetValue(i), Nothing)

                            'When the current field name is ExteriorColor,
                            Case names.ExteriorColor

                                'Assign the value.
                                item.ExteriorColor = RenleTro.Entity.EntityHelper.ParseString(reader.GetValue(i), "")

                            'When the current field name is FinishingCharacteristic,
                            Case names.FinishingCharacteristic

                                'Assign the value.
                                item.FinishingCharacteristic = RenleTro.Entity.EntityHelper.ParseString(reader.GetValue(i), "")

                            'When the current field name is Style,
                            Case names.Style

                                'Assign the value.
                                item.Style = RenleTro.Entity.EntityHelper.ParseString(reader.GetValue(i), "")

                            'When the current field name is InsertProfile,
                            Case names.InsertProfile

                                'Assign the value.
                                item.InsertProfile = RenleTro.Entity.EntityHelper.ParseString(reader.GetValue(i), "")

                            'When the current field name is InsertCharacteristic,
                            Case names.InsertCharacteristic

                                'Assign the value.
                                item.InsertCharacteristic = RenleTro.Entity.EntityHelper.ParseString(reader.GetValue(i), "")

                            'When the current field name is InsertLength,
                            Case names.InsertLength

                                'Assign the value.
                                item.InsertLength = RenleTro.Entity.EntityHelper.ParseDecimal(reader.GetValue(i), Decimal.Zero)

                            'When the current field name is InsertWidth,
                            Case names.InsertWidth

                                'Assign the value.
                                item.InsertWidth = RenleTro.Entity.EntityHelper.ParseDecimal(reader.GetValue(i), Decimal.Zero)

                            'When the current field name is InsertThickness,
                            Case names.InsertThickness

                                'Assign the value.
                                item.InsertThickness = RenleTro.Entity.EntityHelper.ParseDecimal(reader.GetValue(i), Decimal.Zero)

                            'When the current field name is ProductGroup,
                            Case names.ProductGroup

                                'Assign the value.
                                item.ProductGroup = RenleTro.Entity.EntityHelper.ParseString(reader.GetValue(i), "")

                            'When the current field name is SubType1,
                            Case names.SubType1

                                'Assign the value.
                                item.SubType1 = RenleTro.Entity.EntityHelper.ParseString(reader.GetValue(i), "")

                            'When the current field name is PickLocation,
                            Case names.PickLocation

                                'Assign the value.
                                item.PickLocation = RenleTro.Entity.EntityHelper.ParseString(reader.GetValue(i), "")

                        End Select

                    Next

                    'The record was successfully loaded.
                    Return True

                End If

            Catch ex As Exception

                'Log an error.
                Logger.Log(LogLevel.Error, "LoadEntity encountered an error: {0}", ex)
                ' The exception is logged and swallowed. The caller never sees it and only
                ' receives False, the same result as when no row was found.
                Logger.PrintStackTrace()
            Finally
                If reader IsNot Nothing Then reader.Close()
                ' Finally also runs on the Return True path. A connection opened by this method is
                ' therefore closed before the result reaches the caller, and a connection the
                ' caller had already opened stays open.
                If openedConnection Then
                    connection.Close()
                End If

            End Try

            ' Reached when the query returned no rows or when an error was caught. In the no-row
            ' case item is still Nothing from the reset at the top.
            Return False

        End Function

#End Region

    End Class

End Namespace
