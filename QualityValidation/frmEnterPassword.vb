Namespace QualityValidation
''' <summary>
''' Asks for the password of the options.
''' </summary>
Public Class frmEnterPassword
    Inherits System.Windows.Forms.Form

    Friend WithEvents txtPassword As TextBox
    Friend WithEvents btnOK As Button
    Friend WithEvents btnCancel As Button

    Public Sub New()
        Dim Caption As New Label With {.Text = "Password", .Location = New Point(12, 15), .AutoSize = True}
        ' Characters are masked as they are typed.
        txtPassword = New TextBox With {.Location = New Point(90, 12), .Width = 180, .UseSystemPasswordChar = True}
        ' Setting DialogResult on each button closes the modal dialog when that button is clicked
        ' and makes ShowDialog return that value, so no click handlers are needed.
        btnOK = New Button With {.Text = "OK", .Location = New Point(114, 48), .DialogResult = DialogResult.OK}
        btnCancel = New Button With {.Text = "Cancel", .Location = New Point(195, 48), .DialogResult = DialogResult.Cancel}
        Text = "Enter Password"
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        MinimizeBox = False
        MaximizeBox = False
        ClientSize = New Size(284, 84)
        ' Enter then acts as OK and Esc as Cancel.
        AcceptButton = btnOK
        CancelButton = btnCancel
        Controls.AddRange(New Control() {Caption, txtPassword, btnOK, btnCancel})
    End Sub

    Public ReadOnly Property Password() As String
        Get
            ' The text comes back as typed, spaces included; VerifyPassword trims it before its
            ' exact, case-sensitive comparison.
            Return txtPassword.Text
        End Get
    End Property

End Class
End Namespace
