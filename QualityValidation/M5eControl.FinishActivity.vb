Imports RenleTro.CabineTRACK.CALVENEX

Namespace QualityValidation
''' <summary>
''' The finish activities of the reader control: they carry the host's tag observations, which
''' this program does not build (README).
''' </summary>
Partial Public Class M5eControl

    Public Delegate Sub FinishActivityDelegate(ByVal sender As M5eControl, ByVal FinishAct As FinishActivity)
    Public Event FinishAction As FinishActivityDelegate

    Public Class FinishActivity
        Public IsWrite As Boolean = False
        Public TagObs As TagObservation
        Public RSSI As SByte

        Public Sub New()
            TagObs = New TagObservation
        End Sub

        ''' <summary>
        ''' Goes through TagObs.Clone rather than sharing the source's reference.
        ''' </summary>
        Public Sub New(ByVal Src As FinishActivity)
            TagObs = Src.TagObs.Clone
            RSSI = Src.RSSI
            IsWrite = Src.IsWrite
        End Sub

        Public Overrides Function ToString() As String
            Return String.Format("TagObs: {0}, RSSI: {1}", TagObs.ToString(), RSSI.ToString())
        End Function

    End Class

End Class
End Namespace
