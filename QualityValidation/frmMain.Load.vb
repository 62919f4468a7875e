' Sets up the main validation form, starts the reader connection, and runs a timer-driven state
' machine keyed on _runMode. OnLoad builds two validators, attaches the reader's events to form
' handlers, applies saved reader settings and then connects. The tick handlers move the form from
' Idle to ReadTags: they start automatic reads and a timer, and a later tick stops reading and
' moves on to ValidateReadTags. OnClosing refuses to close while a run mode is active, and
' OnClosed releases the reader before disposing the form.
Imports RenleTro
Imports RenleTro.RFID.EPCglobal
Imports RenleTro.RFID.ThingMagic
Imports RenleTro.Windows.Forms


Namespace QualityValidation
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    Friend WithEvents lblCount As System.Windows.Forms.Label
    Friend WithEvents lblSeparator1 As System.Windows.Forms.Label
    Friend WithEvents lblNextTagId As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents txtINITItemNumber As System.Windows.Forms.TextBox
    Friend WithEvents tmrFlashCount As System.Windows.Forms.Timer

#Region " Instance variables "

    Dim _itemValidator As FormValidator
    Dim _initValidator As FormValidator
    Dim _deviceControl As M5eControl
    Private _tagManager As TagManager
    Dim _runMode As RunModes
    Dim _currentItemNumber As String
    ''' <summary>
    ''' Shown in lblQuantity and reset to 0 whenever a read pass starts.
    ''' </summary>
    Dim _initQuantity As Integer
    ''' <summary>
    ''' Shown in lblReadCount and reset together with _initQuantity.
    ''' </summary>
    Dim _countValue As Integer
    Dim _scannedTagIds As List(Of String)
    ''' <summary>
    ''' Shown in lblCount and reset to 0 by ResetValidationCount.
    ''' </summary>
    Dim _flashCounter As Integer

#End Region


#Region " Form load """

    Protected Overrides Sub OnLoad(e As System.EventArgs)
        MyBase.OnLoad(e)

        lblVersion.Text = String.Format(My.Resources.def_lblVersion_Text, My.Application.Info.Version.ToString())

        SetApplicationLabels(Me)
        SetStatusLabel(Nothing)

        UpdateControlColors()

        If SampleConversions.ConvertToEPC() Then
            Logger.Log(Logger.LogLevel.Trace, "SampleConversions success")
        Else
            Logger.Log(Logger.LogLevel.Trace, "SampleConversions fail")
        End If

        ' The flash-code part is a prefix and appears only when FlashCode is nonzero. With
        ' FlashCode 7 the message reads " (Flash Code 7)Validation System " plus the version; with
        ' 0 it starts directly with "Validation System".
        Logger.Log(Logger.LogLevel.Info, String.Format("{0}Validation System {1}", IIf(SampleConversions.FlashCode = 0, "", " (Flash Code " & SampleConversions.FlashCode.ToString() & ")"), My.Application.Info.Version.ToString()))

        _itemValidator = FormValidator.CreateNew

        FormValidator.RegisterControlValidated(_itemValidator, AddressOf OnControlValidated)

        ' The item validator checks only the item number. The init validator below checks both the
        ' item number and the quantity. Both report to OnControlValidated.
        FormValidator.RegisterCustomValidator(_itemValidator, Me, Nothing, AddressOf ValidateItemNum, True)

        _initValidator = FormValidator.CreateNew

        FormValidator.RegisterControlValidated(_initValidator, AddressOf OnControlValidated)

        FormValidator.RegisterCustomValidator(_initValidator, Me, Nothing, AddressOf ValidateItemNum, True)
        FormValidator.RegisterCustomValidator(_initValidator, Me, Nothing, AddressOf ValidateQuantity, True)

        FormValidator.SetControlVisible(procItemNumberCompleted, False, Nothing)
        FormValidator.SetControlVisible(procTagValidationCompleted, False, Nothing)
        FormValidator.SetControlVisible(progressBar, False, AnimateTo.Collapse)

        ' InitializeReadTags clears this list, so it has to exist before any timer tick can reach
        ' that method.
        _scannedTagIds = New List(Of String)

        ' These run before _runMode and _deviceControl are assigned, so they see the enum's
        ' default value and a Nothing device control.
        OnModeChanged()
        ApplyConnectionStatus()

#If DEBUG Then
        ' Debug builds start in tag initialization; release builds start in validation.
        _runMode = RunModes.TagInitialization
#Else
        _runMode = RunModes.ValidateReadTags
#End If

        _deviceControl = M5eControl.GetInstance()

        ' Handlers are attached before the zone, antenna and connect calls, so events raised while
        ' connecting reach the form.
        AddHandler _deviceControl.ConnectionStatusEvent, AddressOf OnConnectionChanged
        AddHandler _deviceControl.ReaderInformationEvent, AddressOf OnReaderInformation
        AddHandler _deviceControl.StatusChangeEvent, AddressOf OnStatusChanged
        AddHandler _deviceControl.RFIDTagsReadEvent, AddressOf OnRfidTagsRead
        AddHandler _deviceControl.TagWroteEvent, AddressOf OnTagWriteResponse
        AddHandler _deviceControl.TagScanCompletedEvent, AddressOf OnRefreshRequested
        AddHandler _deviceControl.TagReadUserAreaEvent, AddressOf OnReadCompleted
        AddHandler _deviceControl.TagWroteUserAreaEvent, AddressOf OnWriteCompleted

        _deviceControl.AllowNonEpcTags = My.Settings.NonEPCTags_Validation_AllowNonEPCTags
        _deviceControl.SetZone(My.Settings.RfidReaderZone)

        _deviceControl.SetAntennaConfiguration(My.Settings.RfidReaderAntennaPowerLevels)

        _deviceControl.ConnectAndInitReader(Me.ShowingForValidation)

        SelectButton(btnValidate)
    End Sub

    Protected Overrides Sub OnClosing(e As System.ComponentModel.CancelEventArgs)
        MyBase.OnClosing(e)

        ' The enum converts to Boolean here, so closing is blocked for every nonzero run mode.
        ' Only the mode whose value is zero lets the form close.
        If _runMode Then
            ' Only TagInitialization picks the initialization text; any other blocking mode is
            ' reported as validation.
            Dim strMode As String = IIf(_runMode = RunModes.TagInitialization, My.Resources.Text_Initialization, My.Resources.Text_Validation)

            MessageBox.Show(Me, String.Format(My.Resources.ShutdownDuringModeNotAllowed, strMode), My.Resources.ShutdownNotAllowed, MessageBoxButtons.OK, MessageBoxIcon.Warning)

            Select Case _runMode
                Case RunModes.Idle
                    'do nothing
                Case RunModes.TagInitialization
                    'do nothing
                Case RunModes.ReadTags
                    'do nothing
                Case RunModes.ValidateReadTags
                    'do nothing
            End Select

            ' Cancelling keeps the form open after the warning.
            e.Cancel = True
        End If
    End Sub

    Protected Overrides Sub OnClosed(e As System.EventArgs)
        MyBase.OnClosed(e)

        If _deviceControl IsNot Nothing Then
            ' The reader is released before Dispose so the device control is let go while the form
            ' still holds its reference.
            _deviceControl.Release()
        End If

        Dispose()
    End Sub

    Private ReadOnly Property IsReaderReady As Boolean
        Get
            ' This reports ready when there is no device control at all, as well as when the
            ' reader says it is initialized.
            Return (_deviceControl Is Nothing) OrElse (_deviceControl.ReaderIsInitialized())
        End Get
    End Property

#End Region

#Region " Auto run validation """

    Private Sub OnFlashTimerTick(sender As Object, e As EventArgs)

        If (IsReaderReady()) Then
            ' TagInitialization has an empty case, so ticks in that mode do nothing.
            Select Case _runMode
                Case RunModes.TagInitialization
                Case RunModes.Idle
                    StartTagInitialization()
                Case RunModes.ReadTags
                    ProcessTagWrite()
                Case RunModes.ValidateReadTags
                    btnStart.Enabled = True
            End Select
        End If
    End Sub

    Private Sub StartTagInitialization()
        ' The Idle guard makes repeated calls harmless once reading has started.
        If _runMode = RunModes.Idle Then
            SetRunMode(RunModes.ReadTags)
            ' With a 1000 ms interval, the next write-timer tick finds ReadTags and calls
            ' ProcessTagWrite, which ends this read pass.
            tmrTagWrite.Interval = 1000
            tmrTagWrite.Enabled = True
            _deviceControl.StartAutoReadTagsAndMonitor(0)
        End If
    End Sub

    Private Sub ProcessTagWrite()
        If _runMode = RunModes.ReadTags Then
            ' The timer is stopped first so no further tick re-enters while reading is being
            ' stopped.
            tmrTagWrite.Enabled = False
            Dim stopped As Boolean = _deviceControl.StopAutoReadTags(0)
            SetRunMode(RunModes.ValidateReadTags)
        End If
    End Sub

    Private Sub OnRefreshRequested2(sender As Object, e As EventArgs)
        RefreshListViewDurations()
    End Sub

    Private Sub OnReadTagsTick(sender As Object, e As EventArgs)

        If (IsReaderReady()) Then
            ' This follows the same mode dispatch as OnFlashTimerTick. Idle starts a read pass,
            ' ReadTags enables Start, and ValidateReadTags sets up bindings.
            Select Case _runMode
                Case RunModes.TagInitialization
                Case RunModes.Idle
                    InitializeReadTags()
                Case RunModes.ReadTags
                    btnStart.Enabled = True
                Case RunModes.ValidateReadTags
                    InitializeBindings()
            End Select
        End If
    End Sub

    Private Sub InitializeReadTags()
        If _runMode = RunModes.Idle Then
            ' The item number is captured now, and the text box is locked below, so it cannot
            ' change during the read pass.
            _currentItemNumber = txtItemNum.Text
            _initQuantity = 0
            _countValue = 0
            _scannedTagIds.Clear()
            lblQuantity.Text = _initQuantity.ToString()
            lblReadCount.Text = _countValue.ToString()
            SetRunMode(RunModes.ReadTags)
            txtItemNum.Enabled = False
            tmrReadTags.Enabled = True
            _deviceControl.StartAutoReadTagsAndMonitor(0)
            ' The idle timer is turned off only after automatic reading has been started.
            tmrIdle.Enabled = False
        End If
    End Sub

#End Region

#Region " Flash Count label blinker """

    Private Sub ResetValidationCount(sender As Object, e As EventArgs)
        ' This clears the validation list and puts the blinking count label back to "0".
        lvValidations.Items.Clear()
        _flashCounter = 0
        lblCount.Text = _flashCounter.ToString()
    End Sub


#End Region

End Class
End Namespace
