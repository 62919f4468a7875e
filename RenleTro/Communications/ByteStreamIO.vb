Namespace Communications
    ''' <summary>
    ''' A link that sends and receives blocks of bytes (an FTDI USB port, a serial port, a TCP
    ''' socket). Received bytes are handed to the subscribers of OnDataRx.
    ''' </summary>
    Public MustInherit Class ByteStreamIO
        Implements IDisposable

        Public Event OnDataRx(ByVal Connection As ByteStreamIO, ByVal Data() As Byte, ByVal Length As Integer)

        ''' <summary>
        ''' Set by the link once it is open and configured.
        ''' </summary>
        Protected Connected As Boolean

        Public MustOverride ReadOnly Property IsConnected() As Boolean

        Public MustOverride Function Connect() As Boolean

        Public MustOverride Sub Disconnect()

        Public MustOverride Function Send(ByVal Buffer As Byte(), ByVal Size As Integer) As Boolean

        ''' <summary>
        ''' Called by the link with the bytes it has just received.
        ''' </summary>
        Protected Sub BufferDataReceived(ByVal sender As ByteStreamIO, ByVal Data() As Byte, ByVal Length As Integer)
            RaiseEvent OnDataRx(sender, Data, Length)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If IsConnected Then Disconnect()
        End Sub
    End Class
End Namespace
