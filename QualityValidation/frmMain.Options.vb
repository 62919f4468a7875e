' Handles the main form's options dialog and the reader's asynchronous events. Reader callbacks
' can arrive off the UI thread, so each handler re-posts itself to the form with BeginInvoke
' before it touches any control. OpenOptions reapplies settings after its dialog closes. It reacts
' to an AutoConnect change, reconnects the reader when the configured port differs or the reader
' is not ready, and then applies the config settings. OnReadCompleted parses the tag's user area
' into a new TagManager and the header label, or shows a prompt when the data is not in the
' expected form.
Imports RenleTro
Imports RenleTro.EMDK
Imports System.Text
Imports RenleTro.IO.Serial
Imports RenleTro.Utility

Namespace QualityValidation
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "Fields"
#End Region

#Region "Methods"
    ''' <summary>
    ''' The logout item is disabled in every mode, but the other controls are reset only in Main
    ''' mode. There, the transmit toggle mirrors the power state and can be clicked only when GPO
    ''' control is available.
    ''' </summary>
    Private Sub InitializeBindings()
        logoutToolStripMenuItem.Enabled = False
        If _runMode = RunModes.Main Then
            cmd_Options.Enabled = True
            SqlBuild(_deviceControl, SqlBuildCmds.READY)
            btnEnableTransmit.Checked = m5eStatus.IsPowerOn
            btnEnableTransmit.Enabled = m5eStatus.CanGpoControl
            btnImpinjLEDTest.Enabled = True
            ' The carrier labels are cleared so that no earlier carrier's values stay on screen.
            lblCarrierPartNumber.Text = Nothing
            lblCarrierRevision.Text = Nothing
            AntennaPortSwitchBtn.Enabled = m5eStatus.IsPowerOn
            SetRunMode(RunModes.Main)
        End If
    End Sub

    Private Sub ShowDropDownMenu(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Show takes a screen point, so the offset of 25 pixels below the toolbar's left edge is
        ' converted from toolbar coordinates first.
        serialPorts.Show(tsMain.PointToScreen(New Point(0, 25)), ToolStripDropDownDirection.BelowRight)
    End Sub

    Private Sub OpenOptions(sender As Object, e As EventArgs)
        If CheckPassword(Settings.Configuration.Password) Then
            ' The second argument is True whenever the form is not in Main mode.
            Dim f As New frmOptions(_deviceControl, (_runMode <> RunModes.Main))
            Try
                ' AutoConnect is captured before the dialog opens so that a change made inside it
                ' can be detected afterwards.
                Dim wasConnected As Boolean = Settings.Configuration.AutoConnect
                f.ShowDialog()
                If wasConnected <> Settings.Configuration.AutoConnect Then
                    NewCalvenexConnection()
                    ' Verbose logging is switched on with AutoConnect and dropped back to Info
                    ' when it is turned off.
                    If Settings.Configuration.AutoConnect Then
                        Logger.SetLevel(Logger.GetLevel(Logger.LogLevel.Verbose))
                    Else
                        Logger.SetLevel(Logger.GetLevel(Logger.LogLevel.Info))
                    End If
                    Logger.Log(Logger.LogLevel.Verbose, "frmmain.connectButton_Click: {0}", If(Settings.Configuration.AutoConnect, "Connected", "Disconnected"))
                End If
                If IsReaderConnected(_deviceControl) Then
                    ' Port names are compared case-insensitively, so "com3" against "COM3" does
                    ' not force a reconnect. A reader on the old port, or one that is not ready,
                    ' is disconnected here so the block below reconnects it.
                    If Not IsReaderReady OrElse String.Compare(_deviceControl.PortName, Settings.Configuration.PortName, True) <> 0 Then
                        Dim disconnected As Boolean = _deviceControl.Disconnect(0)
                    End If
                End If
                ' This runs after the disconnect above and also when the reader was never
                ' connected. The port name is set before Connect so the configured port is used.
                If Not IsReaderConnected(_deviceControl) Then
                    _deviceControl.PortName = Settings.Configuration.PortName
                    _deviceControl.Connect()
                End If
                EnableConfigSettings(_deviceControl, Settings.Configuration.ConfigEnabled)
            Finally
                ' Disposing in Finally frees the dialog even if the reconnection steps throw.
                If f IsNot Nothing Then
                    f.Dispose()
                End If
            End Try
        End If
    End Sub

    Private Sub RefreshView(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.Refresh()
    End Sub

    Private Sub OnRefreshRequested(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' BeginInvoke queues the call on the UI thread and returns without waiting. The re-posted
        ' call then takes the path below.
        If Me.InvokeRequired Then
            Dim d As New System.EventHandler(AddressOf OnRefreshRequested)
            Me.BeginInvoke(d, New Object() {sender, e})
            Return
        End If
        ' The tag list is refreshed only in Main mode while busy; refresh requests at any other
        ' time are ignored.
        Dim mode As RunModes = _runMode
        If mode = RunModes.Main AndAlso _isBusy Then
            RefreshTagList()
        End If
    End Sub

    Private Sub OnConnectionChanged(ByVal sender As Object, ByVal e As M5eControl.ConnectionEventArgs)
        Try
            If Me.InvokeRequired Then
                Dim d As New System.EventHandler(Of M5eControl.ConnectionEventArgs)(AddressOf OnConnectionChanged)
                Me.BeginInvoke(d, New Object() {sender, e})
            Else
                ' The LEDs are cycled only on connect. Status, the port list and the run state are
                ' refreshed on both connect and disconnect.
                If e.IsConnected Then
                    TestCycleLEDs(_deviceControl)
                End If

                ApplyConnectionStatus()
                UpdateSerialPorts()
                ComputeRunState()
            End If

        Catch ex As Exception
            ' Exceptions are logged rather than rethrown, so a failure while updating the UI does
            ' not reach the code that raised the event.
            Logger.Log(Logger.LogLevel.Fault, "An error occurred while connecting to the device: {0}", ex.Message)
        End Try
    End Sub

    Private Sub OnWriteCompleted(ByVal sender As Object, ByVal e As RenleTro.EMDK.M5eControl.UAWriteEventArgs)
        If Me.InvokeRequired Then
            Dim d As New System.EventHandler(Of M5eControl.UAWriteEventArgs)(AddressOf OnWriteCompleted)
            Me.BeginInvoke(d, New Object() {sender, e})
            Return
        End If
        ' The result decides the log level, and the same data text is logged either way.
        If e.result Then
            Logger.Log(Logger.LogLevel.Info, "Write success: {0}", e.UAWriteDataToWrite)
            Return
        End If
        Logger.Log(Logger.LogLevel.Error, "Write FAILED: {0}", e.UAWriteDataToWrite)
    End Sub

    Private Sub OnReadCompleted(ByVal sender As Object, ByVal e As RenleTro.EMDK.M5eControl.UAReadEventArgs)
        If Me.InvokeRequired Then
            Dim d As New System.EventHandler(Of M5eControl.UAReadEventArgs)(AddressOf OnReadCompleted)
            Me.BeginInvoke(d, New Object() {sender, e})
            Return
        End If
        Dim userData As String
        Dim carrierSerial, carrierPartNumber, carrierRevision As Byte
        Dim carrierMfgDate As String
        Dim carrierMfgDateValue As Date
        If e.result Then
            ' Removing NUL characters keeps zero bytes anywhere in the buffer, such as an unused
            ' tail, out of the last field.
            userData = Encoding.ASCII.GetString(e.UserAreaDataBuffer).Replace(ControlChars.NullChar, String.Empty)
            ' The fields below are indexed 0 to 5, so at least six comma-separated fields are
            ' needed, each number in the range it is read into; anything else is reported below as
            ' not in the expected format.
            Dim fields() As String = userData.Split(","c)
            ' For example, "12,3,1,<date>,7,450" passes: 12, 3, 1 and 7 fit a Byte, and 450 fits a
            ' UShort. A value of 256 in field 1 fails because a Byte tops out at 255, which leads
            ' to the error prompt. Any fields after the sixth are ignored.
            If fields.Length >= 6 AndAlso {0, 1, 2, 4}.All(Function(i) Byte.TryParse(fields(i), Nothing)) AndAlso UShort.TryParse(fields(5), Nothing) Then
                Dim userDataArray = userData.Split(","c)
                carrierSerial = CByte(userDataArray(0))
                carrierPartNumber = CByte(userDataArray(1))
                carrierRevision = CByte(userDataArray(2))
                carrierMfgDate = userDataArray(3)
                Dim carrierToolingId As Byte = CByte(userDataArray(4))
                Dim sensorSerial As UShort = CUShort(userDataArray(5))
                Try
                    ' The date must be exactly eight digits in year, month, day order. If it is
                    ' not, nothing further happens: _tagManager and the label keep their previous
                    ' values, and there is no log entry or prompt.
                    If Date.TryParseExact(carrierMfgDate, "yyyyMMdd", Nothing, Globalization.DateTimeStyles.None, carrierMfgDateValue) Then
                        _tagManager = New TagManager(carrierSerial, carrierPartNumber, carrierRevision, carrierMfgDateValue, carrierToolingId, sensorSerial)

                        ' The label is built from the new TagManager's values, prefixed with the
                        ' application version.
                        lblCarrierSerial.Text = String.Format("v{0}  |  Carrier Serial: {1}  |  Part Number: {2}  |  Revision: {3}",
                                                             My.Application.Info.Version.ToString(),
                                                             _tagManager.CarrierSerial,
                                                             _tagManager.PartNumber,
                                                             _tagManager.Revision)
                    End If

                Catch ex As Exception
                    Throw ex
                End Try
            Else
                Logger.Log(Logger.LogLevel.Error, "User data not in correct format: {0}", userData)
                ' The second button, "No", is the default, so pressing Enter does not choose
                ' "Yes".
                Dim result = MessageBox.Show("Attempted to read a carrier in which the contents of the UAR did not contains an expected value." & vbNewLine &
                             "This means that the carrier was not formatted on the local system or on another system which encodes the UAR in the" &
                             vbNewLine & vbTab & "expected format." & vbNewLine & vbNewLine &
                             "Please note that if you format the carrier in the future, the existing data will be OVERWRITTEN permanently." & vbNewLine &
                             vbTab & "If you do not care to overwrite the data choose 'No' and place a different carrier to perform the next action upon.",
                            "Invalid Format - Overwrite?", MessageBoxButtons.YesNo, MessageBoxIcon.Error,
                            MessageBoxDefaultButton.Button2, MessageBoxOptions.DefaultDesktopOnly)
                Return
            End If
        Else
            ' When the read itself reports failure, it is logged at Info level and the same prompt
            ' is shown as for badly formatted data.
            Logger.Log(Logger.LogLevel.Info, "User area data read")
            Dim result = MessageBox.Show("Attempted to read a carrier in which the contents of the UAR did not contains an expected value." & vbNewLine &
                         "This means that the carrier was not formatted on the local system or on another system which encodes the UAR in the" &
                         vbNewLine & vbTab & "expected format." & vbNewLine & vbNewLine &
                         "Please note that if you format the carrier in the future, the existing data will be OVERWRITTEN permanently." & vbNewLine &
                         vbTab & "If you do not care to overwrite the data choose 'No' and place a different carrier to perform the next action upon.",
                        "Invalid Format - Overwrite?", MessageBoxButtons.YesNo, MessageBoxIcon.Error,
                        MessageBoxDefaultButton.Button2, MessageBoxOptions.DefaultDesktopOnly)
        End If
    End Sub

#End Region

End Class
End Namespace
