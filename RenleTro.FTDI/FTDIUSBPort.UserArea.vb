Imports RenleTro.FTDI.FTDI

Partial Public Class FTDIUSBPort

#Region " EEPROM User Area Methods "

    ''' <summary>
    ''' Same pattern as the Get methods: throws when not connected, records the status, and returns
    ''' True only on OK.
    ''' </summary>
    Public Function EEUserAreaSize(ByRef UserAreaSize As UInt32) As Boolean
        If Not IsConnected Then Throw New InvalidOperationException("Not Connected")
        m_LastStatusCode = FTDI.EEUserAreaSize(m_Handle, UserAreaSize)
        Return (m_LastStatusCode = StatusCode.OK)
    End Function

    Public Function EEReadUserArea(ByVal UserAreaDataBuffer() As Byte, ByRef BytesRead As UInt32) As Boolean
        If Not IsConnected Then Throw New InvalidOperationException("Not Connected")
        ' BytesRead is passed through ByRef, so the caller gets the count the call reports along
        ' with the Boolean result.
        m_LastStatusCode = FTDI.EEReadUserArea(m_Handle, UserAreaDataBuffer, BytesRead)
        Return (m_LastStatusCode = StatusCode.OK)
    End Function

    Public Function EEWriteUserArea(ByVal UserAreaDataBuffer() As Byte) As Boolean
        If Not IsConnected Then Throw New InvalidOperationException("Not Connected")
        ' Unlike the size and read calls, this goes straight to the FT_EE_UAWrite declaration with
        ' the whole array length as the byte count; a Nothing buffer throws NullReferenceException
        ' at .Length before the driver is called.
        m_LastStatusCode = FT_EE_UAWrite(m_Handle, UserAreaDataBuffer, UserAreaDataBuffer.Length)
        Return (m_LastStatusCode = StatusCode.OK)
    End Function

#End Region

End Class
