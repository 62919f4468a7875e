Imports System.Drawing
Imports System.Windows.Forms
Imports QualityValidation

'The program's main window on the M5e stand-in, its COM port a pseudo-terminal named COM1 (the
'ComPort setting) in a folder of the test's own
Public Class StationTests
    Implements IDisposable

    Public Const ProductW As String = "3000 CA240012D6870B5AF0B141F5 E2003412013AFE0000000001 0000000000000000 0000"
    Public Const ProductX As String = "3000 CA250074CBB10B5AF0B141F6 E2003412013AFE0000000002 0000000000000000 0000"
    Public Const Placard As String = "3107 010000524544000000000000 E2003412013AFE0000000003 0000000000000000 -"
    Public Const Employee As String = "3107 0101454D5031323334350000 E2003412013AFE0000000004 0000000000000000 -"
    Public Const BayTag As String = "3107 010241423706302D00010000 E2003412013AFE0000000005 0000000000000000 -"

    Protected ReadOnly Simulator As SimulatedReader
    Protected ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "station-" & Guid.NewGuid().ToString("N"))
    Protected Station As frmMain

    Public Sub New()
        ' The simulator starts with ProductW already in the field, so a test that calls Open
        ' without PutInField finds that one tag there; the first pass in the validation test
        ' depends on it.
        Simulator = New SimulatedReader(ProductW)
        Directory.CreateDirectory(Folder)
        ' The test folder becomes the current directory, so relative paths used while the window
        ' runs resolve inside it.
        Directory.SetCurrentDirectory(Folder)
        ' The pseudo-terminal is named COM1 inside the test folder, which is the port name Open's
        ' status checks and the tests expect to see.
        Simulator.SerialPort(Path.Combine(Folder, "COM1"))
        ' Reset returns the settings to their defaults, so values saved by an earlier test do not
        ' reach this one. It runs only here and not in Open, so a second Open in the same test
        ' still sees what the first window saved.
        Global.My.MySettings.Default.Reset()
        'As the program does at its start
        RenleTro.CabineTRACK.CALVENEX.CALVENEX96.Register()
        RenleTro.CabineTRACK.CALVENEX.CALVENEXPlacardFactory.Register()
        RenleTro.CabineTRACK.CALVENEX.CALVENEXEmployeeFactory.Register()
        ' All four factories are registered before any window opens; without them the placard,
        ' employee and bay tag rows could not be described.
        RenleTro.CabineTRACK.CALVENEX.CALVENEXBayTagFactory.Register()
    End Sub

    ''' <summary>
    ''' Open builds a new window on each call, so the exit test can open again after the first
    ''' window is disposed. The test fails unless the status turns LimeGreen within WaitFor's
    ''' default 30 seconds.
    ''' </summary>
    Protected Sub Open()
        Station = New frmMain()
        Station.Show()
        Assert.True(WaitFor(Function() Station.Rg900StatusLabel.BackColor = Color.LimeGreen), "the reader connects")
    End Sub

    Protected Sub PutInField(ByVal ParamArray Tags() As String)
        ' The whole file is overwritten, so the field holds exactly the tags given; a call with no
        ' tags leaves it empty.
        File.WriteAllLines(Simulator.FieldFile, Tags)
    End Sub

    'Runs the window's messages until Condition holds
    Public Shared Function WaitFor(ByVal Condition As Func(Of Boolean), Optional ByVal Seconds As Integer = 30) As Boolean
        Dim Deadline As Date = Date.Now.AddSeconds(Seconds)
        ' Condition is checked before pumping, so a condition that already holds returns at once
        ' without processing any messages.
        While Not Condition() AndAlso Date.Now < Deadline
            ' DoEvents runs the window's pending messages and timers on the test thread; without
            ' it the window would never update while the test waits.
            Application.DoEvents()
            ' A 20 ms pause per round gives about 1500 rounds for the default 30 seconds.
            System.Threading.Thread.Sleep(20)
        End While
        ' Condition is checked once more, so a condition that becomes true exactly at the deadline
        ' still counts as met.
        Return Condition()
    End Function

    'Answers the dialog of the named form type once it opens
    Public Shared Function WhenOpened(ByVal FormType As String, ByVal Answer As Action(Of Form)) As Timer
        ' This is a Windows Forms timer, so it ticks only while messages are being pumped, for
        ' example by WaitFor or by a modal dialog's own loop. The dialog is found by its type
        ' name, not by reference.
        Dim Watch As New Timer With {.Interval = 100}
        AddHandler Watch.Tick, Sub()
                                   Dim Dialog As Form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(Open) Open.GetType().Name = FormType)
                                   If Dialog Is Nothing Then Return
                                   ' The timer is stopped before Answer runs, so a later tick
                                   ' cannot answer the same dialog a second time while Answer is
                                   ' still working.
                                   Watch.Stop()
                                   Answer(Dialog)
                               End Sub
        Watch.Start()
        ' The timer is returned so the caller can stop it when the dialog may never open;
        ' otherwise it keeps polling.
        Return Watch
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Station IsNot Nothing AndAlso Not Station.IsDisposed Then
            ' Closing can ask for confirmation in a message box, as the exit test shows while
            ' reading. The watch answers Yes so Close is not held by that box.
            Dim Confirm As Timer = WhenOpened("MessageBoxForm", Sub(Box) Box.DialogResult = DialogResult.Yes)
            Station.Close()
            ' The watch is stopped after Close in case no box appeared.
            Confirm.Stop()
        End If
        ' The simulator is disposed even when no window was ever opened.
        Simulator.Dispose()
    End Sub

End Class

Public Class MainWindowTests
    Inherits StationTests

    <Fact>
    Public Sub ConnectsShowsVersionAndReconnects()
        Open()
        Assert.StartsWith("Ver: ", Station.VersionLabel.Text)
        Assert.Equal("Status: COM1", Station.Rg900StatusLabel.Text)
        ' The two menu buttons only switch the selected tab; each switch is checked.
        Station.MenuReadTagButton.PerformClick()
        Assert.Same(Station.ReadTagsTab, Station.MainTabs.SelectedTab)
        Station.MenuValidationButton.PerformClick()
        Assert.Same(Station.TagValidationTab, Station.MainTabs.SelectedTab)

        Station.MenuReadTagButton.PerformClick()
        Station.ReadTagsStartStopButton.PerformClick()
        ' The reader is stopped while an inventory is running. The status must drop to Gray and
        ' then come back to LimeGreen without any further action by the test.
        Simulator.StopReader()
        Assert.True(WaitFor(Function() Station.Rg900StatusLabel.BackColor = Color.Gray), "not connected")
        Simulator.StartReader()
        ' The serial port is attached again at the same path after StartReader, and the reconnect
        ' is given 60 seconds instead of 30.
        Simulator.SerialPort(Path.Combine(Folder, "COM1"))
        Assert.True(WaitFor(Function() Station.Rg900StatusLabel.BackColor = Color.LimeGreen, 60), "connected again")
    End Sub

    <Fact>
    Public Sub ValidatesTheItemNumberOfEachTag()
        Open()
        Station.ValidateItemNumberTextBox.Text = "W12"
        Assert.False(Station.ValidateTagsStartStopButton.Enabled)
        ' Entering 12W1234567 is expected to leave W1234567 in the box, which enables the start
        ' button, while W12 does not.
        Station.ValidateItemNumberTextBox.Text = "12W1234567"
        Assert.Equal("W1234567", Station.ValidateItemNumberTextBox.Text)
        Assert.True(Station.ValidateTagsStartStopButton.Enabled)

        Station.ValidateTagsStartStopButton.PerformClick()
        ' ProductW, placed by the constructor, is read first, so the pass count reaches 1 and the
        ' tab turns LimeGreen.
        Assert.True(WaitFor(Function() Station.ValidatePassCountLabel.Text = "1"), "pass")
        Assert.Equal(Color.LimeGreen, Station.TagValidationTab.BackColor)
        PutInField(ProductX)
        Assert.True(WaitFor(Function() Station.ValidateFailCountLabel.Text = "1"), "fail")
        Assert.Equal(Color.Gray, Station.TagValidationTab.BackColor)
        PutInField(ProductW, ProductX)
        ' With two tags in the field, the label shows this text and not a tag URI.
        Assert.True(WaitFor(Function() Station.TagDataLabel.Text = "Too Many EPCs [2"), "too many")
        PutInField(Placard)
        Assert.True(WaitFor(Function() Station.TagDataLabel.Text = "Unsupported Tag"), "unsupported")
        PutInField(ProductW)
        Assert.True(WaitFor(Function() Station.TagDataLabel.Text.StartsWith("urn:mellelio:tag:calvenex-96:1.1.W1234567.")))
        ' Only the final counts are checked, one pass and two fails, after five different field
        ' contents.
        Assert.Equal({"1", "2"}, {Station.ValidatePassCountLabel.Text, Station.ValidateFailCountLabel.Text})
        Station.ValidateTagsStartStopButton.PerformClick()
        ' Stopping validation enables the item number box again.
        Assert.True(WaitFor(Function() Station.ValidateItemNumberTextBox.Enabled))
    End Sub

    <Fact>
    Public Sub ListsEachTagWithItsDescriptionAndCount()
        ' The field is filled before Open, so the first inventory already sees all four tags.
        PutInField(ProductW, Placard, Employee, BayTag)
        Open()
        Station.MenuReadTagButton.PerformClick()
        Station.ReadTagsStartStopButton.PerformClick()
        Dim Rows = Function() Station.InventoryListView.Items.Cast(Of ListViewItem)()
        ' The wait ends only when there are four rows and each row's count column shows at least
        ' 2.
        Assert.True(WaitFor(Function() Rows().Count = 4 AndAlso Rows().All(Function(Row) CInt(Row.SubItems(2).Text) >= 2)), "four rows read twice")
        Assert.Equal({"BAYTAG ((calvenex-baytag|12551|A|B7|3|12|45.1))", "EMPLOYEE ((CALVENEX-Employee:1.1.EMP12345))", "PLACARD ((1.0.RED))", "W1234567 11.11.11.2024-5-17.1.501"},
                     Rows().Select(Function(Row) Row.SubItems(1).Text).OrderBy(Function(Text) Text))
        Assert.Equal("4", Station.ReadTagCountLabel.Text)
        ' Only ProductW remains in the field, so the placard row is no longer refreshed.
        PutInField(ProductW)
        Dim Stale = Function() Rows().First(Function(Row) Row.SubItems(1).Text.StartsWith("PLACARD"))
        ' A faded row is recognised by its Tag having become Nothing.
        Assert.True(WaitFor(Function() Stale().Tag Is Nothing), "the placard row fades")
        Assert.NotEqual(Color.Black.ToArgb(), Rows().First(Function(Row) Row.SubItems(1).Text.StartsWith("W1234567")).ForeColor.B)
        Station.ClearInventoryButton.PerformClick()
        ' Clearing resets the count label to 0 at once; the tag still in the field is then listed
        ' again as a single row.
        Assert.Equal("0", Station.ReadTagCountLabel.Text)
        Assert.True(WaitFor(Function() Rows().Count = 1), "the tag in the field is listed again")
        Station.ReadTagsStartStopButton.PerformClick()
        ' A second click stops reading and sets the button text back to Start.
        Assert.Equal("Start", Station.ReadTagsStartStopButton.Text)
    End Sub

End Class

Public Class OptionsAndExitTests
    Inherits StationTests

    'Returns the watch for the options dialog, which stays on when the password is refused
    Private Function ChangeOptions(ByVal Password As String, ByVal Change As Action(Of frmOptions)) As Timer
        ' The password watch is not returned, because it stops itself after answering. The options
        ' watch is returned so the caller can stop it when the options dialog should not appear.
        WhenOpened("frmEnterPassword", Sub(Dialog)
                                           CType(Dialog, frmEnterPassword).txtPassword.Text = Password
                                           CType(Dialog, frmEnterPassword).btnOK.PerformClick()
                                       End Sub)
        ChangeOptions = WhenOpened("frmOptions", Sub(Dialog)
                                                     Change(CType(Dialog, frmOptions))
                                                     CType(Dialog, frmOptions).btnOK.PerformClick()
                                                 End Sub)
        ' Both watches start before the click, because they act only on ticks that occur while
        ' their dialogs are open.
        Station.OptionsMenuItem.PerformClick()
    End Function

    <Fact>
    Public Sub OptionsNeedThePasswordAndChangeReaderAndPower()
        Dim Devices As String = Path.GetTempFileName()
        File.WriteAllText(Devices, String.Format("FTM5E001;M5e;0x3031;0x04036001;{0}.ua;127.0.0.1:{1}", Devices, Simulator.Port))
        Environment.SetEnvironmentVariable("FTD2XX_CONFIG", Devices)
        Open()

        Dim Refused As String = Nothing
        ' This watch records the refusal box's text and dismisses it with OK; Refused stays
        ' Nothing if no box opens.
        WhenOpened("MessageBoxForm", Sub(Box)
                                         Refused = Box.Text
                                         Box.DialogResult = DialogResult.OK
                                     End Sub)
        Dim Opened As Boolean = False
        ' The options watch is stopped at once, because a wrong password must not open the options
        ' dialog; Opened therefore has to stay False.
        ChangeOptions("wrong", Sub(Dialog) Opened = True).Stop()
        Assert.Equal("Invalid Password", Refused)
        Assert.False(Opened)
        ' An options dialog that opened anyway is closed, so it cannot hold up the later steps.
        Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(Dialog) Dialog.GetType().Name = "frmOptions")?.Close()

        ' The password padded with spaces is expected to be accepted.
        ChangeOptions(" admin ", Sub(Dialog)
                                     Dialog.rbUsb.Checked = True
                                     Dialog.cboSerialNumber.SelectedItem = "FTM5E001"
                                     Dialog.nudReadPower.Value = 15
                                 End Sub)
        Assert.True(WaitFor(Function() Station.Rg900StatusLabel.Text = "Status: FTM5E001" AndAlso Station.Rg900StatusLabel.BackColor = Color.LimeGreen), "connected on USB")
        Station.MenuReadTagButton.PerformClick()
        Station.ReadTagsStartStopButton.PerformClick()
        ' Setting the power to 15 is expected to show up in the simulator output as 1500 cdBm,
        ' which is 15 × 100.
        Assert.True(WaitFor(Function() Simulator.Output.ToString().Contains("Read power 1500 cdBm")), "read power")
        ' Reading is stopped before the options are changed back to the COM port.
        Station.ReadTagsStartStopButton.PerformClick()

        ChangeOptions("admin", Sub(Dialog)
                                   Dialog.rbComPort.Checked = True
                                   Dialog.txtComPort.Text = "COM1"
                               End Sub)
        Assert.True(WaitFor(Function() Station.Rg900StatusLabel.Text = "Status: COM1" AndAlso Station.Rg900StatusLabel.BackColor = Color.LimeGreen), "connected on COM1")
    End Sub

    <Fact>
    Public Sub ExitAsksWhileReadingAndTheWindowKeepsItsPlace()
        Open()
        ' The window is moved before exiting, and the reopened window must come back at the same
        ' point.
        Station.Location = New Point(123, 77)
        Station.MenuReadTagButton.PerformClick()
        Station.ReadTagsStartStopButton.PerformClick()
        ' While reading, the exit box is answered No and the window stays open; the next exit is
        ' answered Yes and disposes it.
        WhenOpened("MessageBoxForm", Sub(Box) Box.DialogResult = DialogResult.No)
        Station.ExitMenuItem.PerformClick()
        Assert.False(Station.IsDisposed)
        WhenOpened("MessageBoxForm", Sub(Box) Box.DialogResult = DialogResult.Yes)
        Station.ExitMenuItem.PerformClick()
        Assert.True(Station.IsDisposed)

        Open()
        Assert.Equal(New Point(123, 77), Station.Location)
    End Sub

End Class
