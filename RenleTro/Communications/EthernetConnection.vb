Imports System.Net.Sockets

Imports RenleTro.Utility

Namespace Communications
    ''' <summary>
    ''' A ByteStreamIO over a TCP connection; a thread of its own reads what arrives.
    ''' </summary>
    Public Class EthernetConnection
        Inherits ByteStreamIO

        ''' <summary>
        ''' Host and port are set once in the constructor, so every Connect dials the same endpoint.
        ''' </summary>
        Private ReadOnly mHost As String
        Private ReadOnly mPort As Integer
        Private mClient As TcpClient
        Private mReader As System.Threading.Thread

        Public Sub New(ByVal Host As String, ByVal Port As Integer)
            mHost = Host
            mPort = Port
        End Sub

        Public Overrides ReadOnly Property IsConnected() As Boolean
            Get
                Return Connected
            End Get
        End Property

        ''' <summary>
        ''' A failed connect is logged and returns False; Connected is left as it was, and no reader
        ''' thread is started.
        ''' </summary>
        Public Overrides Function Connect() As Boolean
            Try
                mClient = New TcpClient()
                mClient.Connect(mHost, mPort)
            Catch ex As Exception
                Logger.Log(Logger.LogLevel.Warning, "EthernetConnection.Connect({0}:{1}): {2}", mHost, mPort, ex.Message)
                Return False
            End Try
            ' Connected is set before the reader thread starts. This prevents Connect from
            ' overwriting a False that the thread sets when the stream ends at once.
            Connected = True
            mReader = New System.Threading.Thread(AddressOf ReadData)
            ' Because it is a background thread, it does not keep the process alive if Disconnect
            ' is never called.
            mReader.IsBackground = True
            mReader.Name = String.Format("EthernetConnection_{0}:{1}", mHost, mPort)
            mReader.Start()
            Return True
        End Function

        ''' <summary>
        ''' Closing the client makes the blocked Read in ReadData fail or return 0, which ends that
        ''' thread. Disconnect does not wait for the thread to finish.
        ''' </summary>
        Public Overrides Sub Disconnect()
            Connected = False
            If mClient IsNot Nothing Then mClient.Close()
        End Sub

        Public Overrides Function Send(ByVal Buffer() As Byte, ByVal Size As Integer) As Boolean
            Try
                ' A failed write marks the link down, so IsConnected reports False until the next
                ' successful Connect.
                mClient.GetStream().Write(Buffer, 0, Size)
                Return True
            Catch ex As Exception
                Logger.Log(Logger.LogLevel.Warning, "EthernetConnection.Send({0}:{1}): {2}", mHost, mPort, ex.Message)
                Connected = False
                Return False
            End Try
        End Function

        Private Sub ReadData()
            Dim Buffer(1023) As Byte
            Try
                ' Read blocks until bytes arrive. A return of 0 means the peer closed the
                ' connection, and the loop stops.
                Dim Count As Integer = mClient.GetStream().Read(Buffer, 0, Buffer.Length)
                While Count > 0
                    ' Only the first Count bytes are handed on, and Buffer is reused by the next
                    ' Read.
                    BufferDataReceived(Me, ArrayEx.GetSubset(Buffer, 0, Count), Count)
                    Count = mClient.GetStream().Read(Buffer, 0, Buffer.Length)
                End While
            Catch ex As Exception
            End Try
            ' This line is reached on every exit, whether the peer closed or the socket failed,
            ' because the Catch swallows all exceptions.
            Connected = False
        End Sub
    End Class
End Namespace
