' Holds the settings for one RFID read point, keyed by an antenna ID and read location, as plain
' public fields with no logic; the code that reads these fields decides how each value is used.
Namespace RenleTro.CabineTRACK.CALVENEX
Public Class RFIDReadLocation

    Public RFIDAntennaID As Integer
    Public ReadLocation As String
    Public TransactionStyle As String

    Public PPHLocation As String

    Public DefaultPalletID As String

    Public AuditType As String

    Public ItemLevel As String

    Public TransactionMode As String
    Public InventoryStatus As String

    Public Active As Boolean


    Public Description As String

    Public PlantArea As String
    Public PalletIDSuffix As String


End Class
End Namespace
