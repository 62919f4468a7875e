' Issues sequential CALVENEX96 tags whose serial numbers count up per shift day and are kept in a
' SerialNumberStore. A TagSNLog holds the current day and its last serial. Build derives the next
' tag from that log, switching to today's log when the day has changed. GetNextTagId writes the
' result back only when asked to advance. So PeekNextTag previews the same tag that GetNextTag
' would issue next, provided the day does not change in between.
Imports RenleTro.CabineTRACK.CALVENEX

Namespace QualityValidation
Public Class TagManager
#Region "Class Data"
    Protected Const FILTER_VALUE As CALVENEX96.FilterValues = CALVENEX96.FilterValues.Vehicle
    Protected Const PROC_CODE As CALVENEX96.ProcessCodes = CALVENEX96.ProcessCodes.AircraftAssembly
    ''' <summary>
    ''' These defaults stay in effect with the parameterless constructor; the other constructor
    ''' overwrites all three codes.
    ''' </summary>
    Protected mMfrCode As Byte = 11
    Protected mPlantCode As Byte = 11
    Protected mStationId As Byte = 11
    Protected mItemNumber As String = "DEFAULT"
    Protected mSNStore As SerialNumberStore
    Protected mTagSN As TagSNLog
    ''' <summary>
    ''' Every tag is built with shift number 1.
    ''' </summary>
    Protected Const ShiftNum As Integer = 1

#End Region

#Region "Class Methods"

    ''' <summary>
    ''' Seeds the store with the given last date and serial, so the next tag on that day continues
    ''' from LastSerialNumber + 1.
    ''' </summary>
    Public Sub New(ByVal MfrCode As Byte, ByVal PlantCode As Byte, ByVal StationId As Byte, ByVal LastShiftDate As Date, ByVal LastShift As Byte, ByVal LastSerialNumber As UInt16)
        mMfrCode = MfrCode
        mPlantCode = PlantCode
        mStationId = StationId
        mSNStore = New SerialNumberStore
        mTagSN = New TagSNLog(LastShiftDate, LastSerialNumber)
        mSNStore.Upsert(mTagSN)
    End Sub

    ''' <summary>
    ''' Resumes today's counter from the store, or starts a new one at 500 so the first tag issued
    ''' today carries 501.
    ''' </summary>
    Public Sub New()
        mSNStore = New SerialNumberStore
        If Not mSNStore.GetByShiftDate(Date.Now, mTagSN) Then
            mTagSN = New TagSNLog(Date.Now(), 500)
            mSNStore.Upsert(mTagSN)
        End If
    End Sub

    Public ReadOnly Property MfrCode As Byte
        Get
            Return mMfrCode
        End Get
    End Property

    Public ReadOnly Property PlantCode As Byte
        Get
            Return mPlantCode
        End Get
    End Property

    Public ReadOnly Property StationId As Byte
        Get
            Return mStationId
        End Get
    End Property

    Public Property ItemNumber As String
        Get
            Return mItemNumber
        End Get
        Set(ByVal value As String)
            mItemNumber = value
        End Set
    End Property

    Public ReadOnly Property SerialNumberLimitReached As Boolean
        Get
            ' The stored serial has reached 9999; Build judges the same limit on the day it makes a tag for.
            Return (mTagSN.SerialNumber = 9999)
        End Get
    End Property

    Public Function PeekNextTag() As CALVENEX96
        Return GetNextTagId((False))
    End Function

    Public Function GetNextTag() As CALVENEX96
        Return GetNextTagId((True))
    End Function

    ''' <summary>
    ''' Build fills CurShiftDate and CurSerialNumber by reference with the values it used, so on
    ''' advance the log moves to them; for example, a stored serial of 742 gives a tag with 743, and
    ''' 743 is saved.
    ''' </summary>
    Protected Function GetNextTagId(ByVal Advance As Boolean) As CALVENEX96
        Try
            Dim CurShiftDate As Date = mTagSN.ShiftDate
            Dim CurSerialNumber As UInt16 = mTagSN.SerialNumber
            Dim Tag As CALVENEX96 = Build(CurShiftDate, CurSerialNumber)
            If Advance Then
                If Tag IsNot Nothing Then
                    Me.mTagSN.ShiftDate = CurShiftDate
                    Me.mTagSN.SerialNumber = CurSerialNumber
                    Me.mSNStore.Upsert(Me.mTagSN)
                End If
            End If
            Return Tag
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' A day with no stored log starts at 500, so its first tag is 501; that new log is kept only
    ''' when the caller advances.
    ''' </summary>
    Protected Function Build(ByRef CurStartShiftDateTime As Date, ByRef CurSerialNumber As UInt16) As CALVENEX96
        Dim dtNow = Date.Now
        CurStartShiftDateTime = Me.mTagSN.ShiftDate
        CurSerialNumber = Me.mTagSN.SerialNumber
        'did it pass shifts?
        If Date.Now.Date <> CurStartShiftDateTime.Date Then
            Dim SnLog As TagSNLog = Nothing
            If Not Me.mSNStore.GetByShiftDate(Date.Now.Date, SnLog) Then
                SnLog = New TagSNLog(Date.Now.Date, 500)
            End If
            CurStartShiftDateTime = SnLog.ShiftDate
            CurSerialNumber = SnLog.SerialNumber
        End If

        ' The limit is judged on the serial of the day the tag is made for.
        If CurSerialNumber = 9999 Then
            Throw New Exception("SerialNumberLimitReached true")
        End If
        CurSerialNumber += 1 'increment at Tag creation for success


        Return New CALVENEX96(FILTER_VALUE, PROC_CODE, mItemNumber, Me.mMfrCode, Me.mPlantCode, Me.mStationId, CurStartShiftDateTime, ShiftNum, CurSerialNumber)
    End Function

#End Region

End Class
End Namespace
