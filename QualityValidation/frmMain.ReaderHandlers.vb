Imports RenleTro
Imports RenleTro.CabineTRACK.CALVENEX
Imports RenleTro.RFID.EPCglobal.TDS
Imports RenleTro.RFID.ThingMagic.C1G2
Imports M5eControl

Namespace QualityValidation
Partial Public Class frmMain
  Inherits Form

#Region "    Member Variables"

#End Region


#Region "    Handlers"

  ''' <summary>
  ''' Handles the ConnectionStatusChange event of the RFID reader.
  ''' </summary>
  ''' <param name="sender">The source of the event.</param>
  ''' <param name="e">The <see cref="StatusChangeEventArgs"/> instance containing the event data.</param>
  ''' <remarks></remarks>
  Private Sub OnStatusChanged(ByVal sender As Object, _
                              ByVal e As StatusChangeEventArgs)
    Try
      ' If we we were called asynchronusly, and we're not on our main thread, then...
      If Me.InvokeRequired Then
        ' Then invoke a call to ourselves, and return
        Dim asyncResult As IAsyncResult = Me.BeginInvoke(New EventHandler(Of StatusChangeEventArgs)(AddressOf Me.OnStatusChanged), _
            New Object() {sender, e})
      Else
        EmptyHook()
      End If
    Catch ex As Exception
      Logger.LogException(RenleTro.Logger.LogLevel.Severe, "Error handling the reader status change: {0}", ex.Message)
    End Try
  End Sub

  ''' <summary>
  ''' Handles when the extended information is retrieved.
  ''' </summary>
  ''' <param name="sender">The source of the event.</param>
  ''' <param name="e">The <see cref="ReaderInformationEventArgs"/> instance containing the event data.</param>
  ''' <remarks></remarks>
  Private Sub OnReaderInformation(ByVal sender As Object, _
                            ByVal e As ReaderInformationEventArgs)
    Try
      ' If we we were called asynchronusly, and we're not on our main thread, then...
      If Me.InvokeRequired Then
        ' Then invoke a call to ourselves, and return
        Dim asyncResult As IAsyncResult = Me.BeginInvoke(New EventHandler(Of ReaderInformationEventArgs)(AddressOf Me.OnReaderInformation), _
            New Object() {sender, e})
      End If
    Catch ex As Exception
      Logger.LogException(RenleTro.Logger.LogLevel.Severe, "Error handling the reader information: {0}", ex.Message)
    End Try
  End Sub


  ''' <summary>
  ''' Handles when tags are read by the RFID reader.
  ''' </summary>
  ''' <param name="sender">The source of the event.</param>
  ''' <param name="e">The <see cref="RFIDTagsReadEventArgs"/> instance containing the event data.</param>
  ''' <remarks></remarks>
  Private Sub OnRfidTagsRead(ByVal sender As Object, ByVal e As RFIDTagsReadEventArgs)
    Try
      ' Reader events may arrive off the UI thread. BeginInvoke queues this same handler on the
      ' form's thread and returns without waiting, so errors in the queued run are caught by that
      ' run's own Try.
      If Me.InvokeRequired Then
        'Call invoke to asynchronously call this function
        Me.BeginInvoke(New EventHandler(Of RFIDTagsReadEventArgs)(AddressOf Me.OnRfidTagsRead), _
                                New Object() {sender, e})
      Else
        ' Reads are dropped in Idle mode. Only ReadTags and ValidateReadTags use them; any other
        ' mode ignores them too.
        Select Case Me._runMode
        Case RunModes.Idle
            ' Nothing to do.
        Case RunModes.ReadTags
            AddTagRows(e.TagList)
        Case RunModes.ValidateReadTags
            RefreshTagSummary(e.TagList)
        End Select

      End If
    Catch ex As Exception
      Logger.LogException(RenleTro.Logger.LogLevel.Severe, "Error handling the read tags: {0}", ex.Message)
    End Try
  End Sub

  Private Sub OnTagWriteResponse(ByVal sender As Object, ByVal e As TagWriteResponseEventArgs)
    Try
            'If we we were called asynchronusly, and we're not on our main thread, then...
            If Me.InvokeRequired Then
                'Then invoke a call to ourselves, and return
                Dim asyncResult As IAsyncResult = Me.BeginInvoke(New EventHandler(Of TagWriteResponseEventArgs)(AddressOf Me.OnTagWriteResponse), _
                                       New Object() {sender, e})
            Else
                ' Write responses are acted on only in FormatTag mode while _isBusy is set.
                ' Responses at any other time are dropped.
                Select Case Me._runMode
                Case RunModes.FormatTag
                    If _isBusy Then
                        HandleTagWrite(e.TagRec)
                    End If
                End Select
            End If

        Catch ex As Exception
        End Try
    End Sub


#End Region


#Region "    Background Worker and classes."

    ''' <summary>
    ''' Displays the read tags.
    ''' </summary>
    ''' <param name="tagList">The tag list.</param>
    ''' <remarks></remarks>
    Private Sub AddTagRows(ByVal tagList As List(Of RFIDTag))
        Me.SuspendLayout()
        For Each thisTag As RFIDTag In tagList

            Dim eData As EPCEncoding = thisTag.EPCData

            Dim thisTagEpc As String = thisTag.EPCData.ToString

            'Look for a duplicate.
            Dim itm As ListViewItem()
            ' Rows are keyed by EPC string through item.Name, so Find locates an earlier read of
            ' the same tag.
            itm = lstTags.Items.Find(thisTagEpc, True)
            If Not (itm Is Nothing) Then
                If itm.Length > 0 Then
                    Dim existingItm As ListViewItem = itm(0)
                    Dim tagCount As ListViewItem.ListViewSubItem = existingItm.SubItems(2)
                    ' The count text is only ever written by this method as a number, so CInt
                    ' parses it. For example, "3" becomes 4.
                    Dim currCount As Int32 = CInt(tagCount.Text) + 1
                    tagCount.Text = CStr(currCount)
                    existingItm.BackColor = Color.LightGreen
                    ' Tag holds the time this row was last seen, refreshed on every repeat read.
                    existingItm.Tag = DateTime.Now

                    ' A repeat read only bumps the count. It never adds a row or changes
                    ' lblNumTags.
                    Continue For
                End If
            End If

            ' Encodings are tried in this order. An EPC matching none of them leaves the
            ' description empty.
            Dim epc As CALVENEX96 = TryCast(eData, CALVENEX96)

            Dim tagDataStr As String = ""

            If Not (epc Is Nothing) Then
                tagDataStr = epc.GetTagTypeString
            Else

                'Try an CALVENEXPlacard
                Dim plEPC As CALVENEXPlacard = TryCast(eData, CALVENEXPlacard)

                If Not (plEPC Is Nothing) Then
                    tagDataStr = String.Format("Placard: {0}", plEPC.GetTagTypeString)

                Else
                    'Try an CALVENEXEmployee
                    Dim emEPC As CALVENEXEmployee = TryCast(eData, CALVENEXEmployee)

                    If Not (emEPC Is Nothing) Then
                        tagDataStr = String.Format("Employee: {0}", emEPC.BadgeId)
                    Else

                        'Try a Bay tag
                        Dim bayTag As CALVENEXBayTag = TryCast(eData, CALVENEXBayTag)

                        If Not bayTag Is Nothing Then
                            tagDataStr = String.Format("Bay: {0}", bayTag.Bay)

                        End If
                    End If
                End If
            End If

            Dim item As New ListViewItem(New String() {thisTagEpc, tagDataStr, CStr(1)})
            item.Name = thisTagEpc
            item.BackColor = Color.LightGreen
            item.Tag = DateTime.Now
            ' Sub-items keep their own style, not the row's.
            item.UseItemStyleForSubItems = False


            ' Newest tags go to the top of the list.
            lstTags.Items.Insert(0, item)
            ' This counts distinct tags added to the list, not total reads.
            _flashCounter += 1
            lblNumTags.Text = CStr(_flashCounter)


        Next
        Me.ResumeLayout()

    End Sub

    ''' <summary>
    ''' Handles determining if a tag is a duplicate, if the tag is a CALVENEX tag.
    ''' </summary>
    ''' <param name="tagList">The tag list.</param>
    ''' <remarks></remarks>
    Private Sub RefreshTagSummary(ByVal tagList As List(Of RFIDTag))
        ' An empty tag list leaves the panel neutral and both counters unchanged.
        Dim newColor As Color = SystemColors.Control
        Dim currTagCount As Int32 = 0
        'Clear our formatting.
        lblNumTagsOnPallet.Text = Nothing
        lblEmployee.Text = Nothing

        'If they attempting to read more than one tag at a time, the error.
        If tagList.Count > 1 Then
            ' Only one tag may be scanned at a time. Several tags together show red and change
            ' neither counter nor the scanned set.
            lblNumTagsOnPallet.Text = String.Format(LocalizedStrings.TagsOnPalletNumber, CStr(tagList.Count))
            newColor = Color.Red
        ElseIf tagList.Count = 1 Then
            ' Setting False first means the True assignment always changes the value, so
            ' CheckedChanged is raised on every single-tag read.
            cbPalletListed.Checked = False
            cbPalletListed.Checked = True

            Dim itm As RFIDTag = tagList(0)

            'Only include the tag if it is not already a duplicate.
            If Not _scannedTagIds.Contains(itm.EPCData.ToString) Then
                _scannedTagIds.Add(itm.EPCData.ToString)
                currTagCount = 1
            End If


            Dim epc As CALVENEX96 = TryCast(itm.EPCData, CALVENEX96)

            ' Any encoding other than CALVENEX96 counts as a mismatch.
            If (epc Is Nothing) Then
                lblNumTagsOnPallet.Text = CStr(LocalizedStrings.TagFormatMismatch)

                newColor = Color.Red
                _countValue += currTagCount
            Else
                lblEmployee.Text = epc.FieldWorksID
                lblNumTagsOnPallet.Text = epc.GetTagTypeString

                ' Make sure the formats match
                If String.Compare(epc.GetTagTypeString, _currentItemNumber, True) = 0 Then
                    ' _initQuantity holds matches and _countValue holds mismatches, shown in
                    ' lblNumGoodTags and lblNumBadTags.
                    _initQuantity += currTagCount
                    newColor = Color.Green
                Else
                    _countValue += currTagCount
                    newColor = Color.Red
                End If
            End If
        End If

        lblNumGoodTags.Text = CStr(_initQuantity)
        lblNumBadTags.Text = CStr(_countValue)
        pnlResult.BackColor = newColor
    End Sub

#End Region

End Class
End Namespace
