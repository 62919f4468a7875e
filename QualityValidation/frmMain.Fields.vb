' Holds the main form's shared state: three anchored patterns for tag identifiers, the objects and
' counters the rest of the form reads and updates, and construction and disposal. The constructor
' must build the controls before anything touches them. Disposal releases the component container
' before the base form is disposed. A nested class keeps a second set of control declarations
' apart from the form's own.
Option Explicit On
Imports System.ComponentModel
Imports RenleTro.Collections
Imports RenleTro.CabineTRACK
Imports RenleTro.RFID
Imports RenleTro.RFID.Global
Imports RenleTro.RFID.ThingMagic
Imports RenleTro.Windows.Forms

Namespace QualityValidation
Partial Public Class frmMain
  Inherits System.Windows.Forms.Form

  ' The control names of another layout of this form; the form's controls are those of
  ' frmMain.2.designer.vb.
  Private NotInheritable Class LayoutControlNames
  Friend WithEvents _statusStrip As System.Windows.Forms.StatusStrip
  Friend WithEvents _rg900StatusLabel As System.Windows.Forms.ToolStripStatusLabel
  Friend WithEvents _currentShiftLabel As System.Windows.Forms.ToolStripStatusLabel
  Friend WithEvents _hostStatusLabel As System.Windows.Forms.ToolStripStatusLabel
  Friend WithEvents _separator2Label As System.Windows.Forms.Label
  Friend WithEvents _inventoryColorTimer As System.Windows.Forms.Timer
  Friend WithEvents _versionLabel As System.Windows.Forms.ToolStripStatusLabel
  Friend WithEvents _menuButton As System.Windows.Forms.Button
  Friend WithEvents _menuContextStrip As System.Windows.Forms.ContextMenuStrip
  Friend WithEvents _optionsMenuItem As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents _menuSeparator2 As System.Windows.Forms.ToolStripSeparator
  Friend WithEvents _exitMenuItem As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents _validateTagsStartStopButton As System.Windows.Forms.Button
  Friend WithEvents _tagDataLabel As System.Windows.Forms.Label
  Friend WithEvents _scanningIconTimer As System.Windows.Forms.Timer
  Friend WithEvents _scanningLabel As System.Windows.Forms.Label
  Friend WithEvents _inactiveTimer As System.Windows.Forms.Timer
  Friend WithEvents _modesTabControl As System.Windows.Forms.TabControl
  Friend WithEvents _tagValidationTab As System.Windows.Forms.TabPage
  Friend WithEvents _readTagsTab As System.Windows.Forms.TabPage
  Friend WithEvents _inventoryListView As System.Windows.Forms.ListView
  Friend WithEvents _tagIdColumn As System.Windows.Forms.ColumnHeader
  Friend WithEvents _descriptionColumn As System.Windows.Forms.ColumnHeader
  Friend WithEvents _countColumn As System.Windows.Forms.ColumnHeader
  Friend WithEvents _readTagsStartStopButton As System.Windows.Forms.Button
  Friend WithEvents _clearInventoryButton As System.Windows.Forms.Button
  Friend WithEvents _mainLayoutPanel As System.Windows.Forms.TableLayoutPanel
  Friend WithEvents _menuReadTagButton As System.Windows.Forms.Button
  Friend WithEvents _menuValidationButton As System.Windows.Forms.Button
  Friend WithEvents _readTagCountLabel As System.Windows.Forms.Label
  Friend WithEvents _caption4Label As System.Windows.Forms.Label
  Friend WithEvents _caption1Label As System.Windows.Forms.Label
  Friend WithEvents _validateItemNumberTextBox As System.Windows.Forms.TextBox
  Friend WithEvents _validateFullTagDataLabel As System.Windows.Forms.Label
  Friend WithEvents _validateFailCountLabel As System.Windows.Forms.Label
  Friend WithEvents _validatePassCountLabel As System.Windows.Forms.Label
  Friend WithEvents _caption3Label As System.Windows.Forms.Label
  Friend WithEvents _caption2Label As System.Windows.Forms.Label
  End Class

  ''' <summary>
  ''' Anchored at both ends, so the whole text must be W or X followed by 7 to 12 digits, and with
  ''' default options only uppercase letters match; "W1234567" passes, while "W123456" and
  ''' "w1234567" fail.
  ''' </summary>
  Private Const TagIdPattern As String = "^[WX][0-9]{7,12}$"
  ''' <summary>
  ''' Same identifier preceded by exactly two digits, as in "12X1234567"; a three-digit prefix such
  ''' as "123X1234567" does not match this pattern.
  ''' </summary>
  Private Const TagIdTwoDigitPrefixPattern As String = "^[0-9]{2}[WX][0-9]{7,12}$"
  ''' <summary>
  ''' Same identifier preceded by exactly three digits, as in "123W1234567"; a two-digit prefix does
  ''' not match.
  ''' </summary>
  Private Const TagIdThreeDigitPrefixPattern As String = "^[0-9]{3}[WX][0-9]{7,12}$"

#Region "Form/general variables"

  Private _validator As FormValidator

  Private _reader As M5eControl

  Private _activeButton As System.Windows.Forms.Button

  Private _expectedValue As String
  ''' <summary>
  ''' Integer counters start at zero when the form is created and nothing here resets them.
  ''' </summary>
  Private _passCount As Integer

  ''' <summary>
  ''' Stays Nothing until it is assigned, so code that adds to it needs the list created first.
  ''' </summary>
  Private _inventoryTagIds As System.Collections.Generic.List(Of String)

  Private _readTagCount As Integer

#End Region

  ''' <summary>
  ''' InitializeComponent creates the controls, so it must run before any code uses them.
  ''' </summary>
  Public Sub New()
    InitializeComponent()
  End Sub

  <System.Diagnostics.DebuggerNonUserCode()> _
  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    ' Finally makes the base disposal run even if releasing the components throws.
    Try
      ' The container is released only when disposing is True; with False only the base disposal
      ' runs.
      If disposing Then
        If _components IsNot Nothing Then
          _components.Dispose()
        End If
      End If
    Finally
      MyBase.Dispose(disposing)
    End Try
  End Sub

End Class
End Namespace
