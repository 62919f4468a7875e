Imports RenleTro.CabineTRACK.CALVENEX

Namespace My

    Partial Friend Class MyApplication

        ''' <summary>
        ''' The tag encodings the station reads are registered before its main window opens.
        ''' </summary>
        Protected Overrides Sub OnCreateMainForm()
            CALVENEX96.Register()
            CALVENEXPlacardFactory.Register()
            CALVENEXEmployeeFactory.Register()
            CALVENEXBayTagFactory.Register()
            MainForm = Global.QualityValidation.frmMain
        End Sub

    End Class

End Namespace
