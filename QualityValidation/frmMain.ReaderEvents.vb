' Handles the reader control's events and the options dialog for the main form, and routes each
' batch of read tags by run mode: in ReadTags mode into the inventory list, in ValidateReadTags
' mode to ShowTagResults. Each reader callback first checks InvokeRequired and re-posts itself
' with BeginInvoke, so the form's controls are only touched on the UI thread. Most handlers wrap
' their work in Try blocks that log the message and play an error sound. The options handler
' compares the printer setting before and after the dialog, then rebuilds the reader connection
' from the saved settings. AddReadTags keys list rows by a tag description, so repeat reads raise
' a count instead of adding rows.
Option Strict On

Imports QualityValidation.SharedClasses
Imports CabineTRACK.ACT.Rendalia.Dispatch.DataTypes
Imports CabineTRACK.ACT.Rendalia.Dispatch
Imports RenleTro.Logger

Namespace QualityValidation
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "Read Tags"


    Private Sub OnOptionsClick(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' When the password check fails the handler returns before the dialog is built, so no
        ' settings or reader state change.
        If Not VerifyPassword(My.Settings.OptionsPassword) Then
            Exit Sub
        End If
        ' The second argument is True only while the run mode is ValidateReadTags.
        Dim Options As frmOptions = New frmOptions(_reader, _runMode = RunModes.ValidateReadTags)
        Try

            ' The printer setting is captured before the dialog so that DoneWithPrinter and the
            ' log entries run only when the user actually flipped UsePrinter.
            Dim oldSettingsUsePrinter As Boolean = My.Settings.UsePrinter
            Options.ShowDialog()
            If oldSettingsUsePrinter <> My.Settings.UsePrinter Then
                GlobalPrinter.DoneWithPrinter()
                If My.Settings.UsePrinter Then
                    SessionLog.Log(LogLevel.Info, LogStrings.ReaderOptionsPrinterEnabled)
                Else
                    SessionLog.Log(LogLevel.Info, LogStrings.ReaderOptionsPrinterDisabled)
                End If
                SessionLog.Log(LogLevel.Info, "", If(My.Settings.UsePrinter, "", ""))
            End If

            'Save successful(?). Update the reader state as necessary.
            If _reader.IsConnected Then
                ' A connected reader is dropped when the form reports no connection or the live
                ' reader no longer matches CurrentReader, so the block below reconnects it with
                ' the new configuration.
                If Not IsConnected OrElse Not Config.IsCurrentReaderConfigurationValid(_reader.ReaderInfo, My.Settings.CurrentReader, True) Then
                    _reader.Disconnect(False)
                End If
            End If
            ' This is reached both when the reader was never connected and when it was just
            ' disconnected above.
            If Not _reader.IsConnected Then
                _reader.ApplyConfiguration(My.Settings.CurrentReader)
                _reader.Connect()
            End If
            ' Read power is applied on every dialog close, whether or not a reconnect happened.
            _reader.SetReadPower(My.Settings.ReaderPower)
        Finally
            ' Dispose runs even when ShowDialog or the reconnect steps throw.
            If (Options IsNot Nothing) Then
                Options.Dispose()
            End If
        End Try
    End Sub

    Private Sub OnFormShutdown(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.Close()
    End Sub

    Private Sub OnConnectionStatusChanged(ByVal Connected As Boolean)
        Try
            If InvokeRequired Then
                ' The reader control fires events in non-UI threads.  We will marshal those
                ' calls up to the UI thread here.
                Dim del As New M5eControl.ConnectionStatusChangedDelegate(AddressOf OnConnectionStatusChanged)
                ' BeginInvoke does not wait, so the reader thread returns at once; the posted call
                ' re-enters with InvokeRequired False and does the UI updates.
                BeginInvoke(del, New Object() {Connected})
                Return
            End If
            ' The status label, buttons and run mode are refreshed in this order each time the
            ' connection flips.
            UpdateStatusLabel()
            UpdateButtons()
            ValidateRunMode()
        Catch ex As Exception
            SessionLog.Log(LogLevel.Error, "", ex.Message)
            PlayErrorSound()
        End Try

    End Sub

    ''' <summary>
    ''' Occurs when the CabineTRACK's connection state changes or when CabineTRACK CONTROLLERS state changes.
    ''' </summary>
    Private Sub OnCtrlStateChanged(ByVal Ctrl As M5eControl, ByVal CtrlState As M5eControl.CtrlState)
        Try
            If InvokeRequired Then
                ' The reader control fires events in non-UI threads.  We will marshal those
                ' calls up to the UI thread here.
                Dim del As New M5eControl.StatusChangeDelegate(AddressOf OnCtrlStateChanged)
                BeginInvoke(del, New Object() {Ctrl, CtrlState})
                Return
            End If
            ' Every controller state change rebuilds the control state on the UI thread; the
            ' arguments are not used past the marshalling step.
            InitializeControlState()
        Catch ex As Exception
            SessionLog.Log(LogLevel.Error, "", ex.Message)
            PlayErrorSound()
        End Try
    End Sub

    Private Sub OnReaderInformationChanged(ByVal Ctrl As M5eControl, ByVal Info As RenleTro.RFID.ThingMagic.ReaderInformation)
        Try
            ' Once on the UI thread this handler does nothing further with the information.
            If InvokeRequired Then
                ' The reader control fires events in non-UI threads.  We will marshal those
                ' calls up to the UI thread here.
                Dim del As New M5eControl.ReaderInformationChangeDelegate(AddressOf OnReaderInformationChanged)
                BeginInvoke(del, New Object() {Ctrl, Info})
                Return
            End If
        Catch ex As Exception
            SessionLog.Log(LogLevel.Error, "", ex.Message)
            PlayErrorSound()
        End Try
    End Sub

    Private Sub OnRfidTagsRead(ByVal Ctrl As M5eControl, ByVal Tags As List(Of RenleTro.RFID.ThingMagic.C1G2.RFIDTag))
        Try
            If InvokeRequired Then
                ' The reader control fires events in non-UI threads.  We will marshal those
                ' calls up to the UI thread here.
                Dim del As New M5eControl.RFIDTagsReadDelegate(AddressOf OnRfidTagsRead)
                BeginInvoke(del, New Object() {Ctrl, Tags})
                Return
            End If
            ' Idle discards the batch, and a run mode with no matching case is ignored in the same
            ' way.
            Select Case _runMode
                Case RunModes.Idle
                    Return
                Case RunModes.ReadTags
                    AddReadTags(Tags)
                Case RunModes.ValidateReadTags
                    ShowTagResults(Tags)
            End Select
        Catch ex As Exception
            SessionLog.Log(LogLevel.Error, "", ex.Message)
            PlayErrorSound()
        End Try
    End Sub

    Private Sub OnRfidTagRead(ByVal Ctrl As M5eControl, ByVal Tag As RenleTro.CabineTRACK.CALVENEX.CALVENEX96)
        ' This handler only marshals; on the UI thread it does nothing, and it has no Try block
        ' around BeginInvoke.
        If InvokeRequired Then
            ' The reader control fires events in non-UI threads.  We will marshal those
            ' calls up to the UI thread here.
            Dim del As New M5eControl.RFIDTagReadDelegate(AddressOf OnRfidTagRead)
            BeginInvoke(del, New Object() {Ctrl, Tag})
        End If
    End Sub

    Private Sub AddReadTags(ByVal Tags As List(Of RenleTro.RFID.ThingMagic.C1G2.RFIDTag))

        ' Layout is suspended for the whole batch so adding or updating many rows does not
        ' relayout the list once per tag.
        Me.SuspendLayout()
        Dim TagDataDesc As String
        For Each Tag As RenleTro.RFID.ThingMagic.C1G2.RFIDTag In Tags
            ' Parse returns Nothing when the PC and EPC form no known encoding; the description
            ' then falls back to the raw PC and EPC strings.
            Dim type As RenleTro.RFID.EPCglobal.TDS.EPCEncoding = EPCEncoding.Parse(Tag.Gen2PC, Tag.EPC)
            If type IsNot Nothing Then
                TagDataDesc = type.ToString()
            Else
                TagDataDesc = Tag.Gen2PC.ToString("") & "" & Tag.EPCString
            End If
            ' Find matches on the item Name, which is set to TagDataDesc when a row is added, so
            ' two reads with the same description land on the same row.
            Dim FirstItem As ListViewItem() = InventoryListView.Items.Find(TagDataDesc, True)
            If FirstItem IsNot Nothing AndAlso FirstItem.Length > 0 Then
                ' One item was found matching the tag's EPC.
                Dim item As ListViewItem = FirstItem(0)

                Dim FoundCountSubItem As ListViewItem.ListViewSubItem = item.SubItems(2)

                ' Column 2 holds the read count as text; a row showing "3" becomes "4".
                Dim TagCount As Integer = CInt(item.SubItems(2).Text) + 1
                FoundCountSubItem.Text = TagCount.ToString()
                ' The green colour and the timestamp in Tag mark when the row was last seen.
                item.BackColor = Color.LightGreen
                item.Tag = Now
            Else
                ' UNKNOWN ITEM

                Dim CALVENEX96Tag As RenleTro.CabineTRACK.CALVENEX.CALVENEX96 = TryCast(type, RenleTro.CabineTRACK.CALVENEX.CALVENEX96)
                ' This stays empty when the encoding is none of the four CALVENEX kinds, including
                ' when no encoding was found.
                Dim RFIDTagDesc As String = ""
                Dim RFIDTag As RenleTro.CabineTRACK.CALVENEX.RFIDItemBaseRecord = Nothing
                ' The encoding is tried as each CALVENEX kind in turn, and the first cast that
                ' succeeds supplies the description text.
                If CALVENEX96Tag IsNot Nothing Then
                    RFIDTagDesc = CALVENEX96Tag.ConvertToString()
                Else
                    Dim Placard As RenleTro.CabineTRACK.CALVENEX.CALVENEXPlacard = TryCast(type, RenleTro.CabineTRACK.CALVENEX.CALVENEXPlacard)
                    If Placard IsNot Nothing Then
                        RFIDTagDesc = String.Format("PLACARD (({0}))", Placard.ConvertToString())
                    Else
                        Dim Employee As RenleTro.CabineTRACK.CALVENEX.CALVENEXEmployee = TryCast(type, RenleTro.CabineTRACK.CALVENEX.CALVENEXEmployee)
                        If Employee IsNot Nothing Then
                            RFIDTagDesc = String.Format("EMPLOYEE (({0}))", Employee.ConvertToString())
                        Else
                            Dim BayTag As RenleTro.CabineTRACK.CALVENEX.CALVENEXBayTag = TryCast(type, RenleTro.CabineTRACK.CALVENEX.CALVENEXBayTag)
                            If BayTag IsNot Nothing Then
                                RFIDTagDesc = String.Format("BAYTAG (({0}))", BayTag.ConvertToString())
                            End If
                        End If
                    End If
                End If
                ' A new row starts with a count of 1 in the same column that repeat reads
                ' increment.
                Dim FoundCount As Integer = 1
                Dim ItemStrings() As String = {TagDataDesc, RFIDTagDesc, FoundCount.ToString()}
                Dim Item As ListViewItem = New ListViewItem(ItemStrings)
                Item.Name = TagDataDesc
                Item.BackColor = Color.LightGreen
                Item.Tag = Now
                ' Each new row is added checked.
                Item.Checked = True
                ' Inserting at index 0 keeps the newest tags at the top of the list.
                InventoryListView.Items.Insert(0, Item)
                ' Increment the total tags read.
                _readTagCount += 1
                ' _readTagCount counts distinct rows added, not total reads, because repeat reads
                ' only raise the row's own count.
                ReadTagCountLabel.Text = _readTagCount.ToString()
            End If
        Next
        ' Layout resumes once the whole batch has been handled.
        Me.ResumeLayout()
    End Sub


#End Region

End Class
End Namespace
