Namespace QualityValidation
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    Friend WithEvents StatusStrip As System.Windows.Forms.StatusStrip
    Friend WithEvents tsslRG900Status As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents tsslCurrentShift As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents tsslHostStatus As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents lblSeparator2 As System.Windows.Forms.Label
    Friend WithEvents tmrInventoryColorUpdate As Timer
    Friend WithEvents tsslVersion As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents btnMenu As System.Windows.Forms.Button
    Friend WithEvents cmsMenu As ContextMenuStrip
    Friend WithEvents mnuOptions As ToolStripMenuItem
    Friend WithEvents mnuSep2 As ToolStripSeparator
    Friend WithEvents mnuExit As ToolStripMenuItem
    Friend WithEvents btnValidateTagsStartStop As Button
    Friend WithEvents lblTagData As Label
    Friend WithEvents tmrUpdateScanningIcon As Timer
    Friend WithEvents lblScanning As System.Windows.Forms.Label
    Friend WithEvents tmrInactive As Timer
    Friend WithEvents tbcModes As TabControl
    Friend WithEvents tbpTagValidation As TabPage
    Friend WithEvents tbpReadTags As TabPage
    Friend WithEvents lvwInventory As ListView
    Friend WithEvents colTagId As ColumnHeader
    Friend WithEvents colDescription As ColumnHeader
    Friend WithEvents colCount As ColumnHeader
    Friend WithEvents btnReadTagsStartStop As Button
    Friend WithEvents btnClearInventory As Button
    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
    Friend WithEvents btnMenuReadTag As Button
    Friend WithEvents btnMenuValidation As Button
    Friend WithEvents lblReadTagCount As Label
    Friend WithEvents Label4 As Label
    Friend WithEvents Label1 As Label
    Friend WithEvents txtValidateItemNumber As TextBox
    Friend WithEvents lblValidateFullTagData As Label
    Friend WithEvents lblValidateFailCount As Label
    Friend WithEvents lblValidatePassCount As Label
    Friend WithEvents Label3 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents btnMenuInitialize As Button
    Friend WithEvents tbpInitialize As TabPage
    Friend WithEvents lblMessageValue As Label
    Friend WithEvents lblLastTagIdValue As Label
    Friend WithEvents lblLastTagId As Label
    Friend WithEvents lblResultValue As Label
    Friend WithEvents lblResult As Label
    Friend WithEvents lblQuantity As Label
    Friend WithEvents lblNextTagIdValue As Label
    Friend WithEvents txtQuantity As TextBox
    Friend WithEvents lblCountStatus As Label
    Friend WithEvents btnTagInitStartStop As Button
End Class
End Namespace
