Imports CabineTRACK

Namespace QualityValidation
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    Friend WithEvents StatusBar As System.Windows.Forms.StatusStrip
    Friend WithEvents Rg900StatusLabel As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents ShiftStatusLabel As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents HostStatusLabel As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents Separator2Label As System.Windows.Forms.Label
    Friend WithEvents InventoryColorTimer As System.Windows.Forms.Timer
    Friend WithEvents VersionLabel As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents MenuButton As System.Windows.Forms.Button
    Friend WithEvents MenuContextStrip As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents OptionsMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ExitMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ValidateTagsStartStopButton As System.Windows.Forms.Button
    Friend WithEvents TagDataLabel As System.Windows.Forms.Label
    Friend WithEvents ScanningIconTimer As System.Windows.Forms.Timer
    Friend WithEvents ScanningLabel As System.Windows.Forms.Label
    Friend WithEvents InactiveTimer As System.Windows.Forms.Timer
    Friend WithEvents MainTabs As System.Windows.Forms.TabControl
    Friend WithEvents TagValidationTab As System.Windows.Forms.TabPage
    Friend WithEvents ReadTagsTab As System.Windows.Forms.TabPage
    Friend WithEvents InventoryListView As System.Windows.Forms.ListView
    Friend WithEvents TagIdColumn As System.Windows.Forms.ColumnHeader
    Friend WithEvents DescriptionColumn As System.Windows.Forms.ColumnHeader
    Friend WithEvents CountColumn As System.Windows.Forms.ColumnHeader
    Friend WithEvents ReadTagsStartStopButton As System.Windows.Forms.Button
    Friend WithEvents ClearInventoryButton As System.Windows.Forms.Button
    Friend WithEvents MainLayoutPanel As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents MenuReadTagButton As System.Windows.Forms.Button
    Friend WithEvents MenuValidationButton As System.Windows.Forms.Button
    Friend WithEvents ReadTagCountLabel As System.Windows.Forms.Label
    Friend WithEvents Caption4Label As System.Windows.Forms.Label
    Friend WithEvents Caption1Label As System.Windows.Forms.Label
    Friend WithEvents ValidateItemNumberTextBox As System.Windows.Forms.TextBox
    Friend WithEvents ValidateFullTagDataLabel As System.Windows.Forms.Label
    Friend WithEvents ValidateFailCountLabel As System.Windows.Forms.Label
    Friend WithEvents ValidatePassCountLabel As System.Windows.Forms.Label
    Friend WithEvents Caption3Label As System.Windows.Forms.Label
    Friend WithEvents Caption2Label As System.Windows.Forms.Label
End Class
End Namespace
