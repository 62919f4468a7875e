Imports RenleTro.Logger

'The tests share AppLogger's list of loggers
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class LoggerTests

    ''' <summary>
    ''' Collects everything written to Trace, so the test can count what DebugLogger emitted.
    ''' </summary>
    Private Class CaptureListener
        Inherits TraceListener
        Public ReadOnly Lines As New List(Of String)
        Public Overrides Sub Write(message As String)
            Lines.Add(message)
        End Sub
        Public Overrides Sub WriteLine(message As String)
            Lines.Add(message)
        End Sub
    End Class

    <Fact>
    Public Sub MessageReachesDayFileAndDebugLoggerAndLevelFilters()
        Dim Dir As String = Path.Combine(Path.GetTempPath(), "logtest-" & Guid.NewGuid().ToString("N"))
        Dim File As New FileLogger(LogLevel.Warning, Dir, "LoggerTests")
        Dim Capture As New CaptureListener
        Trace.Listeners.Add(Capture)
        ' Clears loggers left by other tests, so only the two added here receive messages.
        AppLogger.Clear()
        AppLogger.Add(File)
        AppLogger.Add(New DebugLogger(LogLevel.Error))
        Try
            Log(LogLevel.Error, "pump {0} failed", 7)
            Log(LogLevel.Warning, "pump {0} slow", 8)
            Log(LogLevel.Information, "pump {0} started", 9)
        Finally
            Trace.Listeners.Remove(Capture)
        End Try

        ' The day file is named "<name>-yyyy-MM-dd.log" in the given directory.
        Dim DayFile As String = Path.Combine(Dir, "LoggerTests-" & DateTime.Now.ToString("yyyy-MM-dd") & ".log")
        Assert.Equal(DayFile, File.CurrentLogFileName)
        Dim Lines As String() = IO.File.ReadAllLines(DayFile)
        ' The Warning-level file keeps the Error and Warning lines and drops Information. The
        ' Error-level debug logger keeps just the one Error line.
        Assert.Equal(2, Lines.Length)
        Assert.EndsWith("pump 7 failed", Lines(0))
        Assert.EndsWith("pump 8 slow", Lines(1))
        Assert.Equal(1, Capture.Lines.Count)
        Assert.EndsWith("pump 7 failed", Capture.Lines(0))
    End Sub

End Class
