' Builds and parses framed messages: each frame is a 0xFF delimiter, a data-length byte, a command
' byte, a two-byte status present only in replies, the data, and a CRC over everything between the
' delimiter and the CRC. GetFrameBytes assembles this layout from the fields set by the
' constructors and SetData. Parse reads it back, skipping any bytes before the first delimiter,
' and hands the unread remainder back through its ByRef buffer. MercuryCmdFrame and
' MercuryRspFrame wrap a built or parsed frame and expose its command code and, for replies, its
' status.
Imports RenleTro.Utility

Namespace RenleTro.RFID.ThingMagic
    Partial Public Class MercuryFrame
        '============
        ' Construction
        '============
        Private Const MIN_FRAME_LENGTH As Byte = &HFF
        ''' <summary>
        ''' Bytes a frame without status takes besides its data: delimiter, length, command and two
        ''' CRC bytes. Parse needs at least this many for a command frame.
        ''' </summary>
        Private Const MIN_DATA_LENGTH As Byte = 5
        ''' <summary>
        ''' Same overhead for a frame that carries the two status bytes, so 7. Parse needs at least
        ''' this many for a reply.
        ''' </summary>
        Private Const OVERHEAD_LENGTH_NON_STATUS As Byte = 7
        Private Const MERCURY_FRAME_DELIMITER As Byte = &HFF
        ''' <summary>
        ''' Decides whether the two status bytes are written by GetFrameBytes, read by Parse, shown
        ''' by ToString and counted by Length.
        ''' </summary>
        Protected mStatusAvailable As Boolean
        Protected mCmdCode As Byte
        Protected mStatus As UInt16
        Protected mData() As Byte

        ''' <summary>
        ''' Parse starts from this blank and overwrites the command code and status flag, and the
        ''' status as well for replies.
        ''' </summary>
        Protected Sub New()
            Me.New(MercuryDefs.MercuryAPI_Cmd.DISCOVER_COMM_TECH, MercuryDefs.MercuryAPI_Error.NOT_INITIALIZED)
        End Sub

        Protected Sub New(ByVal CmdCode As Byte)
            Me.New(CmdCode, New Byte(-1) {})
        End Sub

        ''' <summary>
        ''' Builds a frame without status. The status field holds SUCCESS, but GetFrameBytes and
        ''' ToString skip it while the flag is False.
        ''' </summary>
        Protected Sub New(ByVal CmdCode As Byte, ByVal Data() As Byte)
            Initialize(False, CmdCode, MercuryDefs.MercuryAPI_Error.SUCCESS, Data)
        End Sub

        Protected Sub New(ByVal CmdCode As Byte, ByVal Status As UInt16)
            Me.New(CmdCode, Status, New Byte(-1) {})
        End Sub

        Protected Sub New(ByVal CmdCode As Byte, ByVal Status As UInt16, ByVal Data() As Byte)
            Initialize(True, CmdCode, Status, Data)
        End Sub

        ''' <summary>
        ''' Copies all four fields of another frame, including its status flag, and passes the data
        ''' through SetData like any other payload.
        ''' </summary>
        Protected Sub New(ByVal Frame As MercuryFrame)
            Initialize(Frame.mStatusAvailable, Frame.mCmdCode, Frame.mStatus, Frame.mData)
        End Sub

        Protected Sub Initialize(ByVal StatusCodeAvailable As Boolean, ByVal CmdCode As Byte, ByVal Status As UInt16, ByVal Data() As Byte)
            mStatusAvailable = StatusCodeAvailable
            mCmdCode = CmdCode
            mStatus = Status
            SetData(Data)
        End Sub

        ''' <summary>
        ''' Serialises in two passes: first the body (length, command, optional status, data), whose
        ''' CRC is computed, then delimiter, body and CRC. Example: one data byte and no status give
        ''' a 3-byte body and a 6-byte frame, matching Length = 5 + 1.
        ''' </summary>
        Public Function GetFrameBytes() As Byte()
            Dim crc16 As UInt16
            Dim bw As ByteWriter = New ByteWriter()
            ' The length byte counts only data bytes, and CByte throws OverflowException for more
            ' than 255 of them.
            bw.WriteByte(CByte(mData.Length))
            bw.WriteByte(mCmdCode)
            If mStatusAvailable Then bw.WriteUInt16(mStatus)
            bw.WriteBytes(mData)

            Dim bytes As Byte() = bw.ToBytes()
            ' The delimiter is left out of the CRC, which is why Parse checks from offset 1.
            crc16 = CalcCRC(bytes)

            Dim f As ByteWriter = New ByteWriter()
            f.WriteByte(MERCURY_FRAME_DELIMITER)
            f.WriteBytes(bytes)
            f.WriteUInt16(crc16)

            Return f.ToBytes()
        End Function

        '====================
        ' Frame Access Methods
        '====================

        Public ReadOnly Property Length() As Byte
            Get
                ' Full frame size including delimiter and CRC; for example, 3 data bytes with
                ' status give 10. CByte throws OverflowException once the sum passes 255.
                If mStatusAvailable Then
                    Return CByte(OVERHEAD_LENGTH_NON_STATUS + mData.Length)
                End If

                Return CByte(MIN_DATA_LENGTH + mData.Length)
            End Get
        End Property

        Public ReadOnly Property DataLength() As Integer
            Get
                Return mData.Length
            End Get
        End Property

        Public Property Payload() As Byte()
            Get
                Return mData
            End Get
            Set(ByVal Value As Byte())
                SetData(Value)
            End Set
        End Property

        ''' <summary>
        ''' Data must not be Nothing, because its Length is read here before anything is copied.
        ''' </summary>
        Public Sub SetData(ByVal Data() As Byte)
            SetData(Data, Data.Length)
        End Sub

        Public Sub SetData(ByVal Data() As Byte, ByVal Length As Integer)
            SetData(Data, 0, Length)
        End Sub

        ''' <summary>
        ''' Every SetData overload, the Payload setter and Initialize all end here.
        ''' </summary>
        Public Sub SetData(ByVal Data() As Byte, ByVal Index As Integer, ByVal Length As Integer)
            mData = ArrayEx.GetSubset(Data, Index, Length)
        End Sub

        '----------------------------------------------------------------------
        ' Frame Specific Methods
        '----------------------------------------------------------------------
        Public Overrides Function ToString() As String
            Dim Msg As String = Nothing
            ' LEN shows the data byte count, not the full frame Length, and argument 0 is not
            ' referenced by the format string.
            Msg = String.Format("<FRAME:LEN={1}:CMD={2:x2}", OVERHEAD_LENGTH_NON_STATUS, Me.DataLength, Me.mCmdCode)

            If mStatusAvailable Then
                ' The status is appended as four hex digits only when the frame carries one.
                Msg = String.Concat(String.Concat(Msg, "", ""), String.Format(":STATUS={0:x4}", mStatus))
            End If

            If mData IsNot Nothing Then
                Msg = String.Concat(Msg, ":DATA=", mData.AsString("", ""), ">")
            End If

            Return Msg
        End Function

        ''' <summary>
        ''' CRC with polynomial &amp;H1021 and initial value &amp;HFFFF, with each byte fed in from its most
        ''' significant bit. An empty range returns &amp;HFFFF.
        ''' </summary>
        Public Shared Function CalcCRC(ByVal Bytes() As Byte) As UInt16
            Return CalcCRC(Bytes, 0, Bytes.Length)
        End Function

        Public Shared Function CalcCRC(ByVal Bytes() As Byte, ByVal Count As Integer) As UInt16
            Return CalcCRC(Bytes, 0, Count)
        End Function

        ''' <summary>
        ''' Data bits enter the register at bit 0 one at a time while bit 15 leaves at the top, and
        ''' a set bit leaving triggers an XOR with &amp;H1021. There is no bounds check, so a range
        ''' past the array end throws IndexOutOfRangeException. A Count of zero or less skips the
        ''' loop.
        ''' </summary>
        Public Shared Function CalcCRC(ByVal Bytes() As Byte, ByVal Offset As Integer, ByVal Count As Integer) As UInt16
            Dim i As Integer
            Dim j As Int32
            Dim b As UInt16
            Dim c As Boolean
            Dim crc As UInt16 = &HFFFF
            For i = Offset To (Offset + Count) - 1
                ' Shift byte into MSB of 16bit CRC
                b = &H80
                c = False

                ' b steps from &H80 down to &H01, so each byte is consumed most significant bit
                ' first.
                For j = 0 To 7
                    c = (crc And &H8000) <> 0
                    ' A left shift on UInt16 drops bit 15 without an overflow check, which is why
                    ' the bit is saved in c first.
                    crc <<= 1
                    If (Bytes(i) And b) = b Then crc = CUShort(crc Or &H1)
                    If c Then crc = CUShort(crc Xor &H1021)
                    b >>= 1
                Next j
            Next i

            Return crc
        End Function

        Public Shared Function TryParse(ByRef Data() As Byte) As MercuryFrame
            Return TryParse(Data, False)
        End Function

        ''' <summary>
        ''' Any exception from Parse is swallowed and reported as Nothing, and Data keeps whatever
        ''' Parse had assigned before the exception.
        ''' </summary>
        Public Shared Function TryParse(ByRef Data() As Byte, ByVal IsReply As Boolean) As MercuryFrame
            Try
                Return Parse(Data, IsReply)
            Catch ex As Exception
            End Try

            Return Nothing
        End Function

        Public Shared Function Parse(ByRef Data() As Byte) As MercuryFrame
            Return Parse(Data, False)
        End Function

        Public Shared Function Parse(ByRef Data() As Byte, ByVal IsReply As Boolean) As MercuryFrame
            ' Minimum frame size for the mode: 7 bytes for replies, which carry a status, and 5
            ' for command frames.
            Dim len As Integer = CInt(IIf(IsReply, OVERHEAD_LENGTH_NON_STATUS, MIN_DATA_LENGTH))
            ' Input that is too short or Nothing returns Nothing with Data untouched, so a caller
            ' can append more bytes and try again.
            If Data Is Nothing OrElse Data.Length < len Then Return Nothing
            Dim frame As MercuryFrame = New MercuryFrame()
            frame.mStatusAvailable = IsReply
            ' Only the first 0xFF counts as a frame start, and bytes ahead of it are dropped from
            ' Data.
            Dim index As Integer = Array.IndexOf(Data, MERCURY_FRAME_DELIMITER)
            If index = -1 Then Return Nothing

            If index > 0 Then
                Data = ArrayEx.GetSubset(Data, index, Data.Length - index)
                ' After trimming, a short buffer still returns Nothing, but Data now starts at the
                ' delimiter.
                If Data.Length < len Then Return Nothing
            End If
            Dim br As ByteReader = New ByteReader(Data)
            ' The delimiter byte is read only to move past it.
            Dim cmd_delimiter As Byte = br.ReadByte()
            Dim len8 As Integer = br.ReadByte()
            frame.mCmdCode = br.ReadByte()
            If IsReply Then frame.mStatus = br.ReadUInt16()

            ' The rest must hold len8 data bytes plus 2 CRC bytes; otherwise the frame is
            ' incomplete and Data is kept from the delimiter on. Example: a reply header takes 5
            ' bytes, so a 9-byte buffer fits len8 = 2 exactly.
            If len8 > br.Length - br.Position - 2 Then Return Nothing
            frame.mData = br.ReadBytes(len8)
            Dim crc As UInt16 = br.ReadUInt16()
            ' Position now sits just past the CRC, so Position - 3 counts the bytes from offset 1
            ' up to the CRC. In the 9-byte example that is 6 bytes: length, command, two status
            ' bytes and two data bytes.
            If crc <> CalcCRC(Data, 1, CInt(br.Position) - 3) Then frame = Nothing
            ' Bytes after the CRC belong to following frames, and an empty array results when none
            ' remain.
            Dim lenToCrc As Integer = CInt(br.Length - br.Position)
            Dim firstPart() As Byte = New Byte(lenToCrc - 1) {}
            If lenToCrc > 0 Then Array.Copy(Data, CInt(br.Position), firstPart, 0, lenToCrc)
            ' The caller's buffer is replaced by the rest, and RxData relies on this to keep
            ' parsing it. A frame whose CRC does not match is dropped and Nothing returned.
            Data = firstPart
            Return frame
        End Function
    End Class

    Partial Public Class MercuryCmdFrame
        Inherits MercuryFrame

        ''' <summary>
        ''' Command frames use the base overloads without status, so GetFrameBytes writes no status
        ''' bytes for them.
        ''' </summary>
        Public Sub New(ByVal Cmd As Byte)
            MyBase.New(Cmd)
        End Sub

        Public Sub New(ByVal Cmd As Byte, ByVal Data() As Byte)
            MyBase.New(Cmd, Data)
        End Sub

        ''' <summary>
        ''' Keeps the status flag of the source frame, so wrapping a parsed reply still emits its
        ''' status.
        ''' </summary>
        Public Sub New(ByVal Frame As MercuryFrame)
            MyBase.New(Frame)
        End Sub

        Public ReadOnly Property Command() As Byte
            Get
                Return mCmdCode
            End Get
        End Property

        ''' <summary>
        ''' Returns Nothing for Nothing, so it can wrap the result of TryParse directly.
        ''' </summary>
        Public Shared Function TryCreate(ByVal Frame As MercuryFrame) As MercuryCmdFrame
            If Frame IsNot Nothing Then Return New MercuryCmdFrame(Frame)

            Return Nothing
        End Function
    End Class

    Partial Public Class MercuryRspFrame
        Inherits MercuryFrame

        ''' <summary>
        ''' Address is stored as the command code, and the status flag is set so that GetFrameBytes
        ''' writes the status.
        ''' </summary>
        Public Sub New(ByVal Address As Byte, ByVal Status As UInt16)
            MyBase.New(Address, Status)
        End Sub

        Public Sub New(ByVal Address As Byte, ByVal Status As UInt16, ByVal Data() As Byte)
            MyBase.New(Address, Status, Data)
        End Sub

        Public Sub New(ByVal Frame As MercuryFrame)
            MyBase.New(Frame)
        End Sub

        Public ReadOnly Property Command() As Byte
            Get
                Return mCmdCode
            End Get
        End Property

        Public ReadOnly Property Status() As UInt16
            Get
                Return mStatus
            End Get
        End Property

        ''' <summary>
        ''' Works like MercuryCmdFrame.TryCreate, and the copy keeps the status flag of its source.
        ''' </summary>
        Public Shared Function TryCreate(ByVal Frame As MercuryFrame) As MercuryRspFrame
            If Frame IsNot Nothing Then Return New MercuryRspFrame(Frame)

            Return Nothing
        End Function
    End Class
End Namespace
