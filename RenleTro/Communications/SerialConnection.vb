Imports System.IO.Ports

Imports RenleTro.Utility

Namespace Communications
    ''' <summary>
    ''' A ByteStreamIO over a serial port. A thread of its own reads what arrives (Mono never raises
    ''' SerialPort.DataReceived) and hands it to the subscribers of OnDataRx.
    ''' </summary>
    Public Class SerialConnection
        Inherits ByteStreamIO

        ''' <summary>
        ''' The port object is built once in the constructor, and each Connect opens that same port.
        ''' </summary>
        Private ReadOnly mPort As SerialPort
        Private mReader As System.Threading.Thread

        Public Sub New(ByVal PortName As String, ByVal BaudRate As Integer, ByVal Parity As Parity, ByVal DataBits As Integer, ByVal StopBits As StopBits)
            mPort = New SerialPort(PortName, BaudRate, Parity, DataBits, StopBits)
            ' The 100 ms read timeout wakes ReadData regularly so it can see Connected turn False.
            ' Disconnect's one-second Join relies on this.
            mPort.ReadTimeout = 100
        End Sub

        Public Overrides ReadOnly Property IsConnected() As Boolean
            Get
                ' Both conditions must hold: the flag covers a failure seen by the reader thread,
                ' and IsOpen covers a port closed underneath.
                Return Connected AndAlso mPort.IsOpen
            End Get
        End Property

        Public Overrides Function Connect() As Boolean
            Try
                mPort.Open()
            Catch ex As Exception
                Logger.Log(Logger.LogLevel.Warning, "SerialConnection.Connect({0}): {1}", mPort.PortName, ex.Message)
                Return False
            End Try
            ' As in EthernetConnection, Connected is set before the reader thread starts, so a
            ' read error in the thread is not overwritten.
            Connected = True
            mReader = New System.Threading.Thread(AddressOf ReadData)
            mReader.IsBackground = True
            mReader.Name = "SerialConnection_" & mPort.PortName
            mReader.Start()
            Return True
        End Function

        Public Overrides Sub Disconnect()
            Connected = False
            If mPort.IsOpen Then mPort.Close()
            ' The Join is skipped when Disconnect runs on the reader thread itself, for example
            ' from an OnDataRx handler, because a thread that joins itself never returns.
            ' Otherwise Disconnect waits at most one second.
            If mReader IsNot Nothing AndAlso mReader IsNot System.Threading.Thread.CurrentThread Then mReader.Join(1000)
        End Sub

        Public Overrides Function Send(ByVal Buffer() As Byte, ByVal Size As Integer) As Boolean
            Try
                mPort.Write(Buffer, 0, Size)
                Return True
            Catch ex As Exception
                Logger.Log(Logger.LogLevel.Warning, "SerialConnection.Send({0}): {1}", mPort.PortName, ex.Message)
                ' A failed write is logged and returns False, and Connected is not changed here.
                Return False
            End Try
        End Function

        Private Sub ReadData()
            Dim Buffer(1023) As Byte
            While Connected
                Try
                    ' Read returns once some bytes are ready, up to 1024. With nothing for 100 ms
                    ' it throws TimeoutException, which is ignored so the loop rechecks Connected.
                    Dim Count As Integer = mPort.Read(Buffer, 0, Buffer.Length)
                    If Count > 0 Then BufferDataReceived(Me, ArrayEx.GetSubset(Buffer, 0, Count), Count)
                Catch ex As TimeoutException
                Catch ex As Exception
                    ' Any other error ends the loop. The warning is logged only while the link was
                    ' meant to be up, so the port closing in Disconnect logs nothing.
                    If Connected Then Logger.Log(Logger.LogLevel.Warning, "SerialConnection({0}): {1}", mPort.PortName, ex.Message)
                    Connected = False
                End Try
            End While
        End Sub
    End Class
End Namespace
