Namespace Utility
    ''' <summary>
    ''' Builds a byte array. Values of more than one byte are written most significant byte first
    ''' (big-endian), unless the writer is made LittleEndian.
    ''' </summary>
    Public Class ByteWriter
        ''' <summary>
        ''' Holds the bytes in the order they were written; ToBytes copies them out, so the writer
        ''' can keep growing after a call.
        ''' </summary>
        Private ReadOnly mData As New List(Of Byte)
        Private ReadOnly mLittleEndian As Boolean

        ''' <summary>
        ''' LittleEndian sets the byte order for WriteUInt16, WriteUInt32, their array forms and
        ''' Write(UInt64); the _MSB methods ignore it.
        ''' </summary>
        Public Sub New(Optional ByVal LittleEndian As Boolean = False)
            mLittleEndian = LittleEndian
        End Sub

        ''' <summary>
        ''' Byte i is the low byte of Value shifted right by 8×i when little-endian, or by
        ''' 8×(Size-1-i) otherwise. For &amp;H1234 and Size 2, big-endian writes &amp;H12 then
        ''' &amp;H34, and little-endian writes &amp;H34 then &amp;H12. Bits above Size bytes are
        ''' dropped.
        ''' </summary>
        Private Sub WriteValue(ByVal Value As UInt64, ByVal Size As Integer, ByVal LittleEndian As Boolean)
            For i As Integer = 0 To Size - 1
                mData.Add(CByte((Value >> (8 * If(LittleEndian, i, Size - 1 - i))) And &HFFUL))
            Next
        End Sub

        Public Sub WriteByte(ByVal Value As Byte)
            mData.Add(Value)
        End Sub

        Public Sub WriteBoolean(ByVal Value As Boolean)
            mData.Add(If(Value, 1, 0))
        End Sub

        Public Sub WriteUInt16(ByVal Value As UInt16)
            WriteValue(Value, 2, mLittleEndian)
        End Sub

        ''' <summary>
        ''' Values are written in array order, each in the writer's byte order; a Values of Nothing
        ''' throws in For Each, unlike WriteBytes.
        ''' </summary>
        Public Sub WriteUInt16(ByVal Values() As UInt16)
            For Each Value As UInt16 In Values
                WriteUInt16(Value)
            Next
        End Sub

        Public Sub WriteUInt32(ByVal Value As UInt32)
            WriteValue(Value, 4, mLittleEndian)
        End Sub

        Public Sub WriteUInt32Array(ByVal Values() As UInt32)
            For Each Value As UInt32 In Values
                WriteUInt32(Value)
            Next
        End Sub

        ''' <summary>
        ''' Always big-endian: &amp;H1234 gives &amp;H12, &amp;H34 even on a LittleEndian writer.
        ''' </summary>
        Public Sub WriteUInt16_MSB(ByVal Value As UInt16)
            WriteValue(Value, 2, False)
        End Sub

        Public Sub WriteUInt32_MSB(ByVal Value As UInt32)
            WriteValue(Value, 4, False)
        End Sub

        ''' <summary>
        ''' Nothing writes nothing.
        ''' </summary>
        Public Sub WriteBytes(ByVal Values() As Byte)
            If Values IsNot Nothing Then mData.AddRange(Values)
        End Sub

        Public Sub Write(ByVal Value As Byte)
            WriteByte(Value)
        End Sub

        Public Sub Write(ByVal Value As UInt16)
            WriteUInt16(Value)
        End Sub

        Public Sub Write(ByVal Values() As UInt16)
            WriteUInt16(Values)
        End Sub

        ''' <summary>
        ''' Eight bytes in the writer's byte order.
        ''' </summary>
        Public Sub Write(ByVal Value As UInt64)
            WriteValue(Value, 8, mLittleEndian)
        End Sub

        Public Function ToBytes() As Byte()
            Return mData.ToArray()
        End Function
    End Class
End Namespace
