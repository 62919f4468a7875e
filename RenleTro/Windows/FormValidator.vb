Imports System.Runtime.CompilerServices
Imports System.Windows.Forms

Namespace Windows.Forms
    ''' <summary>
    ''' Checks the controls of a form as their text changes. Each control has its own check; the
    ''' form is valid when every control is.
    ''' </summary>
    Public Class FormValidator

        ''' <summary>
        ''' Raised after a control was checked, with the result of its check.
        ''' </summary>
        Public Event ControlValidated(ByVal Ctrl As Control, ByVal IsValid As Boolean)

        Private ReadOnly mValidators As New Dictionary(Of Control, Func(Of Control, Boolean))
        Private ReadOnly mResults As New Dictionary(Of Control, Boolean)
        Private ReadOnly mIndicators As New Dictionary(Of Control, Control)

        ''' <summary>
        ''' Checks Ctrl with Validator each time its text changes, and now when ValidateNow is set.
        ''' Indicator, where given, is shown while Ctrl is not valid.
        ''' </summary>
        Public Sub SetValidatorFor(ByVal Ctrl As Control, ByVal Indicator As Control, ByVal Validator As Func(Of Control, Boolean), ByVal ValidateNow As Boolean)
            mValidators(Ctrl) = Validator
            mIndicators(Ctrl) = Indicator
            mResults(Ctrl) = False
            AddHandler Ctrl.TextChanged, AddressOf OnTextChanged
            If ValidateNow Then Validate(Ctrl)
        End Sub

        Public ReadOnly Property IsValid() As Boolean
            Get
                Return mResults.Values.All(Function(Result) Result)
            End Get
        End Property

        Private Sub OnTextChanged(ByVal sender As Object, ByVal e As EventArgs)
            Validate(DirectCast(sender, Control))
        End Sub

        Private Sub Validate(ByVal Ctrl As Control)
            Dim Result As Boolean = mValidators(Ctrl)(Ctrl)
            mResults(Ctrl) = Result
            If mIndicators(Ctrl) IsNot Nothing Then mIndicators(Ctrl).Visible = Not Result
            RaiseEvent ControlValidated(Ctrl, Result)
        End Sub

    End Class

    ''' <summary>
    ''' Control changes that may be made from any thread: they run on the control's own thread.
    ''' </summary>
    Public Module ControlExtensions

        <Extension()>
        Public Sub SetText(ByVal Ctrl As Control, ByVal Text As String)
            If Ctrl.InvokeRequired Then
                Ctrl.Invoke(New Action(Of Control, String)(AddressOf SetText), Ctrl, Text)
            Else
                Ctrl.Text = Text
            End If
        End Sub

        <Extension()>
        Public Sub SetBackColor(ByVal Ctrl As Control, ByVal Color As Drawing.Color)
            If Ctrl.InvokeRequired Then
                Ctrl.Invoke(New Action(Of Control, Drawing.Color)(AddressOf SetBackColor), Ctrl, Color)
            Else
                Ctrl.BackColor = Color
            End If
        End Sub

    End Module
End Namespace
