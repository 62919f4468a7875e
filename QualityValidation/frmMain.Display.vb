' Shows reader results on the validation tab, fades inventory list entries by how long ago they
' were read, and keeps the run-mode and busy flags, the status label and the start/stop buttons
' consistent with each other. SetRunMode and SetBusy store their flag and then call UpdateButtons,
' so button state always follows _runMode, _isBusy, the connection and the validator. Pass and
' fail totals build up across calls, using _inventoryTagIds so each TID is counted once. Window
' placement and settings are saved to and loaded from My.Settings.
Imports RenleTro.RFID.ThingMagic.C1G2
Imports RenleTro.CabineTRACK.CALVENEX
Imports RenleTro.RFID.EPCglobal.TDS
Imports RenleTro.RFID.ThingMagic
Imports RenleTro.Windows.Forms
Imports CabineTRACK.UI.Windows.Forms

Namespace QualityValidation
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' An empty list clears both data labels and leaves the tab at SystemColors.Control; two or
    ''' more tags show the count in gray and change no totals. The count labels are rewritten on
    ''' every call.
    ''' </summary>
    Private Sub ShowTagResults(tags As List(Of RenleTro.RFID.ThingMagic.C1G2.RFIDTag))
        Dim newTagCount As Integer
        Dim displayColor As Color = SystemColors.Control
        newTagCount = 0

        TagDataLabel.SetText(Nothing)
        ValidateFullTagDataLabel.SetText(Nothing)
        Dim ItemTag As CALVENEX96
        Dim encoding As EPCEncoding
        Dim tag As RFIDTag
        If tags.Count > 1 Then
            TagDataLabel.SetText("Too Many EPCs [" & tags.Count.ToString())
            displayColor = Color.Gray
        ElseIf tags.Count = 1 Then
            ' Turning the timer off and back on restarts its interval, so it only elapses after a
            ' gap with no single-tag read.
            InactiveTimer.Enabled = False
            InactiveTimer.Enabled = True
            tag = tags(0)
            ' newTagCount becomes 1 only on the first read of a TID, so the pass and fail counts
            ' add each physical tag once; repeat reads still recolour the tab but add 0.
            If Not _inventoryTagIds.Contains(tag.TID) Then
                _inventoryTagIds.Add(tag.TID)
                newTagCount = 1
            End If
            encoding = EPCEncoding.Parse(tag.Gen2PC, tag.EPC)
            ' EPCEncoding.Parse works from the PC word and the EPC; any encoding other than
            ' CALVENEX96 makes TryCast return Nothing and is reported as unsupported.
            ItemTag = TryCast(encoding, CALVENEX96)
            If ItemTag Is Nothing Then
                TagDataLabel.SetText("Unsupported Tag")
                displayColor = Color.Gray
                _failCount += newTagCount
            Else
                ValidateFullTagDataLabel.SetText(ItemTag.TIDAscii)
                TagDataLabel.SetText(ItemTag.ToString())
                ' The tag passes only when its item number equals _expectedValue exactly.
                If ItemTag.GetTagTypeString() = _expectedValue Then
                    _passCount += newTagCount
                    displayColor = Color.LimeGreen
                Else
                    _failCount += newTagCount
                    displayColor = Color.Gray
                End If
            End If
        End If

        ValidatePassCountLabel.SetText(_passCount.ToString())
        ValidateFailCountLabel.SetText(_failCount.ToString())
        TagValidationTab.SetBackColor(displayColor)
    End Sub

    Private Sub RefreshTagAges()
        Me.SuspendLayout()
        Dim lastReadMS As Integer
        Dim alphaValue As Integer
        Dim blueValue As Integer
        Dim greenValue As Integer
        Dim DateLastRead As DateTime
        Dim redValue As Integer
        Dim fadeRatio As Double
        ' Each item's Tag holds its last-read time; items with no Tag are skipped, and items read
        ' under 2500 ms ago keep their current colour.
        For Each tag As ListViewItem In InventoryListView.Items
            If tag.Tag Is Nothing Then Continue For
            If TypeOf tag.Tag Is DateTime Then
                DateLastRead = DirectCast(tag.Tag, DateTime)
            Else
                DateLastRead = DateTime.MinValue
            End If
            With Date.Now - DateLastRead
                lastReadMS = CInt(.TotalMilliseconds)
            End With
            If lastReadMS >= 2500 Then
                If lastReadMS > 5000 Then lastReadMS = 5000
                ' The age is clamped to 5000 ms and mapped to a 0..1 ratio. For example, 3750 ms
                ' gives 0.5, so green becomes 128-64=64 and blue becomes 255-128=127, fading from
                ' (0,128,255) towards black.
                fadeRatio = (lastReadMS - 2500) / (5000 - 2500)
                alphaValue = 255
                redValue = 0
                greenValue = 128 - CInt(Math.Round(128 * fadeRatio))
                blueValue = 255 - CInt(Math.Round(255 * fadeRatio))
                With tag
                    .ForeColor = Color.FromArgb(alphaValue, redValue, greenValue, blueValue)
                    ' At full fade the Tag is cleared, so later passes skip the item and it stays
                    ' black.
                    If lastReadMS = 5000 Then .Tag = Nothing
                End With
            End If
        Next
        Me.ResumeLayout()
    End Sub

    Private Sub ValidateRunMode()
        Dim flutter As Boolean = _runMode = RunModes.ReadTags OrElse _runMode = RunModes.ValidateTags
    End Sub

    Private Sub SetRunMode(ByVal newMode As RunModes)
        _runMode = newMode
        UpdateButtons()
    End Sub

    Private Sub SetBusy(ByVal Active As Boolean)
        _isBusy = Active
        Me.Cursor = If(_isBusy, Cursors.AppStarting, Cursors.Arrow)
        UpdateButtons()
    End Sub

    Private Sub UpdateStatusLabel()
        Dim statusText As String
        Dim connected As Boolean = False
        statusText = "No Port Detected"
        ' The port name is shown whenever a reader object exists, but the label only turns green
        ' when IsConnected is also true.
        If _reader IsNot Nothing Then
            connected = IsConnected
            statusText = _reader.PortName
        End If
        Rg900StatusLabel.Text = "Status: " & statusText
        Rg900StatusLabel.ForeColor = If(connected, Color.Black, Color.White)
        Rg900StatusLabel.BackColor = If(connected, Color.LimeGreen, Color.Gray)
    End Sub

    Private Sub UpdateButtons()
        ReadTagsStartStopButton.Text = If(_runMode = RunModes.ReadTags, "Stop", "Start")
        ' Each button is disabled while the other mode runs, and both need a connection. Validate
        ' also needs _validator.IsValid. A button reads "Stop" only while its own mode is running.
        ReadTagsStartStopButton.Enabled = _runMode <> RunModes.ValidateTags AndAlso IsConnected
        ValidateTagsStartStopButton.Text = If(_runMode = RunModes.ValidateTags, "Stop", "Start")
        ValidateTagsStartStopButton.Enabled = _runMode <> RunModes.ReadTags AndAlso IsConnected AndAlso _validator.IsValid
    End Sub

    Private Sub InitializeControlState()
        Dim state As M5eControl.CtrlState = M5eControl.CtrlState.Closed
    End Sub

    Protected Sub UpgradeMySettings()
        If My.Settings.UpgradeRequired = True Then

            My.Settings.Upgrade()
            ' The flag is cleared and saved so that Upgrade runs only once, not on every start.
            My.Settings.UpgradeRequired = False
            My.Settings.Save()
        End If
    End Sub

    Protected Sub SaveWindowState()
        If Me.WindowState = FormWindowState.Normal Then
            My.Settings.WindowPosition = Me.Location
        Else
            ' When the window is minimized or maximized, Location does not give the normal
            ' position, so RestoreBounds is stored instead.
            My.Settings.WindowPosition = Me.RestoreBounds.Location
        End If
        My.Settings.WindowState = Me.WindowState
        My.Settings.Save()
    End Sub

    Protected Sub RestoreWindowState()
        ' A saved point of (0,0) counts as empty, so the form keeps its default location.
        If Not My.Settings.WindowPosition.IsEmpty Then
            Me.Location = My.Settings.WindowPosition
        End If
        Me.WindowState = My.Settings.WindowState
    End Sub

    Private Function VerifyPassword(expectedPassword As String) As Boolean
        Dim passwordAccepted As Boolean = False
        Using passwordDialog As frmEnterPassword = New frmEnterPassword()
            ' If the dialog is cancelled, the method returns False without a message. Entered text
            ' is trimmed before it is compared.
            If passwordDialog.ShowDialog = Windows.Forms.DialogResult.OK Then
                Dim enteredPassword As String = Trim(passwordDialog.Password)

                If enteredPassword = expectedPassword Then
                    passwordAccepted = True
                Else
                    MessageBox.Show("The password is not valid.",
                                    "Invalid Password",
                                    MessageBoxButtons.OK,
                                    MessageBoxIcon.Exclamation)
                End If
            End If
        End Using

        Return passwordAccepted
    End Function

    Private Shared Sub ConfigureTextBox(textBox As TextBox)
        textBox.SuspendLayout()
        ' Turning ReadOnly off reads the editable back colour. Reapplying that colour after
        ' ReadOnly is set keeps the box from taking the read-only look.
        textBox.ReadOnly = False
        Dim normalBackColor As Color = textBox.BackColor
        textBox.ReadOnly = True
        textBox.BackColor = normalBackColor
        textBox.ResumeLayout()
    End Sub

    Private Sub OnScanningIconTick(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Each tick flips between red on white text and lime green on black. Any starting colour
        ' other than red moves to red first.
        If ScanningLabel.BackColor = Color.Red Then
            ScanningLabel.BackColor = Color.LimeGreen
            ScanningLabel.ForeColor = Color.Black
        Else
            ScanningLabel.BackColor = Color.Red
            ScanningLabel.ForeColor = Color.White
        End If
    End Sub

    Private Sub OnMenuButtonClick(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Clicks are ignored unless the run mode is Idle, so the tab cannot be switched while
        ' reading or validating.
        If _runMode <> RunModes.Idle Then Return
        Dim btn As Button = TryCast(sender, Button)
        SelectTabForButton(btn)
    End Sub
End Class
End Namespace
