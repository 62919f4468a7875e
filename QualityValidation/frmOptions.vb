Imports RenleTro.FTDI

Namespace QualityValidation
''' <summary>
''' The station's options: the reader (a COM port or the serial number of an FTDI USB reader), its
''' read power and whether labels are printed. OK saves them; the caller applies them.
''' </summary>
Public Class frmOptions
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The two radio buttons share this form as their container, so checking one unchecks the
    ''' other; OnOK reads only rbUsb to decide which reader setting to save.
    ''' </summary>
    Friend WithEvents rbComPort As RadioButton
    Friend WithEvents txtComPort As TextBox
    Friend WithEvents rbUsb As RadioButton
    Friend WithEvents cboSerialNumber As ComboBox
    Friend WithEvents nudReadPower As NumericUpDown
    Friend WithEvents chkUsePrinter As CheckBox
    Friend WithEvents btnOK As Button
    Friend WithEvents btnCancel As Button

    ''' <summary>
    ''' While a validation run is active the reader cannot be changed.
    ''' </summary>
    Public Sub New(ByVal Reader As M5eControl, ByVal ValidationActive As Boolean)
        Dim Devices As List(Of FTDI.DeviceInfo) = Nothing
        Try
            ' If listing devices throws, the Catch gives an empty list, so the code below can
            ' still call Exists and Select and the USB choice is simply not offered.
            FTDIUSBPort.GetDeviceList(Devices)
        Catch ex As Exception
            Devices = New List(Of FTDI.DeviceInfo)
        End Try
        ' The saved reader counts as USB only when it equals the serial number of a listed device;
        ' a saved port name such as "COM3" leaves the COM port option checked.
        Dim IsUsb As Boolean = Devices.Exists(Function(Device) Device.SerialNumber = My.Settings.CurrentReader)

        rbComPort = New RadioButton With {.Text = "COM port", .Location = New Point(12, 12), .Width = 110, .Checked = Not IsUsb}
        txtComPort = New TextBox With {.Location = New Point(130, 12), .Width = 200, .Text = My.Settings.ComPort}
        rbUsb = New RadioButton With {.Text = "USB reader", .Location = New Point(12, 44), .Width = 110, .Checked = IsUsb}
        cboSerialNumber = New ComboBox With {.Location = New Point(130, 44), .Width = 200, .DropDownStyle = ComboBoxStyle.DropDownList}
        cboSerialNumber.Items.AddRange(Devices.Select(Function(Device) CObj(Device.SerialNumber)).ToArray())
        ' Selecting by value leaves SelectedIndex at -1 when nothing matches, and the next line
        ' then falls back to the first listed device.
        If IsUsb Then cboSerialNumber.SelectedItem = My.Settings.CurrentReader
        If cboSerialNumber.SelectedIndex < 0 AndAlso cboSerialNumber.Items.Count > 0 Then cboSerialNumber.SelectedIndex = 0
        rbComPort.Enabled = Not ValidationActive
        ' USB can be chosen only when no validation run is active and at least one device was
        ' listed.
        rbUsb.Enabled = Not ValidationActive AndAlso cboSerialNumber.Items.Count > 0
        Dim PowerCaption As New Label With {.Text = "Read power (dBm)", .Location = New Point(12, 82), .Width = 115}
        ' The saved power is clamped into the reader's range before it is assigned, since a Value
        ' outside Minimum to Maximum would throw.
        nudReadPower = New NumericUpDown With {.Location = New Point(130, 80), .Width = 80, .DecimalPlaces = 1,
                                                .Minimum = CDec(M5eControl.MinTxPower_dBm), .Maximum = CDec(M5eControl.MaxTxPower_dBm),
                                                .Value = CDec(Math.Min(Math.Max(My.Settings.ReaderPower, M5eControl.MinTxPower_dBm), M5eControl.MaxTxPower_dBm))}
        chkUsePrinter = New CheckBox With {.Text = "Print labels", .Location = New Point(12, 114), .Width = 200, .Checked = My.Settings.UsePrinter}
        btnOK = New Button With {.Text = "OK", .Location = New Point(174, 150)}
        ' Cancel closes the dialog through its DialogResult alone, while OK has none so that OnOK
        ' can save the settings first.
        btnCancel = New Button With {.Text = "Cancel", .Location = New Point(255, 150), .DialogResult = DialogResult.Cancel}

        Text = "Options"
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        MinimizeBox = False
        MaximizeBox = False
        ClientSize = New Size(344, 188)
        AcceptButton = btnOK
        CancelButton = btnCancel
        Controls.AddRange(New Control() {rbComPort, txtComPort, rbUsb, cboSerialNumber, PowerCaption, nudReadPower, chkUsePrinter, btnOK, btnCancel})
        AddHandler btnOK.Click, AddressOf OnOK
    End Sub

    Private Sub OnOK(ByVal sender As Object, ByVal e As EventArgs)
        ' CurrentReader ends up holding either a USB serial number or the trimmed COM port text,
        ' which is also kept in ComPort.
        If rbUsb.Checked Then
            My.Settings.CurrentReader = CStr(cboSerialNumber.SelectedItem)
        Else
            My.Settings.ComPort = txtComPort.Text.Trim()
            My.Settings.CurrentReader = My.Settings.ComPort
        End If
        My.Settings.ReaderPower = CDbl(nudReadPower.Value)
        My.Settings.UsePrinter = chkUsePrinter.Checked
        ' Settings are saved before DialogResult is set, because setting it closes the dialog.
        My.Settings.Save()
        DialogResult = DialogResult.OK
    End Sub

End Class
End Namespace
