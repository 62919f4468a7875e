' Records one RFID tag read as a host message, with timestamp, station, reader, antenna and an
' observation type. The tag is held in two linked forms, a raw EPC data string and a parsed
' EPCEncoding, and the EPCData and TagId setters each rebuild the other form. For XML, TagId is
' skipped and the tag is written through XmlTagId as a URN built from the parsed form only.
' Observation types convert to and from one-letter codes for compact exchange.
Imports System.Xml.Serialization
Imports RenleTro.Utility.XmlHelper
Imports RenleTro.RFID.EPCglobal.TDS

Namespace RenleTro.CabineTRACK.PRITAVIK
<Diagnostics.DebuggerDisplay("{ToString(),nq}")> _
Public Class TagObservation
	Inherits HostMessage
	Public Timestamp As DateTime
	Public StationName As String
	Public ReaderId As Integer
	Public Antenna As Integer
	Public ObsType As ObservationType
	Public RunNumber As String
	Public Warehouse As String
    Public RsnCode As Char
	Public Enum ObservationType
		Unknown
		Initialize
		FailedTag
		Visibility
		Modified
		Scrap
		Repair
		LongTermRepair
	End Enum

	' --- Tag data
	Protected mEPCData As String
	''' <summary>
	''' Can be Nothing while mEPCData still holds data, when that data could not be parsed.
	''' </summary>
	Protected mTagId As EPCEncoding


	''' <summary>
	''' Leaves every field at its default, so ObsType starts as Unknown (value 0).
	''' </summary>
	Public Sub New()
	End Sub
	Public Sub New(ByVal Timestamp As DateTime, ByVal EPCData As String, ByVal StationName As String, ByVal ReaderId As Integer, ByVal Antenna As Integer, ByVal ObsType As ObservationType)
		Me.Timestamp = Timestamp
		' Goes through the property so the raw data is also parsed into TagId; RunNumber,
		' Warehouse and RsnCode stay unset.
		Me.EPCData = EPCData
		Me.StationName = StationName
		Me.ReaderId = ReaderId
		Me.Antenna = Antenna
		Me.ObsType = ObsType
	End Sub
    Public Sub New(ByVal Timestamp As DateTime, ByVal TagId As EPCEncoding, ByVal StationName As String, ByVal ReaderId As Integer, ByVal Antenna As Integer, ByVal ObsType As ObservationType)
        Me.Timestamp = Timestamp
        ' Goes through the property so EPCData is regenerated from the encoding.
        Me.TagId = TagId
        Me.StationName = StationName
        Me.ReaderId = ReaderId
        Me.Antenna = Antenna
        Me.ObsType = ObsType
    End Sub

    ' If you want just to bufferize the tag data, use EPCData
    '  The TagId is then parsed from that data when possible (SGID, SGCC, etc)
    Public Property EPCData() As String
        Get
            Return mEPCData
        End Get
        Set(ByVal value As String)
            If (value IsNot Nothing) Then
                mEPCData = value
                ' Cleared first so a tag parsed from earlier data can't survive when the new data
                ' doesn't parse.
                mTagId = Nothing
                ' Try to encode the TagId from the EPCData - Returns null if not possible  
                TryParse(value, mTagId)
            Else
                mEPCData = Nothing
                mTagId = Nothing
            End If
        End Set
    End Property

    ' This TagId property is not xml serialized
    '  Yet, please note that the XmlTagId is pointing to this one
    <XmlIgnore()> _
    Public Property TagId() As EPCEncoding
        Get
            Return mTagId
        End Get
        Set(ByVal value As EPCEncoding)
            If (value IsNot Nothing) Then
                mTagId = value
                ' The raw data is rebuilt from the encoding, keeping both forms in step.
                mEPCData = ToEPCDataTagMemory(mTagId)
            Else
                mTagId = Nothing
                mEPCData = Nothing
            End If
        End Set
    End Property

    ' This one is serialized but is not operating on the data ...
    '  But rather operate on the TagId - You can only Get after Set ...
    <XmlElement("TagId")> _
    Protected Property XmlTagId() As String
        Get
            ' Reads only the parsed tag, so raw data that never parsed is not written as TagId.
            Return ToUrn(mTagId)
        End Get
        Set(ByVal value As String)
            ' Unlike the public setters, this touches only mTagId and leaves mEPCData as it was.
            mTagId = Nothing
            TryParse(value, mTagId)
        End Set
    End Property

    ' Returns the enoded TagId in String format
    Public ReadOnly Property TagAsString() As String
        Get
            ' Prefers the parsed form and falls back to the raw data, which may itself be Nothing.
            If (mTagId IsNot Nothing) Then
                Return EPCFactory.NewEPC(mTagId)
            Else
                Return mEPCData
            End If
        End Get
    End Property

    ''' <summary>
    ''' Unknown is caught in Case Else, and any value outside the enum, for example CType(99,
    ''' ObservationType), yields vbNullChar.
    ''' </summary>
    Public Shared Function ObservationTypeToChar(ByVal ObsType As ObservationType) As Char
        Select Case ObsType
            Case ObservationType.Initialize : Return "I"
            Case ObservationType.FailedTag : Return "F"
            Case ObservationType.Visibility : Return "V"
            Case ObservationType.Modified : Return "M"
            Case ObservationType.Scrap : Return "S"
            Case ObservationType.Repair : Return "R"
            Case ObservationType.LongTermRepair : Return "L"
            Case Else
                If ObsType = ObservationType.Unknown Then
                    Return "U"
                Else
                    Return vbNullChar
                End If
        End Select
    End Function
    ''' <summary>
    ''' Same mapping as ObservationTypeToChar, applied to this instance's ObsType.
    ''' </summary>
    Public ReadOnly Property ObsTypeAsChar() As Char
        Get
            Select Case ObsType
                Case ObservationType.Initialize : Return "I"
                Case ObservationType.FailedTag : Return "F"
                Case ObservationType.Visibility : Return "V"
                Case ObservationType.Modified : Return "M"
                Case ObservationType.Scrap : Return "S"
                Case ObservationType.Repair : Return "R"
                Case ObservationType.LongTermRepair : Return "L"
                Case Else
                    If ObsType = ObservationType.Unknown Then
                        Return "U"
                    Else
                        Return vbNullChar
                    End If
            End Select
        End Get
    End Property
    ''' <summary>
    ''' Inverse of ObsTypeAsChar; matching is case-sensitive, so "i" and vbNullChar both fall to
    ''' Unknown.
    ''' </summary>
    Public Sub SetObsType(ByVal value As Char)
		Select Case value
			Case "U"c : Me.ObsType = ObservationType.Unknown
			Case "I"c : Me.ObsType = ObservationType.Initialize
			Case "F"c : Me.ObsType = ObservationType.FailedTag
			Case "V"c : Me.ObsType = ObservationType.Visibility
			Case "M"c : Me.ObsType = ObservationType.Modified
			Case "S"c : Me.ObsType = ObservationType.Scrap
			Case "R"c : Me.ObsType = ObservationType.Repair
			Case "L"c : Me.ObsType = ObservationType.LongTermRepair
			Case Else : Me.ObsType = ObservationType.Unknown
		End Select
	End Sub

    ''' <summary>
    ''' Assigns backing fields directly so neither setter runs and no parsing or re-encoding
    ''' happens.
    ''' </summary>
    Public Function Clone() As TagObservation
        Dim TagObs As New TagObservation
        TagObs.Timestamp = Timestamp
        TagObs.mEPCData = mEPCData
        TagObs.mTagId = mTagId
        TagObs.StationName = StationName
        TagObs.ReaderId = ReaderId
        TagObs.Antenna = Antenna
        TagObs.ObsType = ObsType
        TagObs.RunNumber = RunNumber
        TagObs.Warehouse = Warehouse
        TagObs.RsnCode = RsnCode
        Return TagObs
    End Function
    Public Overrides Function XmlSerialize() As String
        ' Uses TagObservation as the serialized type, so the tag appears only through the TagId
        ' element.
        Return XmlSerialize(Of TagObservation)(Me)
    End Function
    Public Shared Function Deserialize(ByVal XmlText As String) As TagObservation
        Return XmlDeserialize(Of TagObservation)(XmlText)
    End Function

    ''' <summary>
    ''' The Hex label shows TagAsString, which is the EPC factory form when parsed and the raw data
    ''' otherwise; RsnCode is not included.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return String.Format("Observation {0}; Hex:{1}, Station:{2}; Rdr:{3}; Ant:{4}; Type:{5}; Run:{6}; Warehouse:{7}", _
                             Timestamp, TagAsString, StationName, ReaderId, Antenna, ObsType, RunNumber, Warehouse)
    End Function

End Class
End Namespace
