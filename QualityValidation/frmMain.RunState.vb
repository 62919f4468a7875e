' Option Compare Text makes every string comparison here ignore case, including the Select Case
' keys in SelectButton and the hash comparison in CheckPassword. A timer handler moves the form
' through its run modes whenever the reader is ready. Other handlers recolor the antenna list by
' age, validate item numbers against regular expressions and switch tab pages from the antenna
' buttons. Window position is persisted through My.Settings. The methods share _runMode, _isBusy,
' _activeMenuButton, _deviceControl and _tagManager, and both SetRunMode and SetBusy store their
' new value before calling EnableControls so that it sees the change.
Option Compare Text

Imports System.Text.RegularExpressions
Imports Sentinels

Namespace QualityValidation
Partial Public Class frmMain
    Inherits Form

#Region "RFID / Simulation"

    ''' <summary>
    ''' Recolors each antenna row from the age of the DateTime in its Tag. A Tag that is not a
    ''' DateTime is aged from DateTime.MinValue. Layout is suspended around the loop so the list
    ''' relays out once.
    ''' </summary>
    Private Sub RefreshListViewDurations()
        Me.SuspendLayout()
        For Each item As ListViewItem In lstvAntennas.Items
            If item.Tag IsNot Nothing Then
                Dim lastValidated As DateTime = If(TypeOf item.Tag Is DateTime, DirectCast(item.Tag, DateTime), DateTime.MinValue)
                Dim span As TimeSpan = (DateTime.Now - lastValidated)
                ' The elapsed time is capped at Integer.MaxValue before CInt, so an age measured
                ' from DateTime.MinValue does not overflow.
                Dim elapsed As Integer = CInt(Math.Min(span.TotalMilliseconds, Integer.MaxValue))

                ' Below the first threshold the row color is left as it is. Above the second
                ' threshold, elapsed is clamped, so the color stops changing.
                If elapsed >= ResourceData.ReadInt32(2808) Then
                    If elapsed > ResourceData.ReadInt32(2812) Then
                        elapsed = ResourceData.ReadInt32(2816)
                    End If
                    ' The multiple grows linearly with elapsed, and only green and blue are
                    ' reduced by it, while alpha and red stay fixed.
                    Dim multiple As Double = (elapsed - ResourceData.ReadInt32(2820)) / ResourceData.ReadDouble(2824)
                    Dim alpha As Integer = ResourceData.ReadInt32(2832)
                    Dim red As Integer = ResourceData.ReadInt32(2836)
                    Dim green As Integer = ResourceData.ReadInt32(2840) - CInt(ResourceData.ReadDouble(2844) * multiple)
                    Dim blue As Integer = ResourceData.ReadInt32(2852) - CInt(ResourceData.ReadDouble(2856) * multiple)
                    item.BackColor = Color.FromArgb(alpha, red, green, blue)
                    ' Once elapsed reaches the clamped value, the Tag is cleared, so later
                    ' refreshes skip the row and it keeps its final color.
                    If elapsed = ResourceData.ReadInt32(2864) Then
                        item.Tag = Nothing
                    End If
                End If
            End If
        Next
        Me.ResumeLayout()
    End Sub

    Private Sub ComputeRunState()
    End Sub

    ''' <summary>
    ''' Sets the application to a new run mode.
    ''' </summary>
    ''' <param name="mode">The new mode to set the application to.</param>
    ''' <remarks></remarks>
    Private Sub SetRunMode(ByVal mode As RunModes)
        _runMode = mode

        EnableControls()
    End Sub

    ''' <summary>
    ''' Does nothing until the reader is ready. Idle starts tag initialization, TagInitialization
    ''' resets the read state, and ReadTags sets tmrRead. ComputeRunState then runs after any of
    ''' these.
    ''' </summary>
    Private Sub OnStateTick(ByVal sender As Object, ByVal e As EventArgs)
        If IsReaderReady Then
            Select Case _runMode
                Case RunModes.Idle
                    BeginTagInitialization()
                Case RunModes.TagInitialization
                    ResetReadState(ResourceData.ReadInt32(3000) <> 0)
                Case RunModes.ReadTags
                    tmrRead.Enabled = ResourceData.ReadInt32(3004) <> 0
            End Select
            ComputeRunState()
        End If
    End Sub

    Private Sub OnTagChanged(ByVal sender As Object, ByVal e As EventArgs)
        If _deviceControl IsNot Nothing Then
            ' Needs a device control and one specific run mode, compared as an integer, before the
            ' current tag is pushed to the form.
            If CInt(_runMode) = ResourceData.ReadInt32(3008) Then
                SetCurrentTag(_tagManager.CurrentTag)
            End If
        End If
    End Sub

    Private Sub RefreshTagList()
        ' Unlike OnTagChanged, this pushes the current tag regardless of run mode or device.
        SetCurrentTag(_tagManager.CurrentTag)
    End Sub

    Private Sub EmptyHook()
    End Sub

    ''' <summary>
    ''' Empty text is decided by a fixed flag. Otherwise the trimmed text loses a fixed number of
    ''' leading characters if it matches either prefix pattern, and the first match wins. The
    ''' control's text is rewritten only when the result matches the final pattern; a failing value
    ''' stays as typed.
    ''' </summary>
    Protected Function ValidateItemNum(ByVal Ctrl As Control) As Boolean
        Dim isValid As Boolean
        If String.IsNullOrEmpty(Ctrl.Text) Then
            isValid = ResourceData.ReadInt32(3012) <> 0
        Else
            Dim itemNumber As String = Ctrl.Text.Trim()
            If Regex.IsMatch(itemNumber, StringTable.ReadString(5040)) Then
                itemNumber = itemNumber.Substring(ResourceData.ReadInt32(3016))
            ElseIf Regex.IsMatch(itemNumber, StringTable.ReadString(5091)) Then
                itemNumber = itemNumber.Substring(ResourceData.ReadInt32(3020))
            End If
            If Regex.IsMatch(itemNumber, StringTable.ReadString(5142)) Then
                Ctrl.Text = itemNumber
                isValid = ResourceData.ReadInt32(3024) <> 0
            Else
                isValid = ResourceData.ReadInt32(3028) <> 0
            End If
        End If
        Return isValid
    End Function

#End Region

#Region " Window State Persistence "

    Protected Sub UpgradeMySettings()
        ' Upgrade runs only while UpgradeNotRun is False. Setting it True and saving makes later
        ' calls skip the upgrade.
        If Not My.Settings.UpgradeNotRun Then
            ' Upgrade to get the last settings from previous version.
            My.Settings.Upgrade()

            My.Settings.UpgradeNotRun = True
            My.Settings.Save()
        End If
    End Sub

    Protected Sub SaveWindowState()
        ' When maximized or minimized, Location is not the normal-state position, so RestoreBounds
        ' supplies that position instead.
        If Me.WindowState = FormWindowState.Normal Then
            My.Settings.Location = Me.Location
        Else
            My.Settings.Location = Me.RestoreBounds.Location
        End If
        My.Settings.WindowState = Me.WindowState

        My.Settings.Save()
    End Sub

    Protected Sub RestoreWindowState()
        ' Not sure if the test for an invalid position is needed, but it won't hurt.
        If Not My.Settings.Location.IsEmpty Then
            Me.Location = My.Settings.Location
        End If
        ' Location is applied before WindowState, so a form restored maximized returns to the
        ' saved spot when un-maximized.
        Me.WindowState = My.Settings.WindowState
    End Sub

#End Region

#Region " Utility Functions "

    Private Function CheckPassword(ByVal password As String) As Boolean
        Dim isOk As Boolean = ResourceData.ReadInt32(2924) <> 0


        Using frm As New frmEnterPassword
            If frm.ShowDialog() = DialogResult.OK Then
                ' The entered text is hashed and compared with the password argument. Under Option
                ' Compare Text, digests that differ only in letter case still match. A cancelled
                ' dialog returns the initial value with no message.
                If ComputeMD5Hash(frm.txtPassword.Text) = password Then
                    isOk = ResourceData.ReadInt32(2936) <> 0
                Else
                    MessageBox.Show(My.Resources.GenericStrings.IncorrectPwd, My.Resources.GenericStrings.InvalidCredentialsTitle, MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
            End If
        End Using


        Return isOk
    End Function

    Private Shared Sub StyleTextBox(ByVal textBox As TextBox)
        textBox.SuspendLayout()
        ' BackColor is read between the two ReadOnly assignments and written back after the
        ' second, so the box keeps the background produced by the first assignment.
        textBox.ReadOnly = ResourceData.ReadInt32(2948) <> 0
        Dim bg As Color = textBox.BackColor
        textBox.ReadOnly = ResourceData.ReadInt32(2952) <> 0
        textBox.BackColor = bg
        textBox.ResumeLayout()
    End Sub

#End Region

#Region " Antenna Button "
    Private Sub OnButtonClick(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Clicks count only while _runMode is zero. TryCast yields Nothing for a sender that is
        ' not a Button, and SelectButton then only resets the images.
        If _runMode = 0 Then
            Dim clicked As Button = TryCast(sender, Button)
            SelectButton(clicked)
        End If
    End Sub

    ''' <summary>
    ''' All three antenna buttons get the default image before the selected one is highlighted. The
    ''' tab changes only when the selection differs from _activeMenuButton.
    ''' </summary>
    Private Sub SelectButton(ByVal selected As Button)
        btnCurrentAntenna.BackgroundImage = My.Resources.SecondAntennaDefault
        btnPrevAntenna.BackgroundImage = My.Resources.SecondAntennaDefault
        btnNextAntenna.BackgroundImage = My.Resources.SecondAntennaDefault

        If selected IsNot Nothing Then
            selected.BackgroundImage = My.Resources.ActiveButtonDefault
            If _activeMenuButton IsNot selected Then
                Dim strKey As String = CStr(selected.Tag)

                Select Case strKey
                    Case "0P.19"
                        tabMain.SelectedIndex = ResourceData.ReadInt32(2968)
                    Case "1P.19"
                        tabMain.SelectedIndex = ResourceData.ReadInt32(2972)
                    Case StringTable.ReadString(2519)
                        If CanReadTags() Then
                            tabMain.SelectedIndex = ResourceData.ReadInt32(2976)
                        Else
                            ' Whichever answer is chosen, the highlight reverts to the previous
                            ' active button, and selected is reassigned so _activeMenuButton stays
                            ' the same.
                            Dim result As DialogResult = MessageBox.Show(My.Resources.GenericStrings.ReaderNonClockHand, My.Resources.GenericStrings.ControlNonClockHandPosition, MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1, MessageBoxOptions.DefaultDesktopOnly)
                            selected.BackgroundImage = My.Resources.SecondAntennaDefault
                            _activeMenuButton.BackgroundImage = My.Resources.ActiveButtonDefault
                            selected = _activeMenuButton
                        End If
                End Select
                _activeMenuButton = selected
            End If
        End If
    End Sub

    Private Function CanReadTags() As Boolean
        ' Tags are allowed whenever the reader is not ready; a ready reader also needs a tag
        ' manager.
        If IsReaderReady Then
            Return _tagManager IsNot Nothing
        Else
            Return True
        End If
    End Function
#End Region

#Region " Controls State Maintenance "

    Private Sub SetBusy(ByVal busy As Boolean)
        _isBusy = busy
        Me.Cursor = If(_isBusy, Cursors.WaitCursor, Cursors.Default)
        EnableControls()
    End Sub

    Private Sub ApplyConnectionStatus()
        ' These defaults apply without a device control. With one, readiness and text come from
        ' IsReaderReady and the device's ToString.
        Dim ready As Boolean = ResourceData.ReadInt32(2880) <> 0
        Dim status As String = StringTable.ReadString(4730)
        If _deviceControl IsNot Nothing Then
            ready = IsReaderReady
            status = _deviceControl.ToString()
        End If
        lblMode.Text = StringTable.ReadString(4737) & status
        lblMode.ForeColor = If(ready, Color.White, Color.Black)
        lblMode.BackColor = If(ready, Color.Green, Color.Red)
    End Sub

    Private Sub OnToggleClick(ByVal sender As Object, ByVal e As EventArgs)
        ' Any color other than LightGray, including the designer's initial color, switches the
        ' button to LightGray.
        If btnToggle.BackColor = Color.LightGray Then
            btnToggle.BackColor = Color.Green
            btnToggle.ForeColor = Color.White
            Return
        End If
        btnToggle.BackColor = Color.LightGray
        btnToggle.ForeColor = Color.Black
    End Sub

#End Region

End Class
End Namespace
