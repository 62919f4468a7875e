Namespace Utility
    ''' <summary>
    ''' Reads values from a byte array, most significant byte first (big-endian, as ByteWriter
    ''' writes them). Reading past the end throws.
    ''' </summary>
    Public Class ByteReader
        Private ReadOnly mData() As Byte
        Private mIndex As Integer

        Public Sub New(ByVal Data() As Byte)
            mData = Data
        End Sub

        ''' <summary>
        ''' The end of the data: Length - Position bytes are left to read.
        ''' </summary>
        Public ReadOnly Property Length() As Long
            Get
                Return mData.Length
            End Get
        End Property

        ''' <summary>
        ''' The index of the next byte to read.
        ''' </summary>
        Public ReadOnly Property Position() As Long
            Get
                Return mIndex
            End Get
        End Property

        Public ReadOnly Property IsEOS() As Boolean
            Get
                Return mIndex >= mData.Length
            End Get
        End Property

        Private Function ReadValue(ByVal Size As Integer) As UInt64
            If mIndex + Size > mData.Length Then Throw New IO.EndOfStreamException()
            Dim Value As UInt64 = 0
            For i As Integer = 0 To Size - 1
                Value = (Value << 8) Or mData(mIndex + i)
            Next
            mIndex += Size
            Return Value
        End Function

        Public Function ReadByte() As Byte
            Return CByte(ReadValue(1))
        End Function

        Public Function ReadSByte() As SByte
            Return CSByte(CInt(ReadValue(1)) - If(mData(mIndex - 1) > 127, 256, 0))
        End Function

        Public Function ReadBoolean() As Boolean
            Return ReadValue(1) <> 0
        End Function

        Public Function ReadUInt16() As UInt16
            Return CUShort(ReadValue(2))
        End Function

        Public Function ReadUInt32() As UInt32
            Return CUInt(ReadValue(4))
        End Function

        Public Function ReadUInt64() As UInt64
            Return ReadValue(8)
        End Function

        Public Function ReadBytes(ByVal Count As Integer) As Byte()
            If mIndex + Count > mData.Length Then Throw New IO.EndOfStreamException()
            Dim Result() As Byte = ArrayEx.GetSubset(mData, mIndex, Count)
            mIndex += Count
            Return Result
        End Function

        Public Function ReadUWordArray(ByVal Count As Integer) As UInt16()
            Dim Result(Count - 1) As UInt16
            For i As Integer = 0 To Count - 1
                Result(i) = ReadUInt16()
            Next
            Return Result
        End Function

        Public Function ReadUInt32Array(ByVal Count As Integer) As UInt32()
            Dim Result(Count - 1) As UInt32
            For i As Integer = 0 To Count - 1
                Result(i) = ReadUInt32()
            Next
            Return Result
        End Function

        ''' <summary>
        ''' The two bytes of Value in hex, high byte first, with Separator between them.
        ''' </summary>
        Public Shared Function ConvertInt16ToBinaryAsHexString(ByVal Value As UInt16, ByVal Separator As String) As String
            Return (Value >> 8).ToString("X2") & Separator & (Value And &HFF).ToString("X2")
        End Function
    End Class
End Namespace
