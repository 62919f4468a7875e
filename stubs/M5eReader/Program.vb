' Stand-in for the ThingMagic M5e RFID reader, for the program and its tests. It listens on a
' loopback TCP port and answers the reader's serial protocol frames for the tags of a field file,
' which it writes back after every change (write, kill).
' Usage: M5eReader.exe <tag field file> [port, default 8081]
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports RenleTro.RFID.ThingMagic

Module Program

    Function Main(ByVal Args() As String) As Integer
        If Args.Length < 1 Then
            Console.Error.WriteLine("Usage: M5eReader.exe <tag field file> [port]")
            Return 2
        End If
        Dim Device As New Reader(New TagField(Args(0)))
        Dim Listener As New TcpListener(IPAddress.Loopback, If(Args.Length > 1, CInt(Args(1)), 8081))
        Listener.Start()
        Console.WriteLine("M5e reader on {0}", Listener.LocalEndpoint)
        While True
            Dim Client As TcpClient = Listener.AcceptTcpClient()
            Dim Session As New Thread(Sub() Serve(Device, Client))
            Session.IsBackground = True
            Session.Start()
        End While
        Return 0
    End Function

    ''' <summary>
    ''' Answers the frames of one host until it closes the link. A frame whose CRC is wrong gets no
    ''' answer.
    ''' </summary>
    Private Sub Serve(ByVal Device As Reader, ByVal Client As TcpClient)
        Using Client
            Dim Stream As NetworkStream = Client.GetStream()
            Dim Pending() As Byte = {}
            Dim Buffer(1023) As Byte
            Try
                Dim Count As Integer = Stream.Read(Buffer, 0, Buffer.Length)
                While Count > 0
                    Pending = Pending.Concat(Buffer.Take(Count)).ToArray()
                    Do
                        Dim Start As Integer = Array.IndexOf(Pending, CByte(&HFF))
                        If Start < 0 Then Pending = {} : Exit Do
                        Pending = Pending.Skip(Start).ToArray()
                        Dim Before() As Byte = Pending
                        Dim Frame As MercuryFrame = MercuryFrame.TryParse(Pending, False)
                        If Frame Is Nothing Then Exit Do
                        Dim Request As New MercuryCmdFrame(Frame)
                        Dim Raw() As Byte = Before.Take(Before.Length - Pending.Length).ToArray()
                        If Request.GetFrameBytes().SequenceEqual(Raw) Then
                            Dim Reply() As Byte = Device.Answer(Request).GetFrameBytes()
                            Stream.Write(Reply, 0, Reply.Length)
                        End If
                    Loop
                    Count = Stream.Read(Buffer, 0, Buffer.Length)
                End While
            Catch ex As IO.IOException
            End Try
        End Using
    End Sub

End Module
