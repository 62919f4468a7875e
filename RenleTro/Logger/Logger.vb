Namespace Logger

#Region "Logger Class - Base of every log destination.................................................."

'Log checks the level of a message against the level of this Logger, then hands it to LogMessage.
'A Logger with level L writes the messages whose level is L or lower (lower is more important).
Public MustInherit Class Logger
    Protected mLevel As LogLevel = LogLevel.Information 'Most detailed level this Logger writes

    Public Sub New()
    End Sub

    Public Sub New(ByVal LogLevel As LogLevel)
        mLevel = LogLevel
    End Sub

    Public Property Level() As LogLevel
        Get
            Return mLevel
        End Get
        Set(ByVal Value As LogLevel)
            mLevel = Value
        End Set
    End Property

    'Returns true if the message was logged
    Public Function Log(ByVal Level As LogLevel, ByVal Fmt As String, ByVal ParamArray Params() As Object) As Boolean
        If Level > mLevel Then Return False
        Return LogMessage(DateTime.Now, Level, Fmt, Params)
    End Function

    'Same as above, except log the message even if its level is above the current level
    Public Function LogUnconditionally(ByVal Level As LogLevel, ByVal Fmt As String, ByVal ParamArray Params() As Object) As Boolean
        Return LogMessage(DateTime.Now, Level, Fmt, Params)
    End Function

    'The line written for a message: "2010-01-15 13:45:00.123 Warning: text"
    Protected Function GetLogMessage(ByVal Timestamp As DateTime, ByVal Level As LogLevel, ByVal Fmt As String, ByVal ParamArray Params() As Object) As String
        Return String.Concat(Timestamp.ToString("yyyy-MM-dd HH:mm:ss.fff"), " ", Level.ToString(), ": ", String.Format(Fmt, Params))
    End Function

    'Sends the message to the destination; returns true if it succeeded
    Protected Friend MustOverride Function LogMessage(ByVal Timestamp As DateTime, ByVal Level As LogLevel, ByVal Fmt As String, ByVal ParamArray Params() As Object) As Boolean

End Class

#End Region

#Region "Log Functions - Send a message to every Logger of AppLogger..................................."

Public Module LogFunctions

    Public Sub Log(ByVal Level As LogLevel, ByVal Fmt As String, ByVal ParamArray Params() As Object)
        AppLogger.LogMsg(Level, Fmt, Params)
    End Sub

    'A warning that every Logger writes, whatever its level
    Public Sub LogRawWarning(ByVal Fmt As String, ByVal ParamArray Params() As Object)
        AppLogger.LogMsgUncond(LogLevel.Warning, Fmt, Params)
    End Sub

End Module

#End Region

End Namespace
