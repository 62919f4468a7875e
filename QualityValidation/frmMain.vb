' Holds the main form's designer controls, its regular expressions for scanned tag serials, group
' names and dotted tag unique IDs, and its state: form validators, the M5eControl and CALVENEX96
' device objects, read and fail counts, and the list of scanned tag IDs.
Imports System.Text.RegularExpressions
Imports RenleTro.Windows.Forms
Imports RenleTro.CabineTRACK.CALVENEX
Imports RenleTro.RFID.ThingMagic
Imports RenleTro.RFID.ThingMagic.TmApi
Imports RenleTro.FTDI
Imports RenleTro.Extensions

Namespace QualityValidation
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    Private _components As System.ComponentModel.IContainer
    Friend WithEvents lblCount As Label
    Friend WithEvents lblSeparator1 As Label
    Friend WithEvents lblNextTagId As Label
    Friend WithEvents Label5 As Label
    Friend WithEvents txtINITItemNumber As TextBox
    Friend WithEvents tmrFlashCount As Timer

#End Region

    ''' <summary>
    ''' Anchored, so the whole input must match: one of W, X, T or P, then 7 to 12 digits;
    ''' "W1234567" matches and "W123456" does not.
    ''' </summary>
    Private Const _tagSerialPattern As String = "^[WXTP][0-9]{7,12}$"
    ''' <summary>
    ''' Only W or X may follow the digit prefix, so "12W1234567" matches and "12T1234567" does not.
    ''' </summary>
    Private Const _twoDigitPrefixTagPattern As String = "^[0-9]{2}[WX][0-9]{7,12}$"
    Private Const _threeDigitPrefixTagPattern As String = "^[0-9]{3}[WX][0-9]{7,12}$"
    ''' <summary>
    ''' Accepts GROUP1 through GROUP20 with no leading zero, so "GROUP05" and "GROUP21" both fail.
    ''' </summary>
    Private Const _groupPattern As String = "^GROUP([1-9]|1[0-9]|20)$"
    ''' <summary>
    ''' Unanchored pieces for building larger patterns; this one accepts 1 to 255, with no zero and
    ''' no leading zeros.
    ''' </summary>
    Private Const _octetPattern As String = "([1-9]|[1-9][0-9]|1[0-9][0-9]|2[0-4][0-9]|25[0-5])"
    Private Const _dayPattern As String = "([1-9]|[1-2][0-9]|3[0-1])"
    Private Const _dayOfMonthPattern As String = "([1-9]|[1-2][0-9]|3[0-1])"
    Private Const _datePattern As String = "(200[8-9]|20[1-2][0-9]|203[0-1])-(0?[1-9]|1[0-2])-(0?[1-9]|[1-2][0-9]|3[0-1])"
    Private Const _tagTypePattern As String = "[1-3]"
    ''' <summary>
    ''' Accepts 0 to 16383 with no leading zeros.
    ''' </summary>
    Private Const _serialNumberPattern As String = "([0-9]|[1-9][0-9]|[1-9][0-9][0-9]|[1-9][0-9][0-9][0-9]|1[0-5][0-9][0-9][0-9]|16[0-2][0-9][0-9]|163[0-7][0-9]|1638[0-3])"
    ''' <summary>
    ''' Joins the pieces above with literal dots (octet.day.day.date.type.serial); for example,
    ''' "10.5.31.2015-7-04.2.16383" matches, and with no anchors a match may sit inside longer text.
    ''' </summary>
    Public Const RegexPatternTagUniqueId As String = "([1-9]|[1-9][0-9]|1[0-9][0-9]|2[0-4][0-9]|25[0-5])\.([1-9]|[1-2][0-9]|3[0-1])\.([1-9]|[1-2][0-9]|3[0-1])\.(200[8-9]|20[1-2][0-9]|203[0-1])-(0?[1-9]|1[0-2])-(0?[1-9]|[1-2][0-9]|3[0-1])\.[1-3]\.([0-9]|[1-9][0-9]|[1-9][0-9][0-9]|[1-9][0-9][0-9][0-9]|1[0-5][0-9][0-9][0-9]|16[0-2][0-9][0-9]|163[0-7][0-9]|1638[0-3])"

    Private _itemValidator As RenleTro.Windows.Forms.FormValidator
    Private _initValidator As RenleTro.Windows.Forms.FormValidator
    Private _deviceControl As M5eControl
    Private _runMode As RunModes
    Private _isBusy As Boolean
    Private _activeMenuButton As System.Windows.Forms.Button
    Private _readCount As Integer
    Private _failCount As Integer
    Private _currentItemNumber As String
    Private _initQuantity As Integer
    Private _countValue As Integer
    Private _scannedTagIds As List(Of String)
    Private _calvenexReader As RenleTro.CabineTRACK.CALVENEX.CALVENEX96
    Private _flashCounter As Integer
End Class
End Namespace
