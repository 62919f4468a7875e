' Drives the main form's lifecycle and its button handlers for a tag reader with two working
' modes. In ReadTags the reader fills an inventory list, and in ValidateReadTags it checks scanned
' tags against an item number typed by the user. OnLoad loads settings, wires the item-number
' validator, subscribes to the reader's events and connects. The shared _runMode field is what
' every start/stop handler checks, so a mode can only be entered from Idle and left back to Idle.
' Closing asks for confirmation while a mode is active, and OnClosed releases the reader and saves
' form settings.
Imports System.ComponentModel
Imports System.Text.RegularExpressions
Imports RenleTro
Imports RenleTro.Logger
Imports RenleTro.Windows.Forms

Namespace QualityValidation
Partial Public Class frmMain
    Inherits Form

#Region "Event Overides"
    ''' <summary>
    ''' Base loading runs first, then UI text, settings and logging. _runMode, _inventoryTagIds and
    ''' the event handlers are all set up before Connect, so anything the reader raises after
    ''' connecting finds the form ready.
    ''' </summary>
    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)

        VersionLabel.Text = NAString.FormatString("Ver: {0}", My.Application.Info.Version)

        Call ApplyLanguage()
        Call LoadFormSettings()

        sysLog.WriteToLogFile()

        ' Startup goes on whether settings load or not. The reader's port and antennas are still
        ' read from sysSettings below.
        If sysSettings.Load Then
            sysLog.WriteLog(My.Resources.LG_LoadSettingSuccess)
        Else
            sysLog.WriteLog(My.Resources.LG_LoadSettingFailed)
        End If

        ' The start entry records "Admin" or "Normal" according to IsAdmin.
        sysLog.WriteLog(LogLevel.Info, My.Resources.LG_ProgramStart, If(IsAdmin, "Admin", "Normal"))


        _validator = New FormValidator
        AddHandler _validator.ControlValidated, AddressOf ApplyValidationState
        ' ValidateItemNum checks the item number box. Each validation raises ControlValidated,
        ' which sends the result to ApplyValidationState and so enables or disables the validation
        ' start button.
        _validator.SetValidatorFor(ValidateItemNumberTextBox, Nothing, AddressOf ValidateItemNum, True)

        TagDataLabel.Text = Nothing
        ValidateFullTagDataLabel.Text = Nothing
        ' Both counters show LCSTR_NA until BeginItemEntry resets them to 0 at the first
        ' validation scan.
        ValidatePassCountLabel.Text = LCSTR_NA
        ValidateFailCountLabel.Text = LCSTR_NA

        _inventoryTagIds = New List(Of String)

        Call UpdateButtons()

        Call UpdateStatusLabel()

        _runMode = RunModes.Idle

        _reader = M5eControl.Instance

        AddHandler _reader.ConnectionStatusChanged, AddressOf OnConnectionStatusChanged
        AddHandler _reader.ReaderInformationChange, AddressOf OnReaderInformationChanged
        AddHandler _reader.StatusChange, AddressOf OnCtrlStateChanged

        AddHandler _reader.RFIDTagsRead, AddressOf OnRfidTagsRead
        AddHandler _reader.RFIDTagRead, AddressOf OnRfidTagRead


        _reader.ComPort = sysSettings.ComPort

        _reader.Antenna = RFID.ThingMagic.Antennas.Ant1

        _reader.Antenna = sysSettings.Antennas

        ' Connect is the last reader step, so connection and status events reach handlers that are
        ' already attached.
        _reader.Connect()

        Call SelectTabForButton(MenuValidationButton)

    End Sub


    ''' <summary>
    ''' Confirmation is only asked for when a mode is active. Closing from Idle passes straight
    ''' through.
    ''' </summary>
    Protected Overrides Sub OnClosing(ByVal e As CancelEventArgs)
        MyBase.OnClosing(e)

        If _runMode <> RunModes.Idle Then
            Dim sConfirmMsg As String
            ' ReadTags picks one resource text, and any other active mode uses the validation
            ' text.
            Dim sModeName As String = If(_runMode = RunModes.ReadTags, My.Resources.ValidMain_CT_ConfirmStopBarcodeReadMode, My.Resources.ValidMain_CT_ConfirmStopTagValidationMode)

            sConfirmMsg = NAString.FormatString(My.Resources.ValidMain_CT_ConfirmStopMode, sModeName)

            Select Case MessageBox.Show(sConfirmMsg, Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                Case System.Windows.Forms.DialogResult.Yes
                    Select Case _runMode
                        Case RunModes.ValidateReadTags
                        Case RunModes.ReadTags
                    End Select

                Case Else
                    ' Any answer other than Yes cancels the close, so the form stays open in its
                    ' current mode.
                    e.Cancel = True
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Runs only after a close that was not cancelled. The reader instance is released, if one was
    ''' assigned, before form settings are saved.
    ''' </summary>
    Protected Overrides Sub OnClosed(ByVal e As EventArgs)
        MyBase.OnClosed(e)

        If _reader IsNot Nothing Then
            _reader.ClearInstance()
        End If

        Call SaveFormSettings()
    End Sub
#End Region

#Region "Property on this page"
    ''' <summary>
    ''' Stays False until OnLoad assigns _reader, so clicks that arrive earlier are ignored.
    ''' </summary>
    Private ReadOnly Property IsConnected As Boolean
        Get
            If _reader Is Nothing Then
                Return False
            Else : Return _reader.IsConnected
            End If
        End Get
    End Property

#End Region

#Region "Control Events"
    ''' <summary>
    ''' Each click while no validation scan runs flips the mode. An Idle click starts reading and
    ''' moves to ReadTags, and the next click stops reading and moves back to Idle.
    ''' </summary>
    Private Sub OnReadTagsStartStopClick(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' While disconnected the click does nothing and the mode stays as it was.
        If Not IsConnected Then Exit Sub

        Select Case _runMode
            Case RunModes.Idle
                HandleIdleState()

            ' During a validation scan a click only re-enables the start/stop button and leaves
            ' the reader running.
            Case RunModes.ValidateReadTags
                ValidateTagsStartStopButton.Enabled = True

            Case RunModes.ReadTags
                Call HandleReadTagsState()

        End Select
    End Sub

    ''' <summary>
    ''' Clears only the visible list and its counter. The run mode and _inventoryTagIds are left
    ''' unchanged.
    ''' </summary>
    Private Sub OnClearInventoryClick(ByVal sender As System.Object, ByVal e As System.EventArgs)
        InventoryListView.Items.Clear()
        _readTagCount = 0
        ReadTagCountLabel.Text = _readTagCount.ToString()
    End Sub

    ''' <summary>
    ''' The mode is set before reading starts. The 500 ms timer calls RefreshTagAges through
    ''' OnInventoryColorTick for as long as the read runs.
    ''' </summary>
    Private Sub HandleIdleState()
        If _runMode <> RunModes.Idle Then Exit Sub

        SetRunMode(RunModes.ReadTags)
        InventoryColorTimer.Interval = 500
        InventoryColorTimer.Enabled = True
        _reader.StartReading(0)
    End Sub

    ''' <summary>
    ''' Undoes HandleIdleState in reverse order: the timer stops, reading stops, and only then does
    ''' the mode return to Idle.
    ''' </summary>
    Private Sub HandleReadTagsState()
        If _runMode <> RunModes.ReadTags Then Exit Sub

        InventoryColorTimer.Enabled = False
        _reader.StopReading(0)
        SetRunMode(RunModes.Idle)
    End Sub

    Private Sub OnInventoryColorTick(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Call RefreshTagAges()
    End Sub

    ''' <summary>
    ''' From Idle a click starts validation, and during ReadTags it disables this button. During
    ''' validation it stops the scan.
    ''' </summary>
    Private Sub OnValidateTagsStartStopClick(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If Not IsConnected Then Exit Sub

        Select Case _runMode
            Case RunModes.Idle
                Call BeginItemEntry()

            Case RunModes.ReadTags
                ValidateTagsStartStopButton.Enabled = False

            Case RunModes.ValidateReadTags
                Call HandleValidateReadTags()

        End Select
    End Sub

    ''' <summary>
    ''' The expected value is captured once, and the box is then disabled so it cannot change
    ''' mid-scan. Counters and the collected tag ids start from zero for each scan.
    ''' </summary>
    Private Sub BeginItemEntry()
        If _runMode <> RunModes.Idle Then Exit Sub

        _expectedValue = ValidateItemNumberTextBox.Text
        _passCount = 0
        _failCount = 0
        _inventoryTagIds.Clear()
        ValidatePassCountLabel.Text = _passCount.ToString()
        ValidateFailCountLabel.Text = _failCount.ToString()

        SetRunMode(RunModes.ValidateReadTags)
        ValidateItemNumberTextBox.Enabled = False
        ScanningIconTimer.Enabled = True
        _reader.StartReading(0)
        InactiveTimer.Enabled = True
    End Sub

    Private Sub HandleValidateReadTags()
        ' The inactive timer is stopped before the mode check, so it is turned off even when no
        ' validation scan is running.
        InactiveTimer.Enabled = False
        If _runMode <> RunModes.ValidateReadTags Then Exit Sub

        ScanningIconTimer.Enabled = False
        _reader.StopReading(0)
        ScanningLabel.BackColor = SystemColors.Control
        ScanningLabel.ForeColor = SystemColors.ControlText
        ValidateItemNumberTextBox.Enabled = True
        TagDataLabel.Text = Nothing
        ValidateFullTagDataLabel.Text = Nothing
        TagValidationTab.BackColor = SystemColors.Control
        SetRunMode(RunModes.Idle)
    End Sub

    ''' <summary>
    ''' Both arguments are ignored. The button is enabled only when the reader is connected and
    ''' every control on the validator is valid. For example, a valid entry while disconnected still
    ''' leaves the button off.
    ''' </summary>
    Private Sub ApplyValidationState(ByVal ctrl As Control, ByVal isValid As Boolean)
        ValidateTagsStartStopButton.Enabled = IsConnected AndAlso _validator.IsValid
    End Sub

    ''' <summary>
    ''' Returns False for empty text before any pattern is tried.
    ''' </summary>
    Protected Function ValidateItemNum(ByVal Ctrl As Control) As Boolean
        Dim sValue As String

        If String.IsNullOrEmpty(Ctrl.Text) Then
            Return False
        End If

        ' If a prefix pattern matches, the two or three leading digits are stripped and written
        ' back to the box, so the box shows the value that is finally checked.
        sValue = Ctrl.Text.Trim()

        ' The two-digit pattern is tested first, so if both prefix patterns match, only two
        ' characters are removed.
        If Regex.IsMatch(sValue, TagIdTwoDigitPrefixPattern) Then
            sValue = sValue.Substring(2)
            Ctrl.Text = sValue
        ElseIf Regex.IsMatch(sValue, TagIdThreeDigitPrefixPattern) Then
            sValue = sValue.Substring(3)
            Ctrl.Text = sValue
        End If

        ' Only the value after any stripping must match TagIdPattern.
        If Regex.IsMatch(sValue, TagIdPattern) Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' The menu opens down and to the right, 30 pixels below the menu button's left edge, with the
    ''' point converted to screen coordinates.
    ''' </summary>
    Private Sub ShowContextMenu(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim p As Drawing.Point

        p = New Drawing.Point(0, 30)

        MenuContextStrip.Show(MenuButton.PointToScreen(p), ToolStripDropDownDirection.BelowRight)

    End Sub

#End Region

End Class
End Namespace
