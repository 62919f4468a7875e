Namespace RenleTro.RFID.ThingMagic

Partial Public Class MercuryComm

    ''' <summary>
    ''' The M5e transmits whenever it reads; there is nothing to switch on. True while the reader is
    ''' connected.
    ''' </summary>
    Public Function SetReadTransmitEnabled() As Boolean
        Return IsConnected
    End Function

End Class
End Namespace
