Imports RenleTro.RFID.EPCglobal.TDS
Imports RenleTro.Utility

Namespace RenleTro.RFID.ThingMagic.C1G2
  Partial Public Class RFIDTag

    ''' <summary>
    ''' The tag's encoding, read from its PC and EPC.
    ''' </summary>
    Public ReadOnly Property EPCData() As EPCEncoding
      Get
        Return EPCEncoding.Parse(Gen2PC, EPC)
      End Get
    End Property

    ''' <summary>
    ''' The tag data (the TID words where the read asked for them) as hex, four digits a word; the
    ''' EPC words when the read returned no tag data.
    ''' </summary>
    Public ReadOnly Property TID() As String
      Get
        If TagData IsNot Nothing AndAlso TagData.Length > 0 Then Return ArrayEx.AsString(TagData, "", "")
        Return ArrayEx.AsString(EPC, "", "")
      End Get
    End Property

  End Class
End Namespace
