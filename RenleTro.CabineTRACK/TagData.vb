' Holds one tag read (time, station, reader, antenna, tag id, barcode and count) and renders it as
' a TAG XML element whose age is measured against the clock at the moment BuildXml is called.
Option Strict On

Imports System.Text
Imports System.Xml

Namespace RenleTro.CabineTRACK

    Public Class TagData

        '********************************************************************************
        Public Timestamp As Date
        Public StationId As String
        Public ReaderId As Integer
        Public Antenna As Integer
        Public TagId As String
        Public Barcode As String
        Public ReadCount As Integer '** This is usage dependant

        '********************************************************************************
        Public Sub New()
        End Sub

        '********************************************************************************
        Public Sub New(TagData As TagData)
            ' Copies every field, so later assignments to either object's fields leave the other
            ' unchanged.
            Timestamp = TagData.Timestamp
            StationId = TagData.StationId
            ReaderId = TagData.ReaderId
            Antenna = TagData.Antenna
            TagId = TagData.TagId
            Barcode = TagData.Barcode
            ReadCount = TagData.ReadCount
        End Sub

        '********************************************************************************
        Public Function BuildXml() As String
            Dim RetStr As New StringBuilder
            Dim XmlWrite As System.Xml.XmlWriter
            ' Default settings keep the XML declaration, so the returned string begins with a
            ' declaration naming utf-16 before the TAG element.
            Dim Settings As New Xml.XmlWriterSettings
            Settings.CloseOutput = False
            XmlWrite = Xml.XmlWriter.Create(RetStr, Settings)
            XmlWrite.WriteStartElement("TAG")
            ' Age is recomputed on each call, so the same object reports a growing SecsAgo; CInt
            ' rounds half to even, so 12.5 seconds gives 12 and 13.5 gives 14.
            Dim TimeDiff As TimeSpan = Date.Now - Timestamp
            XmlWrite.WriteAttributeString("SecsAgo", CInt(TimeDiff.TotalSeconds).ToString)
            XmlWrite.WriteAttributeString("ReaderNumber", ReaderId.ToString)
            XmlWrite.WriteAttributeString("Antenna", Antenna.ToString)
            XmlWrite.WriteAttributeString("TAGID", TagId)
            XmlWrite.WriteEndElement()
            ' Close flushes the writer; without it the StringBuilder could still lack the element
            ' when ToString runs.
            XmlWrite.Close()
            Return RetStr.ToString
        End Function

    End Class

End Namespace
