Imports System.Net
Imports System.Net.Sockets

'Runs stubs/M5eReader on a free loopback port with a tag field file of the test's own
Public Class SimulatedReader
    Implements IDisposable

    ''' <summary>
    ''' Tests read this file after writes and kills to see the tags as the simulator left them.
    ''' </summary>
    Public ReadOnly FieldFile As String = Path.GetTempFileName()
    Public ReadOnly Port As Integer
    'What the reader printed: the read power it was given
    Public ReadOnly Output As New Text.StringBuilder
    Private ReadOnly mProcesses As New List(Of Process)
    Private mReader As Process

    Public Sub New(ByVal ParamArray Tags() As String)
        File.WriteAllLines(FieldFile, Tags)
        Port = FreePort()
        StartReader()
    End Sub

    Public Sub StartReader()
        ' The reader gets its field file and port as arguments and runs under mono.
        mReader = Start("mono", String.Format("""{0}"" ""{1}"" {2}", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "M5eReader.exe"), FieldFile, Port))
        AddHandler mReader.OutputDataReceived, Sub(Sender As Object, e As DataReceivedEventArgs)
                                                   SyncLock Output
                                                       Output.AppendLine(e.Data)
                                                   End SyncLock
                                               End Sub
        ' Needed before OutputDataReceived fires at all.
        mReader.BeginOutputReadLine()
        ' Probes the port until a connection succeeds. After 20 seconds the When filter fails, so
        ' the SocketException reaches the caller.
        Dim Deadline As Date = Date.Now.AddSeconds(20)
        Do
            Try
                Using Probe As New TcpClient("127.0.0.1", Port)
                End Using
                Exit Do
            Catch ex As SocketException When Date.Now < Deadline
                System.Threading.Thread.Sleep(100)
            End Try
        Loop
    End Sub

    Public Sub StopReader()
        ' Port and FieldFile stay set, so StartReader can bring the reader back on the same port
        ' with the same tags.
        mReader.Kill()
        mReader.WaitForExit()
    End Sub

    Public Shared Function FreePort() As Integer
        Dim Listener As New TcpListener(IPAddress.Loopback, 0)
        Listener.Start()
        ' Port 0 lets the system pick a free port, which is read back before the listener is
        ' stopped.
        FreePort = CType(Listener.LocalEndpoint, IPEndPoint).Port
        Listener.Stop()
    End Function

    Public Function Start(ByVal Program As String, ByVal Arguments As String) As Process
        Start = Process.Start(New ProcessStartInfo(Program, Arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' Every started process is kept so Dispose can kill it.
        mProcesses.Add(Start)
    End Function

    ''' <summary>
    ''' A pseudo-terminal joined by socat to the reader, as the COM port of the program.
    ''' </summary>
    Public Function SerialPort(Optional ByVal Link As String = Nothing) As String
        If Link Is Nothing Then Link = Path.Combine(Path.GetTempPath(), "tty" & Port)
        Start("socat", String.Format("pty,link={0},raw,echo=0 tcp:127.0.0.1:{1}", Link, Port))
        Dim Deadline As Date = Date.Now.AddSeconds(10)
        ' socat creates the link once the pseudo-terminal exists. After 10 seconds the path is
        ' returned even if it is still missing.
        While Not File.Exists(Link) AndAlso Date.Now < Deadline
            System.Threading.Thread.Sleep(100)
        End While
        Return Link
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each Running As Process In mProcesses
            ' Kills the reader and any socat bridge still running.
            If Not Running.HasExited Then Running.Kill()
        Next
    End Sub
End Class
