Option Explicit On

Imports System
Imports System.Diagnostics

Namespace Logger

'A Logger is an object that takes logging statements and sends them to somewhere like a file or database.
'To add a Logger to be the recipient of all log messages, call AppLogger.AddLogger. You can send different Logger classes log messages to get sent to more than one destination, but usually one is enough.
'The Logger.Log function checks the log level and if the message should be logged, it calls the overridable log function which is usually overriden to send log statements somewhere.
'Note: Make sure that AddLogger/RemoveLogger are not called while you are calling LogMsg (otherwise an exception may occur)

#Region "AppLogger Class - Holds the list of Loggers.................................................."

'AppLogger is the applications logger object.
'It holds a list of loggers which can filter and dispatch messages which may be of different importance to different places (such as your screen, a window, a file, a database table, or elsewhere).

Public NotInheritable Class AppLogger
    ''' <summary>
    ''' This list is also the lock object for every shared member, so Add, Remove and Clear wait
    ''' while a message is being dispatched.
    ''' </summary>
    Shared Loggers As List(Of Logger) = New List(Of Logger) 'List of Loggers that will receive log messages 

    ''' <summary>
    ''' Runs once, before the first use of AppLogger, and installs the two default destinations.
    ''' </summary>
    Shared Sub New()
        'By default, simply send all messages that are logged to a console
        'In case a log file fails to be created in the file system, a console will only cause errors while debugging (that is, if a console window wasn't opened)
        VBUtils.AddToCollection(Loggers, New DebugLogger(LogLevel.WARNING)) 'Only show the WARNING, ERROR and FATAL to the console
        VBUtils.AddToCollection(Loggers, New FileLogger(LogLevel.DEBUG)) 'Show all log messages by default to the log file
    End Sub

    'Clear all loggers in the list of destinations
    Public Shared Sub Clear()
        SyncLock Loggers
            Loggers.Clear()
        End SyncLock
    End Sub

    'Add a Logger to the list of destinations
    Public Shared Sub Add(ByVal Logger As Logger)
        SyncLock Loggers
            ' A logger that is already present is not added again, so it never receives the same
            ' message twice.
            If (Not VBUtils.FindInCollection(Loggers, Logger)) Then
                VBUtils.AddToCollection(Loggers, Logger)
            End If
        End SyncLock
    End Sub

    'Remove a Logger from the list of destinations
    Public Shared Sub Remove(ByVal Logger As Logger)
        SyncLock Loggers
            ' Removing a logger that is not in the list does nothing.
            If (VBUtils.FindInCollection(Loggers, Logger)) Then
                Loggers.Remove(Logger)
            End If
        End SyncLock
    End Sub

    'Log a message to all loggers that are active
    Public Shared Sub LogMsg(ByVal Level As LogLevel, ByVal Fmt As String, ByVal ParamArray Params() As Object)
        SyncLock Loggers
            ' The lock is reentrant, so a logger that calls Add, Remove or Clear on this thread
            ' during dispatch changes the list mid-enumeration, and For Each then throws.
            For Each Logger As Logger In Loggers
                Try
                    ' Each logger's exception is caught on its own, so the remaining loggers still
                    ' get the message.
                    Logger.Log(Level, Fmt, Params)
                Catch ex As Exception
                    VBUtils.ReportError(ex)
                End Try 'Don't propagate exceptions that occur without user knowledge - this way someone can log some information if something goes wrong
            Next
        End SyncLock
    End Sub

    'Same as above, except log the message even if the level is below the current level
    Public Shared Sub LogMsgUncond(ByVal Level As LogLevel, ByVal Fmt As String, ByVal ParamArray Params() As Object)
        SyncLock Loggers
            For Each Logger As Logger In Loggers
                ' There is no per-logger catch here, so one logger's exception skips the rest and
                ' reaches the caller.
                Logger.LogUnconditionally(Level, Fmt, Params)
            Next
        End SyncLock
    End Sub

End Class
#End Region

#Region "DebugLogger Class..........................................................................."

''' <summary>
''' Sends messages to Debug.WriteLine, which only runs in builds where the DEBUG symbol is defined.
''' </summary>
Public Class DebugLogger
    Inherits Logger

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal LogLevel As LogLevel)
        MyBase.New(LogLevel)
    End Sub

    'Returns true if it succeeded
    Protected Friend Overrides Function LogMessage(ByVal Timestamp As DateTime, ByVal Level As LogLevel, ByVal Fmt As String, ByVal ParamArray Params() As Object) As Boolean
        Try
            'NOTE: Don't log exceptions here because it may cause infinite recursion
            Debug.WriteLine(GetLogMessage(Timestamp, Level, Fmt, Params))
            Return True
        Catch ex As Exception
            ReportError(ex)
        End Try
        Return False 'Unable to log to console
    End Function

End Class

#End Region

End Namespace
