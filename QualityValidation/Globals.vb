Imports RenleTro.CabineTRACK.CALVENEX

Namespace QualityValidation
Public Module Globals

    ''' <summary>
    ''' Layout passed to GetLastInputInfo; dwTime receives the tick count at the last input, and
    ''' cbSize must hold the structure size before the call.
    ''' </summary>
    Public Structure LASTINPUTINFO
        Public cbSize As UInt32
        Public dwTime As UInt32
    End Structure

    Public Declare Function GetLastInputInfo Lib "user32.dll" (ByRef plii As LASTINPUTINFO) As Boolean

    ''' <summary>
    ''' Returns a zero span when GetLastInputInfo fails. For example, with TickCount 5000 and dwTime
    ''' 3000 the result is 2000 ms, and with TickCount -2147483648 and dwTime 2147483000 the masked
    ''' difference is 648 ms.
    ''' </summary>
    Public Function GetIdleTimeSpan() As TimeSpan

        Dim tickIdle As New TimeSpan(0)

        Dim lLastInputInfo As New LASTINPUTINFO
        ' Len of two UInt32 fields gives 8.
        lLastInputInfo.cbSize = Len(lLastInputInfo)
        lLastInputInfo.dwTime = 0
        If GetLastInputInfo(lLastInputInfo) Then
            'dwTime is uint, and Environment.TickCount is int, so the difference
            'is taken modulo 2^32 and stays right when either wraps.
            tickIdle = TimeSpan.FromMilliseconds((CLng(Environment.TickCount) - CLng(lLastInputInfo.dwTime)) And &HFFFFFFFFL)
        End If
        GetIdleTimeSpan = tickIdle
    End Function

    ''' <summary>
    ''' When the call fails nothing is assigned, so the default DateTime value comes back.
    ''' </summary>
    Public Function GetLastUserInputTime() As DateTime
        Dim lLastInputInfo As New LASTINPUTINFO
        lLastInputInfo.cbSize = Len(lLastInputInfo)
        If GetLastInputInfo(lLastInputInfo) Then
            'dwTime is uint, and Environment.TickCount is int, so the difference
            'is taken modulo 2^32 and stays right when either wraps.
            GetLastUserInputTime = DateTime.Now.Subtract(TimeSpan.FromMilliseconds((CLng(Environment.TickCount) - CLng(lLastInputInfo.dwTime)) And &HFFFFFFFFL))
        End If
    End Function

    Public Class FinishTagRepair
        Public CurrentTagId As CALVENEX96
        Public FinishTagId As CALVENEX96
        Public PreFinishTagObs As TagObservation
        Public FinishItemRecord As PaintedItemRecord

        Public Sub New()
            CurrentTagId = Nothing
            FinishTagId = Nothing
            PreFinishTagObs = Nothing
            FinishItemRecord = Nothing
        End Sub

        ''' <summary>
        ''' Only CurrentTagId is set here; the other fields keep their default Nothing.
        ''' </summary>
        Public Sub New(ByVal CurrentTagId As CALVENEX96)
            Me.CurrentTagId = New CALVENEX96(CurrentTagId)
        End Sub

        ''' <summary>
        ''' Gives Nothing when there is no observation or when its TagId is not a CALVENEX96.
        ''' </summary>
        Public ReadOnly Property PreFinishTagId As CALVENEX96
            Get
                If PreFinishTagObs IsNot Nothing Then
                    Return TryCast(PreFinishTagObs.TagId, CALVENEX96)
                Else
                    Return Nothing
                End If
            End Get

        End Property

    End Class

    Public Class CodeInfo
        Public Code As String
        Public Data1 As String
        Public IsGlaze As Boolean
        Public IsSPCCHR As Boolean

        ''' <summary>
        ''' Leaves both strings Nothing and both flags False.
        ''' </summary>
        Public Sub New()


        End Sub


        Public Sub New(ByVal Code As String, ByVal Data1 As String)
            Me.Code = Code
            Me.Data1 = Data1
        End Sub

        ''' <summary>
        ''' Chains to the two-argument constructor; IsGlaze stays False under every constructor.
        ''' </summary>
        Public Sub New(ByVal Code As String, ByVal Data1 As String, ByVal IsSPCCHR As Boolean)
            Me.New(Code, Data1)
            Me.IsSPCCHR = IsSPCCHR
        End Sub

        ''' <summary>
        ''' With Code "A1" and Data1 "Red", this yields "A1 (Red)".
        ''' </summary>
        Public ReadOnly Property ButtonText As String
            Get
                Return String.Format("{0}{1}{2})", Me.Code, " (", Me.Data1)
            End Get

        End Property

        ''' <summary>
        ''' With the same values and no flags set, this yields "A1.Red, Glazed? False, Spcc Chr?
        ''' False".
        ''' </summary>
        Public Overrides Function ToString() As String
            Return String.Format("{0}.{1}, Glazed? {2}, Spcc Chr? {3}", Me.Code, Me.Data1, Me.IsGlaze.ToString(), Me.IsSPCCHR.ToString())
        End Function

    End Class

End Module
End Namespace
