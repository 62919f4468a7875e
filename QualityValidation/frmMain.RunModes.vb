' Switches the form's main tab between tag validation and tag reading when a menu button is
' clicked, shading the clicked button and remembering it in _activeButton so a repeat click is
' ignored; the enum lists numbered run modes.
Namespace QualityValidation
    Partial Public Class frmMain
        Inherits System.Windows.Forms.Form

        'Button that was last clicked

        Private Sub SelectTabForButton(ByVal ClickedButton As Button)
            'Navigate to the selected tab page and shade selected button
            MenuValidationButton.BackColor = ColorTranslator.FromHtml(BACKCOLOR_SELECTEDMODE)
            ' Both menu buttons are reset first, so at most the clicked one ends up shaded as
            ' active.
            MenuReadTagButton.BackColor = ColorTranslator.FromHtml(BACKCOLOR_SELECTEDMODE)
            ' A Nothing argument leaves both buttons reset and the tab and _activeButton
            ' unchanged.
            If Not (ClickedButton Is Nothing) Then
                ClickedButton.BackColor = ColorTranslator.FromHtml(BACKCOLOR_ACTIVEMODE)
                ' Clicking the already active button keeps its shading but skips the tab switch.
                If ClickedButton Is _activeButton Then
                    Exit Sub
                Else
                    Select Case ClickedButton.Name
                        Case MenuValidationButton.Name, MenuReadTagButton.Name
                            ' Each button opens its own page.
                            MainTabs.SelectTab(If(ClickedButton Is MenuValidationButton, TagValidationTab, ReadTagsTab))
                    End Select
                    _activeButton = ClickedButton
                End If
            End If
        End Sub

        Private Sub HandleFormLoad(ByVal sender As Object, ByVal e As System.EventArgs)
        End Sub

        Protected Enum RunModes As Integer
            Idle = 0
            TagInitialization = 1
            ReadTags = 2
            ValidateReadTags = 3
            ''' <summary>
            ''' ValidateTags is an alias with value 3, so it compares equal to ValidateReadTags.
            ''' </summary>
            ValidateTags = ValidateReadTags
            KillTags = 4
            ReadTagForKill = 5
        End Enum

    End Class
End Namespace
