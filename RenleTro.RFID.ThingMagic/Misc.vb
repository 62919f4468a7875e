' Holds transmit power limits for several module variants, in centi-dBm and in dBm, and checks a
' requested power against the default range only. The UInt16 overload works in hundredths of a
' dBm, so 1000 to 2300 matches 10.0 to 23.0 dBm.
Imports RenleTro.Utility

Namespace RenleTro.RFID.ThingMagic

    Public Module Misc

#Region "Constant Declaration"

        Public Const MinTxPower_cdBm_M5eC As UInt16 = 1000
        Public Const MaxTxPower_cdBm_M5eC As UInt16 = 2300

        ''' <summary>
        ''' These M5e limits are wider than the default range, at 5.0 to 30.0 dBm.
        ''' </summary>
        Public Const MinTxPower_cdBm_M5e As UInt16 = 500
        Public Const MaxTxPower_cdBm_M5e As UInt16 = 3000

        Public Const MinTxPower_cdBm As UInt16 = 1000
        Public Const MaxTxPower_cdBm As UInt16 = 2300

        Public Const MinTxPower_dBm As Double = 10.0
        Public Const MaxTxPower_dBm As Double = 23.0

        Public Const MinTxPower_dBm_M5e As Double = 5.0
        Public Const MaxTxPower_dBm_M5e As Double = 30.0

        Public Const MinTxPower_dBm_M5eC As Double = 10.0
        Public Const MaxTxPower_dBm_M5eC As Double = 23.0

#End Region '/ "Constant Declaration" \---

#Region "IsValid Functions"

        Public Function IsValidRFPower(RFPower_cdBm As UInt16) As Boolean

            ' Both bounds are inclusive: 2300 passes, and 2301 fails.
            If (MinTxPower_cdBm <= RFPower_cdBm) And (RFPower_cdBm <= MaxTxPower_cdBm) Then
                Return True
            Else
                Return False
            End If

        End Function

        Public Function IsValidRFPower(RFPower_dBm As Double) As Boolean

            ' With inclusive bounds, 23.0 passes and 23.01 fails.
            If (MinTxPower_dBm <= RFPower_dBm) And (RFPower_dBm <= MaxTxPower_dBm) Then
                Return True
            Else
                Return False
            End If

        End Function

#End Region '/ "IsValid Functions" \---

    End Module

End Namespace
