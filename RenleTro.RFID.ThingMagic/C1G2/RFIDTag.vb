' Holds one Gen2 tag report as public fields, and offers a copy constructor and read-only views
' built from the PC word and EPC words: byte arrays, hex strings and application flags. Each
' getter builds its result from the current field values on every read, so the views follow any
' later change to the fields.
Imports System.ComponentModel
Imports RenleTro.Utility

Namespace RenleTro.RFID.ThingMagic.C1G2
  Partial Public Class RFIDTag
    Public EPCLength As UShort
    Public EPC() As UShort
    Public Gen2PC As UShort
    Public EPCCRC As UShort
    Public ReadCount As Byte
    Public RSSI As SByte
    Public AntennaId As Byte
    Public Frequency As UInteger
    Public TimeStamp As UInteger
    Public Phase As UShort
    Public ProtocolID As Byte
    Public TagDataLength As UShort
    Public TagData() As UShort
    Public GPIO As Byte

    Public Gen2TagAccessStatus As C1G2.AccessStatus
    Public Gen2AccessDataError As C1G2.ErrorCodes
    Public Gen2WriteResult As C1G2.WriteResult
    Public Gen2Handle As UShort

    Public Sub New()
    End Sub

    ''' <summary>
    ''' The two arrays go through ArrayEx.Clone, and every other field is a value type assigned
    ''' directly.
    ''' </summary>
    Public Sub New(ByVal Value As RFIDTag)
      EPC = ArrayEx.Clone(Value.EPC)
      Gen2PC = Value.Gen2PC
      EPCCRC = Value.EPCCRC
      ReadCount = Value.ReadCount
      RSSI = Value.RSSI
      AntennaId = Value.AntennaId
      Frequency = Value.Frequency
      TimeStamp = Value.TimeStamp
      ProtocolID = Value.ProtocolID
      TagDataLength = Value.TagDataLength
      TagData = ArrayEx.Clone(Value.TagData)
      EPCLength = Value.EPCLength
      Gen2TagAccessStatus = Value.Gen2TagAccessStatus
      Gen2AccessDataError = Value.Gen2AccessDataError
      Gen2WriteResult = Value.Gen2WriteResult
      Gen2Handle = Value.Gen2Handle
      Phase = Value.Phase
      GPIO = Value.GPIO
    End Sub

#Region " Properties "

    Public ReadOnly Property EPCBytes() As Byte()
      Get
        Dim bw As New ByteWriter
        bw.Write(EPC)
        Return bw.ToBytes
      End Get
    End Property

    ''' <summary>
    ''' The PC word is written before the EPC words, so the array begins with the PC bytes followed
    ''' by EPCBytes.
    ''' </summary>
    Public ReadOnly Property FullEPCBytes() As Byte()
      Get
        Dim bw As New ByteWriter

        bw.Write(Gen2PC)
        bw.Write(EPC)

        Return bw.ToBytes
      End Get
    End Property

    Public ReadOnly Property FullEPC() As UShort()
      Get
        Return ArrayEx.Concat(Gen2PC, EPC)
      End Get
    End Property

    Public ReadOnly Property FullEPCString() As String
      Get
        ' The PC is padded to four uppercase hex digits, so &H3000 gives "3000", which is then
        ' followed by EPCString.
        Return String.Format("{0:X4}{1}", Gen2PC, EPCString)
      End Get
    End Property

    Public ReadOnly Property EPCString() As String
      Get
        Return ArrayEx.AsString(EPC, ":", "")
      End Get
    End Property

    Public ReadOnly Property DataString() As String
      Get
        Return ArrayEx.AsString(TagData, ":", "")
      End Get
    End Property

    Public ReadOnly Property IsEPCApplication() As Boolean
      Get
        ' The top four PC bits must be exactly 0100: &H4A00 And &HF000 = &H4000 gives True, while
        ' &H3000 gives False.
        Return (Gen2PC And &HF000) = &H4000
      End Get
    End Property

    Public ReadOnly Property IsIS15961Application() As Boolean
      Get
        ' This is true whenever PC bit 15 is set, whatever the other bits are.
        Return (Gen2PC And &H8000) = &H8000
      End Get
    End Property

    Public ReadOnly Property NSIApplicationByte() As Byte
      Get
        ' Bits 4 to 7 stay in place without a shift, so &H30A5 gives &HA0, which always fits in a
        ' Byte.
        Return Gen2PC And &HF0
      End Get
    End Property

#End Region

    Public Overrides Function ToString() As String
      ' The PC and CRC are each padded to four hex digits, and RSSI prints as a signed decimal.
      Return String.Format("{0}  GEN2PC:{1:X4} CRC:{2:X4}  RSSI:{3}  ANT:{4}", EPCString, Gen2PC, EPCCRC, RSSI, DataString)
    End Function

  End Class

End Namespace
