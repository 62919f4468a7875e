' Exchanges command and reply frames with a device over a ByteStreamIO connection. TxCommand
' serialises a command frame and sends it. Incoming bytes arrive through the connection's OnDataRx
' event in RxData, which buffers them, cuts out complete reply frames and queues them. Callers
' take queued replies with RxResponse, optionally with a timeout. A connection must be set through
' Connect, ConnectEthernet or ConnectSerial before sending, or TxCommand returns False.
Imports RenleTro.Utility
Imports RenleTro.Communications

Namespace RenleTro.RFID.ThingMagic
    Public Class MercuryProtocol
        Implements IDisposable
        '==============
        ' Initialization
        '==============
        Private mConnection As ByteStreamIO
        ''' <summary>
        ''' Bytes received but not yet forming a complete frame, which RxData puts in front of the
        ''' next chunk.
        ''' </summary>
        Private mRxBuf() As Byte
        ''' <summary>
        ''' Filled by RxData and drained by RxResponse.
        ''' </summary>
        Private mResponseQ As BlockingQueue(Of MercuryFrame)
        ''' <summary>
        ''' Its event gates TxCommand.
        ''' </summary>
        Private mRxEvent As RxPayloadEvent
        Private mDisposed As Boolean

        Public Sub New()
            mRxBuf = New Byte(-1) {}
            mResponseQ = New BlockingQueue(Of MercuryFrame)(Byte.MaxValue)
            mRxEvent = New RxPayloadEvent()
        End Sub

        '=====================
        ' Connection Properties
        '=====================

        Public ReadOnly Property IsConnected() As Boolean
            Get
                If mConnection Is Nothing Then Return False
                Return mConnection.IsConnected
            End Get
        End Property

        '====================
        ' Connection Functions
        '====================
        Public Sub Connect(ByVal Connector As ByteStreamIO)
            ' Clears leftovers so bytes from an earlier link are not joined onto the first frame
            ' of this one.
            mRxBuf = New Byte(-1) {}
            mConnection = Connector

            ' The handler is attached before Connect is called, so data arriving as soon as the
            ' link opens reaches RxData.
            AddHandler mConnection.OnDataRx, AddressOf RxData

            If Not Connector.IsConnected Then
                Connector.Connect()
            End If
        End Sub

        Public Sub ConnectEthernet(ByVal IPAddress As String, Optional ByVal Port As Integer = 4000)
            ' Detaches and closes any previous connection first, since Connect itself does not
            ' remove the old handler.
            Disconnect()
            Dim Connection As EthernetConnection = New EthernetConnection(IPAddress, Port)
            Connect(Connection)
        End Sub

        ''' <summary>
        ''' Opens a serial port connection to the device.
        ''' </summary>
        Public Sub ConnectSerial(ByVal ComPort As String, ByVal BaudRate As Integer, Optional ByVal Parity As System.IO.Ports.Parity = IO.Ports.Parity.None, Optional ByVal DataBits As Integer = 8, Optional ByVal StopBits As System.IO.Ports.StopBits = IO.Ports.StopBits.One)
            Disconnect()
            Dim Connection As SerialConnection = New SerialConnection(ComPort, BaudRate, Parity, DataBits, StopBits)
            Connect(Connection)
        End Sub

        Public Sub Disconnect()
            If mConnection IsNot Nothing Then
                ' The handler is removed before closing, so later data from this connection no
                ' longer reaches RxData. mConnection stays set, so IsConnected still reports its
                ' state.
                RemoveHandler mConnection.OnDataRx, AddressOf RxData
                mConnection.Disconnect()
            End If
        End Sub

        Public Function TxCommand(ByVal Frame As MercuryCmdFrame) As Boolean
            Try
                ' Waits until the event is signalled. It is created signalled, so the first call
                ' passes straight through.
                mRxEvent.[Event].WaitOne()
                Dim bytes() As Byte
                ' Sends a copy, which keeps the status flag of the given frame.
                Dim cmd As MercuryCmdFrame = New MercuryCmdFrame(Frame)
                Log("BL:Command", cmd)
                bytes = cmd.GetFrameBytes
                Return mConnection.Send(bytes, bytes.Length)
            Catch e As Exception
            End Try

            ' Reached when anything above throws, including a call made before any connection is
            ' set.
            Return False
        End Function

        Public Function RxResponse(Optional ByVal Timeout As Integer = -1) As MercuryFrame
            Dim f As MercuryFrame = Nothing
            ' Nothing means no frame was dequeued within Timeout.
            If mResponseQ.TryDequeue(f, Timeout) Then Return f

            Return Nothing
        End Function

        Private Sub RxData(ByVal Connection As ByteStreamIO, ByVal Data() As Byte, ByVal Length As Integer)
            ' Joins the bytes held back from earlier with the Length bytes of the new chunk.
            Dim buf() As Byte = mRxBuf.Concat(mRxBuf.Length, Data, Length)

            ' 7 is the smallest reply frame: delimiter, length, command, two status bytes and two
            ' CRC bytes. TryParse replaces buf with the bytes after each frame it reads, so a
            ' 9-byte reply followed by 3 stray bytes leaves buf at 3 and ends the loop.
            While buf.Length >= 7
                Dim frame As MercuryFrame = MercuryFrame.TryParse(buf, True)
                If frame Is Nothing Then Exit While ' there are missing bytes
                Log("B->L:Frame", frame)
                mResponseQ.Enqueue(frame)
            End While

            ' Whatever could not be parsed waits here for the next chunk.
            mRxBuf = buf
        End Sub

        Private Shared Sub Log(ByVal Msg As String, ByVal Frame As MercuryFrame)
        End Sub

        '====================
        ' Receive Buffer Event Object
        '====================
        Public Class RxPayloadEvent
            ''' <summary>
            ''' Created signalled. Set stores the frame before signalling, so a woken waiter sees
            ''' it.
            ''' </summary>
            Public [Event] As System.Threading.ManualResetEvent
            Public RxFrame As MercuryFrame

            Public Sub New()
                Me.[Event] = New System.Threading.ManualResetEvent(True)
                Me.RxFrame = Nothing
            End Sub

            Public Sub [Set](ByVal RxFrame As MercuryFrame)
                Me.RxFrame = RxFrame
                Me.[Event].Set()
            End Sub
        End Class

        ''' <summary>
        ''' The connection is disposed only when disposing is True. The flag is set either way, so
        ''' later calls do nothing.
        ''' </summary>
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not Me.mDisposed Then
                If disposing Then
                    If mConnection IsNot Nothing Then mConnection.Dispose()
                End If
            End If
            Me.mDisposed = True
        End Sub

#Region " IDisposable Support "
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region
    End Class
End Namespace
