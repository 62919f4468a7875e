Namespace Logger
    'Debug Levels
    Public Enum LogLevel
        ''' <summary>
        ''' None is 0, so an unset level means no messages; each higher number adds detail, ending
        ''' with Configuration at 5.
        ''' </summary>
        None = 0 'No Messages
        Critical = 1 'Error that will most likely cause the app (or part of it) to stop working
        [Error] = 2 'Error that should be able to be handled automatically upon deployment to a larger user base
        Warning = 3 'We want to know if something unexpected happened, but is handled if the user cannot do something about this
        Information = 4 'Nice to know messages - app start/stop/setting values etc
        Configuration = 5 'Includes configuration language statements. Usually used during development, or diagnosis of an issue.
        'Other names of the same levels
        Alert = Critical
        Err = [Error]
        Errors = [Error]
        Warn = Warning
        Info = Information
        Messages = Information
        Debug = Configuration
    End Enum

End Namespace
