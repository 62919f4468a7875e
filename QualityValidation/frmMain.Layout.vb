Imports RenleTro.Logger

Namespace QualityValidation
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    Private Const LCSTR_NA As String = "N/A"
    ' Menu button colours: a button of another page, and the button of the page shown
    Private Const BACKCOLOR_SELECTEDMODE As String = "#F0F0F0"
    Private Const BACKCOLOR_ACTIVEMODE As String = "#87CEFA"

    Private Sub InitializeComponent()
        _components = New System.ComponentModel.Container()
        StatusBar = New StatusStrip()
        Rg900StatusLabel = New ToolStripStatusLabel()
        ShiftStatusLabel = New ToolStripStatusLabel()
        HostStatusLabel = New ToolStripStatusLabel()
        VersionLabel = New ToolStripStatusLabel()
        MenuContextStrip = New ContextMenuStrip(_components)
        OptionsMenuItem = New ToolStripMenuItem()
        MenuSeparator2 = New ToolStripSeparator()
        ExitMenuItem = New ToolStripMenuItem()
        MainLayoutPanel = New TableLayoutPanel()
        MenuButton = New Button()
        MenuValidationButton = New Button()
        MenuReadTagButton = New Button()
        Separator2Label = New Label()
        MainTabs = New TabControl()
        TagValidationTab = New TabPage()
        Caption1Label = New Label()
        ValidateItemNumberTextBox = New TextBox()
        ValidateTagsStartStopButton = New Button()
        ScanningLabel = New Label()
        TagDataLabel = New Label()
        ValidateFullTagDataLabel = New Label()
        Caption2Label = New Label()
        ValidatePassCountLabel = New Label()
        Caption3Label = New Label()
        ValidateFailCountLabel = New Label()
        ReadTagsTab = New TabPage()
        InventoryListView = New ListView()
        TagIdColumn = New ColumnHeader()
        DescriptionColumn = New ColumnHeader()
        CountColumn = New ColumnHeader()
        ReadTagsStartStopButton = New Button()
        ClearInventoryButton = New Button()
        Caption4Label = New Label()
        ReadTagCountLabel = New Label()
        InventoryColorTimer = New Timer(_components)
        ScanningIconTimer = New Timer(_components)
        InactiveTimer = New Timer(_components)
        SuspendLayout()

        'StatusBar: reader state, shift, host, version
        Rg900StatusLabel.Text = "Status:"
        Rg900StatusLabel.Spring = True
        Rg900StatusLabel.TextAlign = ContentAlignment.MiddleLeft
        ShiftStatusLabel.Text = "Shift"
        HostStatusLabel.Text = "Host"
        VersionLabel.Text = "Ver:"
        StatusBar.Items.AddRange(New ToolStripItem() {Rg900StatusLabel, ShiftStatusLabel, HostStatusLabel, VersionLabel})

        'MenuContextStrip
        OptionsMenuItem.Text = "Options"
        ExitMenuItem.Text = "Exit"
        MenuContextStrip.Items.AddRange(New ToolStripItem() {OptionsMenuItem, MenuSeparator2, ExitMenuItem})

        'MainLayoutPanel: the menu button and the mode buttons
        MainLayoutPanel.Dock = DockStyle.Left
        MainLayoutPanel.Width = 140
        MainLayoutPanel.ColumnCount = 1
        MainLayoutPanel.RowCount = 4
        For Each Row As Single In {60, 80, 80, 100}
            MainLayoutPanel.RowStyles.Add(New RowStyle(If(Row = 100, SizeType.Percent, SizeType.Absolute), Row))
        Next
        For Each MenuItem As Button In {MenuButton, MenuValidationButton, MenuReadTagButton}
            MenuItem.Dock = DockStyle.Fill
            MenuItem.BackgroundImageLayout = ImageLayout.Stretch
        Next
        MenuButton.Text = "Menu"
        MenuValidationButton.Name = "MenuValidationButton"
        MenuValidationButton.Text = "Tag Validation"
        MenuValidationButton.Tag = "0P.19"
        MenuReadTagButton.Name = "MenuReadTagButton"
        MenuReadTagButton.Text = "Read Tags"
        MenuReadTagButton.Tag = "1P.19"
        Separator2Label.Dock = DockStyle.Fill
        MainLayoutPanel.Controls.Add(MenuButton, 0, 0)
        MainLayoutPanel.Controls.Add(MenuValidationButton, 0, 1)
        MainLayoutPanel.Controls.Add(MenuReadTagButton, 0, 2)
        MainLayoutPanel.Controls.Add(Separator2Label, 0, 3)

        'TagValidationTab
        TagValidationTab.Text = "Tag Validation"
        Caption1Label.Text = "Item Number"
        Caption1Label.SetBounds(20, 20, 120, 24)
        ValidateItemNumberTextBox.SetBounds(150, 18, 220, 24)
        ValidateTagsStartStopButton.Text = "Start"
        ValidateTagsStartStopButton.SetBounds(390, 14, 100, 32)
        ScanningLabel.Text = "Scanning"
        ScanningLabel.TextAlign = ContentAlignment.MiddleCenter
        ScanningLabel.SetBounds(500, 18, 100, 24)
        TagDataLabel.SetBounds(20, 70, 580, 24)
        ValidateFullTagDataLabel.SetBounds(20, 100, 580, 24)
        Caption2Label.Text = "Pass"
        Caption2Label.SetBounds(20, 150, 80, 24)
        ValidatePassCountLabel.SetBounds(110, 150, 100, 24)
        Caption3Label.Text = "Fail"
        Caption3Label.SetBounds(20, 180, 80, 24)
        ValidateFailCountLabel.SetBounds(110, 180, 100, 24)
        TagValidationTab.Controls.AddRange(New Control() {Caption1Label, ValidateItemNumberTextBox, ValidateTagsStartStopButton, ScanningLabel, TagDataLabel, ValidateFullTagDataLabel, Caption2Label, ValidatePassCountLabel, Caption3Label, ValidateFailCountLabel})

        'ReadTagsTab: one row per distinct tag; the list grows with the window
        ReadTagsTab.Text = "Read Tags"
        ReadTagsTab.Size = New Size(692, 392)
        TagIdColumn.Text = "Tag ID"
        TagIdColumn.Width = 330
        DescriptionColumn.Text = "Description"
        DescriptionColumn.Width = 250
        CountColumn.Text = "Count"
        CountColumn.Width = 60
        InventoryListView.Columns.AddRange(New ColumnHeader() {TagIdColumn, DescriptionColumn, CountColumn})
        InventoryListView.View = View.Details
        InventoryListView.CheckBoxes = True
        InventoryListView.FullRowSelect = True
        InventoryListView.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        InventoryListView.SetBounds(10, 10, 672, 330)
        ReadTagsStartStopButton.Text = "Start"
        ReadTagsStartStopButton.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        ReadTagsStartStopButton.SetBounds(10, 350, 100, 32)
        ClearInventoryButton.Text = "Clear"
        ClearInventoryButton.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        ClearInventoryButton.SetBounds(120, 350, 100, 32)
        Caption4Label.Text = "Tags"
        Caption4Label.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        Caption4Label.SetBounds(240, 356, 50, 24)
        ReadTagCountLabel.Text = "0"
        ReadTagCountLabel.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        ReadTagCountLabel.SetBounds(290, 356, 80, 24)
        ReadTagsTab.Controls.AddRange(New Control() {InventoryListView, ReadTagsStartStopButton, ClearInventoryButton, Caption4Label, ReadTagCountLabel})

        MainTabs.Dock = DockStyle.Fill
        MainTabs.TabPages.AddRange(New TabPage() {TagValidationTab, ReadTagsTab})

        'Timers: row fading, the scanning indicator, and the end of a validation run without reads
        InventoryColorTimer.Interval = 500
        ScanningIconTimer.Interval = 500
        InactiveTimer.Interval = 60000

        'frmMain
        ClientSize = New Size(840, 440)
        Text = "Quality Validation"
        Controls.Add(MainTabs)
        Controls.Add(MainLayoutPanel)
        Controls.Add(StatusBar)

        AddHandler MenuButton.Click, AddressOf ShowContextMenu
        AddHandler OptionsMenuItem.Click, AddressOf OnOptionsClick
        AddHandler ExitMenuItem.Click, AddressOf OnFormShutdown
        AddHandler MenuValidationButton.Click, AddressOf OnMenuButtonClick
        AddHandler MenuReadTagButton.Click, AddressOf OnMenuButtonClick
        AddHandler ValidateTagsStartStopButton.Click, AddressOf OnValidateTagsStartStopClick
        AddHandler ScanningIconTimer.Tick, AddressOf OnScanningIconTick
        AddHandler InactiveTimer.Tick, AddressOf OnValidateTagsStartStopClick
        AddHandler ReadTagsStartStopButton.Click, AddressOf OnReadTagsStartStopClick
        AddHandler ClearInventoryButton.Click, AddressOf OnClearInventoryClick
        AddHandler InventoryColorTimer.Tick, AddressOf OnInventoryColorTick
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Private Sub ApplyLanguage()
        Text = String.Format("{0} {1}", My.Application.Info.Title, My.Application.Info.Version.ToString(2))
    End Sub

    Private Sub LoadFormSettings()
        UpgradeMySettings()
        RestoreWindowState()
    End Sub

    Private Sub SaveFormSettings()
        SaveWindowState()
    End Sub

    ''' <summary>
    ''' The program runs with the rights of an administrator (root on Unix).
    ''' </summary>
    Private ReadOnly Property IsAdmin() As Boolean
        Get
            ' The check uses the current process's Windows identity, so it is true only when that
            ' token holds the built-in Administrators role.
            Return New System.Security.Principal.WindowsPrincipal(System.Security.Principal.WindowsIdentity.GetCurrent()).IsInRole(System.Security.Principal.WindowsBuiltInRole.Administrator)
        End Get
    End Property

    Private Shared Sub PlayErrorSound()
        ' Being Shared, it needs no form instance; Hand is the sound the system plays for critical
        ' stop events.
        Media.SystemSounds.Hand.Play()
    End Sub

End Class
End Namespace
