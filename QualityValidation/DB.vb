Imports System.IO
Imports RenleTro.Utility
Imports RenleTro.CabineTRACK.CALVENEX.Legacy

Namespace QualityValidation
''' <summary>
''' Holds one stored record: the shift date and a 16-bit serial number, which is all the storage
''' file keeps.
''' </summary>
Public Class TagSNLog
    Public rowid As Int32
    Public ShiftDate As Date
    ''' <summary>
    ''' UInt16 limits the serial to 0 through 65535, which matches the two bytes written for it.
    ''' </summary>
    Public SerialNumber As UInt16
    Public Sub New()

    End Sub
    Public Sub New(ByVal ShiftDate As Date, ByVal SerialNumber As UInt16)
        Me.ShiftDate = ShiftDate
        Me.SerialNumber = SerialNumber
    End Sub
End Class
Public Class SerialNumberStore
    Private Shared LastTagSNLogFilename As String = Nothing
    ''' <summary>
    ''' This is a six-byte buffer (indices 0 to 5) that every write fills and saves, so it is shared
    ''' by all instances and all calls.
    ''' </summary>
    Private Shared LastTagSNLogBytes(5) As Byte
    ''' <summary>
    ''' Builds CommonApplicationData\CompanyName\ProductName\ once and caches it in the shared
    ''' field; both the read and the write methods append "rundat.dat" to it.
    ''' </summary>
    Protected Shared ReadOnly Property LastTagSNLogFilePath As String
        Get
            If LastTagSNLogFilename Is Nothing Then
                If LastTagSNLogFilename Is Nothing Then
                    Dim CAbineTRACKDataFileName As String = My.Application.Info.CompanyName & "\"
                    Dim QualityValidationDataFileName As String = My.Application.Info.ProductName & "\"
                    LastTagSNLogFilename = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
                    LastTagSNLogFilename = IO.Path.Combine(LastTagSNLogFilename, CAbineTRACKDataFileName)
                    LastTagSNLogFilename = IO.Path.Combine(LastTagSNLogFilename, QualityValidationDataFileName)
                End If
            End If
            Return LastTagSNLogFilename
        End Get
    End Property
    ''' <summary>
    ''' Stores a serial number as the last one logged.
    ''' </summary>
    ''' <param name="TagSN"></param>
    ''' <remarks></remarks>
    Public Sub Update(ByVal TagSN As TagSNLog)
        ' The Boolean result of the write is discarded, so a failed save goes unnoticed here.
        WriteLastTagSNLog(TagSN)
    End Sub

#Region " GetTagSNLogByShiftDate not completed since no known use yet."
    Public Function GetTagSNLogByShiftDate(ByVal ShiftDate As Date, ByRef TagSN As TagSNLog) As Boolean
        If ReadLastTagSNLog(TagSN) Then
            ' The stored date is always midnight, so an argument that carries a time of day never
            ' matches.
            Select Case TagSN.ShiftDate.CompareTo(ShiftDate)
                Case 0 : Return True
                Case Else : Return False
            End Select
        Else
            Return False
        End If
    End Function
#End Region

    ''' <summary>
    ''' Gets the stored tag SN.
    ''' </summary>
    ''' <param name="TagSN">Tag Log information for return value</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetOldest(ByRef TagSN As TagSNLog) As Boolean
        Return ReadLastTagSNLog(TagSN)
    End Function
    Protected Function ReadLastTagSNLog(ByRef TagSN As TagSNLog) As Boolean
        ' When the file is missing or cannot be read, the caller still gets a record with today's
        ' date and serial 0, alongside False.
        TagSN = New TagSNLog(Date.Now.Date, SerialNumber:=0)
        Dim LastTagSNLogPath As String = IO.Path.Combine(LastTagSNLogFilePath, "rundat.dat")
        Try
            If LastTagSNLogPath.IsReadableFile Then
                Dim LastTagSNLogFileAsFileBytes As Byte() = LastTagSNLogPath.ReadFileBytes
                Dim br As ByteReader = GetByteReader(LastTagSNLogFileAsFileBytes)
                Dim Y As Int32 = 0
                Dim M As Int32 = 0
                Dim D As Int32 = 0
                ' The read order must mirror the write order: a two-byte year, then one byte each
                ' for month and day, then a two-byte serial.
                Y = br.ReadUInt16
                M = br.ReadByte
                D = br.ReadByte
                ' Out-of-range stored values make this constructor throw, which leads to the
                ' delete below.
                TagSN.ShiftDate = New Date(Y, M, D)
                TagSN.SerialNumber = br.ReadUInt16
                Return True
            End If
        Catch ex As Exception
            ' Any read or parse failure deletes the file, so the next read returns the default
            ' record.
            IO.File.Delete(LastTagSNLogPath)
        End Try
        Return False
    End Function
    Protected Function WriteLastTagSNLog(ByVal TagSN As TagSNLog) As Boolean
        Try
            Dim byteArray As Byte() = LastTagSNLogBytes
            ' Splits the year into a high and a low byte. For example, 2024 gives 2024 >> 8 = 7
            ' and 2024 And &HFF = 232.
            byteArray(BytesStore_rundat.YearShift8) = TagSN.ShiftDate.Year >> 8
            byteArray(BytesStore_rundat.YearShift0) = TagSN.ShiftDate.Year And &HFF
            byteArray(BytesStore_rundat.MonthShift0) = TagSN.ShiftDate.Month And &HFF
            byteArray(BytesStore_rundat.DayShift0) = TagSN.ShiftDate.Day And &HFF
            ' A serial of 300 is stored as 1 and 44.
            byteArray(BytesStore_rundat.SerialNumberShift8) = TagSN.SerialNumber >> 8
            byteArray(BytesStore_rundat.SerialNumberShift0) = TagSN.SerialNumber And &HFF
            Dim LastTagSNLogPath As String = IO.Path.Combine(LastTagSNLogFilePath, "rundat.dat")
            ' Any exception from building the bytes or writing the file is swallowed and reported
            ' only as False.
            LastTagSNLogPath.WriteBytesToFile(byteArray)
            Return True
        Catch ex As Exception
        End Try
        Return False
    End Function
End Class
End Namespace
