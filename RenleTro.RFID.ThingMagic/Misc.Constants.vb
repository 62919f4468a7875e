Namespace RenleTro.RFID.ThingMagic

    Partial Public Module Misc

        Public Const NUL As Char = ChrW(0)
        Public Const UNDERSCORE As String = "_"
        ''' <summary>
        ''' This is typed as StatusCode, so it compares with a reply status without a cast.
        ''' </summary>
        Public Const CommandOK As StatusCode = StatusCode.CommandOK

        ' Sub-parameters of the reader parameter reads, and the parameter type of a reply that
        ' also carries limits
        Public Const GET_VERSION_PARAM As Byte = &H10
        ''' <summary>
        ''' These codes run in order from &amp;H10 (GET_VERSION_PARAM) to &amp;H15, and each selects
        ''' one value of a reader parameter read.
        ''' </summary>
        Public Const GET_CONNECTED_PORTS_PARAM As Byte = &H11
        Public Const GET_READ_TX_POWER_PARAM As Byte = &H12
        Public Const GET_WRITE_TX_POWER_PARAM As Byte = &H13
        Public Const GET_LBT_TIME_PARAM As Byte = &H14
        Public Const GET_CURRENT_PROTOCOL_PARAM As Byte = &H15
        Public Const CODE_DIAGNOSTIC_PARAMETER As Byte = 1
        ''' <summary>
        ''' The value byte of a reader or protocol parameter reply (option or protocol, key, value).
        ''' </summary>
        Public Const OS_UNSIGNED_CODE As Integer = 2
        Public Const SIZE_DIRECT_MSG_GET_LBT_TIME_RSP As Integer = 5
        Public Const PIN_GP_00 As Integer = 0
        Public Const PIN_GP_01 As Integer = 1
        ''' <summary>
        ''' 5 is past the last named UserMode (HandHeld = 4), so CType is needed. A UserMode holding
        ''' this value has no member name, and ToString gives "5".
        ''' </summary>
        Public Const AUTO_MODE_DEPRECATED As UserMode = CType(5, UserMode)

        Public Const ALREADY_CONNECTED_ERROR As String = "The reader is already connected."
        Public Const NOT_CONNECTED_ERROR As String = "The reader is not connected."
        Public Const INVALID_PARAMETER_ERROR As String = "Invalid parameter."
        Public Const PARAM_INVALID As String = "The value is not valid."
        Public Const HOP_TABLE_EXCEEDED As String = "The hop table holds too many frequencies."
        Public Const DEPRECATED_MODE As String = "This mode is no longer supported."
        ''' <summary>
        ''' Each {0} is filled by a String.Format argument.
        ''' </summary>
        Public Const SENDING_CMD As String = "Sending {0}"
        Public Const RECEIVED_RSP As String = "Received {0}"
        Public Const FAILED_TO_WRITE_SERIAL As String = "Could not send {0}"
        Public Const FAILED_TO_READ_SERIAL As String = "No reply from the reader."

        ''' <summary>
        ''' Value as 8 hex digits, less trailing Trim characters.
        ''' </summary>
        Public Function TrimTrailingZeros(ByVal Value As UInt32, ByVal Trim As Char) As String
            ' X8 pads to eight digits before trimming, so only low-order digits are removed. For
            ' example, &H12340000 with Trim "0"c gives "12340000" and then "1234". A Value of 0
            ' gives an empty string.
            Return Value.ToString("X8").TrimEnd(Trim)
        End Function

        Public Function TrimTrailingZeros(ByVal Value As String, ByVal Trim As Char) As String
            ' This only trims the end. A Nothing Value throws NullReferenceException.
            Return Value.TrimEnd(Trim)
        End Function

    End Module

End Namespace
