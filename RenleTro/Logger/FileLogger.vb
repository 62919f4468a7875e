Imports System.IO

Namespace Logger
''' <summary>
''' Writes each message as one line appended to a per-day file in mLogFileDir, so each calendar day
''' gets its own file.
''' </summary>
Public Class FileLogger
    Inherits Logger

    Protected mLogFileDir As String = Nothing 'Full path of log file directory (default is user's existing Desktop folder)
    Protected mLogFileNamePrefix As String = Nothing 'Used as a prefix to the timestamp to create filename
    Protected mLogFileLockObj As New Object 'Used to make file logging thread safe

    Public Sub New()
        MyBase.New()
        InitLogFilePath()
        mLogFileNamePrefix = My.Application.Info.AssemblyName
    End Sub

    Public Sub New(ByVal LogLevel As LogLevel)
        MyBase.New(LogLevel)
        InitLogFilePath()
        mLogFileNamePrefix = My.Application.Info.AssemblyName
    End Sub

    Public Sub New(ByVal LogLevel As LogLevel, ByVal LogFileDir As String, ByVal LogFileNamePrefix As String)
        MyBase.New(LogLevel)
        SetLogFileDirectory(LogFileDir)
        mLogFileNamePrefix = LogFileNamePrefix
    End Sub

    Public Property LogFilePath() As String
        Get
            Return mLogFileDir
        End Get
        Set(ByVal Value As String)
            SetLogFileDirectory(Value)
        End Set
    End Property

    Public ReadOnly Property LogFileNamePrefix() As String
        Get
            Return mLogFileNamePrefix
        End Get
    End Property

    Public ReadOnly Property CurrentLogFileName() As String
        Get
            Return GetLogFileNameForTimestamp(DateTime.Now)
        End Get
    End Property

    Public Sub SetLogFileDirectory(ByVal Dir As String)
        Try
            ' Relative paths resolve against the current directory. Any failure here (null, empty,
            ' bad characters, no access) is caught, and the previous directory is kept.
            Dir = IO.Path.GetFullPath(Dir)
            If (Not IO.Directory.Exists(Dir)) Then
                IO.Directory.CreateDirectory(Dir)
            End If
            ' Assigned only once the directory exists or was just created.
            mLogFileDir = Dir
        Catch ex As Exception
        End Try
    End Sub

    'Returns true if it succeeded
    Protected Friend Overrides Function LogMessage(ByVal Timestamp As DateTime, ByVal Level As LogLevel, ByVal Fmt As String, ByVal ParamArray Params() As Object) As Boolean
        Try
            'NOTE: Don't log exceptions here because it may cause infinite recursion
            Return LogMessageToFile(Timestamp, GetLogMessage(Timestamp, Level, Fmt, Params))
        Catch ex As Exception
            ReportError(ex)
        End Try
        Return False
    End Function

    'Get a log filename from a datetime
    'The default format is "AppName-2010-01-15.log" (e.g. NOTE: The app name is from My.Application.Info.AssemblyName)
    'Override if you want to change the filename
    Protected Function GetLogFileNameForTimestamp(ByVal dt As DateTime) As String
        ' With prefix "App" and a date of 2010-01-15 this gives "App-2010-01-15.log" inside
        ' mLogFileDir.
        Return Path.Combine(mLogFileDir, mLogFileNamePrefix + "-" + dt.ToString("yyyy-MM-dd") + ".log")
    End Function

    'Returns true if it succeeded
    Protected Function LogMessageToFile(ByVal Timestamp As DateTime, ByVal Message As String) As Boolean
        Try
            ' The directory is checked on every write, so it is recreated if it was deleted after
            ' being set.
            If (Not IO.Directory.Exists(mLogFileDir)) Then
                IO.Directory.CreateDirectory(mLogFileDir)
            End If
            'Do this within a lock in case a previous thread is still doing it (we have observed app hangs before that seemed to be caused by two threads trying to write to this same file - this SHOULD prevent that)
            SyncLock mLogFileLockObj
                ' The file is chosen from the message timestamp, not the write time, so a message
                ' stamped after midnight goes to the next day's file. The lock belongs to this
                ' instance only, so two FileLogger objects writing to the same file do not block
                ' each other.
                Dim LogFilePath As String = GetLogFileNameForTimestamp(Timestamp)
                ' AppendText creates the file if it is missing. Using closes it after each line,
                ' so no handle stays open between messages.
                Using sw As StreamWriter = File.AppendText(LogFilePath)
                    sw.WriteLine(Message)
                End Using
            End SyncLock
            Return True
        Catch ex As Exception
            ReportError(ex)
        End Try
        Return False
    End Function

    'Initialize the log file path so that it points to the best directory available
    'If it's already initialized and the directory still exists, this function does nothing.
    'Note: This is thread-safe - you can call it as much as you want
    'While the code here initializes to the best directory automatically, you can customize it by creating a sub-class of FileLogger instead of just using FileLogger itself.
    Protected Sub InitLogFilePath()
        ' A Static local in an instance method keeps one value per FileLogger object. The path is
        ' built on that object's first call and reused after that.
        Static sLogFilePath As String = Nothing
        If (sLogFilePath Is Nothing) Then
            Dim AppName As String = ProgramInfo.GetAppName()
            Dim CoName As String = ProgramInfo.GetCompanyName()

            'Initialize LogFilePath to be underneath the user's MyApp folder
            'To find an optimum directory to store the log file... It will look like this:
            'C:\Documents and Settings\User\Application Data\Company\App\1.0.0.0\logs\
            'C:\Documents and Settings\User\Local Settings\Application Data\Company\App\1.0.0.0\logs\
            'C:\Users\User\AppData\Company\App\1.0.0.0\logs\
            'C:\Users\User\AppData\Local\Company\App\1.0.0.0\logs\

            'Build the company & app related parts of the path
            Dim SubPath As String = CoName
            ' Characters that GetInvalidPathChars reports are stripped from the company name only.
            ' AppName is used as given.
            For Each c As Char In System.IO.Path.GetInvalidPathChars
                SubPath = SubPath.Replace(c, "")
            Next
            SubPath += "\" + AppName
            SubPath += "\logs"

            'Combine the application data (MyApp) path with that (best alternative to the sub path would be the non-roaming version of MyApp which would be MyApp-Local)
            sLogFilePath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) 'Folder.MyApp
            ' With company "Co" and app "App" this becomes the roaming ApplicationData folder plus
            ' "Co\App\logs".
            sLogFilePath = Path.Combine(sLogFilePath, SubPath)
        End If
        ' Runs on every call, so a missing directory is created again.
        SetLogFileDirectory(sLogFilePath) 'This is thread-safe since it uses no global/shared variables (sLogFilePath is static which means it doesn't get reset on every function call - instead it is permanent like a global/shared variable would be)
    End Sub

End Class
End Namespace
