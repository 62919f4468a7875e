Option Strict On
Option Explicit On

Namespace My.Resources

    Partial Friend Module Resources

        ''' <summary>
        ''' Each getter reads the string again on every access, so a change to resourceCulture takes
        ''' effect on the next read.
        ''' </summary>
        Friend ReadOnly Property LG_LoadSettingSuccess() As String
            Get
                Return ResourceManager.GetString("LG_LoadSettingSuccess", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LG_LoadSettingFailed() As String
            Get
                ' The key text must match the resource name exactly, because ResourceManager
                ' lookups are case-sensitive by default.
                Return ResourceManager.GetString("LG_LoadSettingFailed", resourceCulture)
            End Get
        End Property

        ''' <summary>
        ''' {0}: the kind of user.
        ''' </summary>
        Friend ReadOnly Property LG_ProgramStart() As String
            Get
                ' The result is a format pattern, so callers pass it through String.Format with
                ' the kind of user, or the {0} shows as is.
                Return ResourceManager.GetString("LG_ProgramStart", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ValidMain_CT_ConfirmStopBarcodeReadMode() As String
            Get
                Return ResourceManager.GetString("ValidMain_CT_ConfirmStopBarcodeReadMode", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ValidMain_CT_ConfirmStopTagValidationMode() As String
            Get
                Return ResourceManager.GetString("ValidMain_CT_ConfirmStopTagValidationMode", resourceCulture)
            End Get
        End Property

        ''' <summary>
        ''' {0}: what the station is doing.
        ''' </summary>
        Friend ReadOnly Property ValidMain_CT_ConfirmStopMode() As String
            Get
                ' This pattern needs one argument, and String.Format throws a FormatException if
                ' none is supplied.
                Return ResourceManager.GetString("ValidMain_CT_ConfirmStopMode", resourceCulture)
            End Get
        End Property

    End Module

End Namespace
