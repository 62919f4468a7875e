' Part of the stand-in for the ThingMagic M5e reader: the tags in front of its antenna.
Imports System.IO

''' <summary>
''' One tag: its PC and memory banks as 16-bit words (reserved: kill password, access password).
''' </summary>
Public Class FieldTag
    Public PC As UInt16
    Public EPC() As UInt16
    Public TID() As UInt16
    Public Reserved() As UInt16
    Public User() As UInt16

    ''' <summary>
    ''' The EPC bank: CRC, PC, EPC words.
    ''' </summary>
    Public Function EPCBank() As UInt16()
        Return {EPCCRC(), PC}.Concat(EPC).ToArray()
    End Function

    Public Function Bank(ByVal Number As Integer) As UInt16()
        Select Case Number
            Case 0 : Return Reserved
            Case 1 : Return EPCBank()
            Case 2 : Return TID
            Case Else : Return User
        End Select
    End Function

    ''' <summary>
    ''' Writes Words at word Pointer of a bank; False when they run past its end.
    ''' </summary>
    Public Function Write(ByVal Number As Integer, ByVal Pointer As Integer, ByVal Words() As UInt16) As Boolean
        Dim Memory() As UInt16 = Bank(Number)
        If Pointer + Words.Length > Memory.Length Then Return False
        Words.CopyTo(Memory, Pointer)
        Select Case Number
            Case 1
                PC = Memory(1)
                EPC = Memory.Skip(2).ToArray()
        End Select
        Return True
    End Function

    ''' <summary>
    ''' The CRC-16 that a Gen2 tag keeps over its PC and EPC.
    ''' </summary>
    Public Function EPCCRC() As UInt16
        Dim Crc As UInt16 = &HFFFF
        For Each Word As UInt16 In {PC}.Concat(EPC)
            For Bit As Integer = 15 To 0 Step -1
                Dim Carry As Boolean = ((Crc >> 15) Xor (Word >> Bit)) And 1
                Crc = CUShort((CInt(Crc) << 1) And &HFFFF)
                If Carry Then Crc = Crc Xor &H1021US
            Next
        Next
        Return Not Crc
    End Function

    ''' <summary>
    ''' True when the bits Length from bit Address of the bank equal the first bits of Data.
    ''' </summary>
    Public Function Matches(ByVal Number As Integer, ByVal Address As Integer, ByVal Length As Integer, ByVal Data() As Byte) As Boolean
        Dim Memory() As UInt16 = Bank(Number)
        If Address + Length > Memory.Length * 16 OrElse Data.Length * 8 < Length Then Return False
        For i As Integer = 0 To Length - 1
            Dim Bit As Integer = Address + i
            Dim TagBit As Integer = (Memory(Bit \ 16) >> (15 - Bit Mod 16)) And 1
            Dim FilterBit As Integer = (Data(i \ 8) >> (7 - i Mod 8)) And 1
            If TagBit <> FilterBit Then Return False
        Next
        Return True
    End Function
End Class

''' <summary>
''' The tags, read from a text file and written back after each change. One tag a line, fields in
''' hex separated by blanks: PC, EPC, TID, reserved, user ("-" for an empty bank); '#' starts a
''' comment.
''' </summary>
Public Class TagField
    Private ReadOnly mPath As String
    Private mRead As Date
    Public ReadOnly Tags As New List(Of FieldTag)

    Public Sub New(ByVal Path As String)
        mPath = Path
        Refresh()
    End Sub

    ''' <summary>
    ''' Reads the file again when it was changed since it was read or written here, as when tags
    ''' are put in front of the antenna or taken away.
    ''' </summary>
    Public Sub Refresh()
        If File.GetLastWriteTimeUtc(mPath) = mRead Then Return
        mRead = File.GetLastWriteTimeUtc(mPath)
        Tags.Clear()
        For Each Line As String In File.ReadAllLines(mPath)
            Dim Fields() As String = Line.Split("#"c)(0).Split(New Char() {" "c, ChrW(9)}, StringSplitOptions.RemoveEmptyEntries)
            If Fields.Length = 0 Then Continue For
            If Fields.Length < 3 Then Throw New InvalidDataException("A tag needs PC, EPC and TID: " & Line)
            Tags.Add(New FieldTag With {.PC = Convert.ToUInt16(Fields(0), 16), .EPC = Words(Fields(1)), .TID = Words(Fields(2)),
                                        .Reserved = If(Fields.Length > 3, Words(Fields(3)), New UInt16(3) {}), .User = If(Fields.Length > 4, Words(Fields(4)), New UInt16() {})})
        Next
    End Sub

    Private Shared Function Words(ByVal Hex As String) As UInt16()
        If Hex = "-" Then Return New UInt16() {}
        Return Enumerable.Range(0, Hex.Length \ 4).Select(Function(i) Convert.ToUInt16(Hex.Substring(i * 4, 4), 16)).ToArray()
    End Function

    Private Shared Function Text(ByVal Memory() As UInt16) As String
        If Memory.Length = 0 Then Return "-"
        Return String.Concat(Memory.Select(Function(Word) Word.ToString("X4")))
    End Function

    Public Sub Save()
        File.WriteAllLines(mPath, {"# PC EPC TID reserved user"}.Concat(Tags.Select(Function(Tag) String.Join(" ", Tag.PC.ToString("X4"), Text(Tag.EPC), Text(Tag.TID), Text(Tag.Reserved), Text(Tag.User)))))
        mRead = File.GetLastWriteTimeUtc(mPath)
    End Sub
End Class
