' Holds one RFID tag read: when and where it happened, which reader and antenna saw it, the kind
' of observation, and operator, location, defect and sub-code details. The raw EPC text and its
' parsed EPCEncoding live in two protected fields that the EPCData and TagId setters keep in step,
' so setting one refreshes or clears the other. Instances come from raw text, a parsed tag or a
' TagActivity, and the observation type converts to and from a one-letter code. XML round-trips go
' through XmlHelper.
Imports RenleTro.RFID.EPCglobal.TDS
Imports RenleTro.Utility

Namespace RenleTro.CabineTRACK.CALVENEX

<System.Serializable(), DebuggerDisplay("{ToString(),nq}")> Public Class TagObservation
	Inherits HostMessage

	''' <summary>
	''' Left out of XML output. Nothing in this class assigns it, and Clone does not copy it, so a
	''' clone's RecordId is 0.
	''' </summary>
	<System.Xml.Serialization.XmlIgnore()> Public RecordId As Long

	Public Timestamp As Date
	Public StationName As String
	Public ReaderId As Integer
	Public Antenna As Integer
	Public ObsType As ObservationType
	Public GroupId As String					'Generally used with organization code.  Also referred to as "operator"
	Public Location As String					'Generally used with facility code. 
	Public UserId As String
	Public LocationCode As String				'Used with a facility code to provide more specific location information.
	Public DefectCode As String
	Public ProviderBasedScrap As Boolean		'ProviderBasedScrap flag is used to store the scrap status associated with this tag and operator.

	Public Comment As String

	''' <summary>
	''' No constructor creates this list, so callers must check for Nothing before adding to it.
	''' </summary>
	Public SubCodes As List(Of CALVENEXCodeFlag)

	''' <summary>
	''' These two fields are a pair: the EPCData and TagId setters always update both together.
	''' Clone copies the fields directly, so the copy gets the same pair without parsing again and
	''' shares the same EPCEncoding object.
	''' </summary>
	Protected mEPCData As String
	Protected mTagId As EPCEncoding

	'-----------------------------------------------------------------------------------------------------
	'	Constructor methods
	'-----------------------------------------------------------------------------------------------------
	Public Sub New()
	End Sub

	''' <summary>
	''' Goes through the EPCData setter, so TagId is filled in only when the text parses as an EPC
	''' encoding.
	''' </summary>
	Public Sub New(ByVal Timestamp As Date, ByVal EPCData As String, ByVal StationName As String, ByVal ReaderId As Integer, ByVal Antenna As Integer, ByVal ObsType As ObservationType)
		Me.Timestamp = Timestamp
		Me.EPCData = EPCData
		Me.StationName = StationName
		Me.ReaderId = ReaderId
		Me.Antenna = Antenna
		Me.ObsType = ObsType
	End Sub

	''' <summary>
	''' Goes through the TagId setter, so EPCData becomes the text that TagId.ToString gives.
	''' </summary>
	Public Sub New(ByVal Timestamp As Date, ByVal TagId As EPCEncoding, ByVal StationName As String, ByVal ReaderId As Integer, ByVal Antenna As Integer, ByVal ObsType As ObservationType)
		Me.Timestamp = Timestamp
		Me.TagId = TagId
		Me.StationName = StationName
		Me.ReaderId = ReaderId
		Me.Antenna = Antenna
		Me.ObsType = ObsType
	End Sub

	''' <summary>
	''' The activity's TagId is text and goes through the EPCData setter. StationId becomes
	''' StationName and Code becomes LocationCode. UserId, GroupId, DefectCode, ProviderBasedScrap
	''' and SubCodes keep their defaults.
	''' </summary>
	Public Sub New(ByVal tagAct As TagActivity)
		Timestamp = tagAct.Timestamp
		EPCData = tagAct.TagId
		StationName = tagAct.StationId
		ReaderId = tagAct.ReaderId
		Antenna = tagAct.Antenna
		ObsType = ConvertActivityTypeToObservationType(tagAct.Type)
		Location = tagAct.Location
		LocationCode = tagAct.Code
		Comment = tagAct.Comment
	End Sub

	'-----------------------------------------------------------------------------------------------------
	'	EPCData property
	'-----------------------------------------------------------------------------------------------------
	Public Property EPCData() As String
		Get
			Return mEPCData
		End Get
		Set(ByVal value As String)
			' Text that fails to parse is still stored, with TagId left as Nothing. Text that
			' parses is replaced, through the TagId setter, by ParsedTag.ToString, so EPCData may
			' read back differently from what was assigned.
			If (value IsNot Nothing) Then
				mEPCData = value
				' Cleared before parsing so that a failed parse does not leave the previous tag in
				' place.
				mTagId = Nothing
				Dim ParsedTag As EPCEncoding = Nothing
				If EPCEncoding.TryParse(value, ParsedTag) Then
					Me.TagId = ParsedTag
				End If
			Else
				mEPCData = Nothing
				mTagId = Nothing
			End If
		End Set
	End Property

	'-----------------------------------------------------------------------------------------------------
	'	TagId property
	'-----------------------------------------------------------------------------------------------------
	<System.Xml.Serialization.XmlIgnore()> Public Property TagId() As EPCEncoding
		Get
			Return mTagId
		End Get
		Set(ByVal value As EPCEncoding)
			' Nothing clears both fields, so EPCData never keeps text from an older tag.
			If (value IsNot Nothing) Then
				mTagId = value
				mEPCData = mTagId.ToString
			Else
				mTagId = Nothing
				mEPCData = Nothing
			End If
		End Set
	End Property
	
	'-----------------------------------------------------------------------------------------------------
	'	CALVENEXTag property
	'-----------------------------------------------------------------------------------------------------
	<System.Xml.Serialization.XmlIgnore()> Public ReadOnly Property CALVENEXTag() As CALVENEX96
		Get
			' Nothing when no tag has been parsed, or when the parsed tag is an EPCEncoding of
			' another kind.
			Return (TryCast(TagId, CALVENEX96))
		End Get
	End Property
	
	'-----------------------------------------------------------------------------------------------------
	'	XmlTagId property
	'-----------------------------------------------------------------------------------------------------
	<System.Xml.Serialization.XmlElement("TagId")> Protected Property XmlTagId() As String
		Get
			Return (mTagId.ToString)
		End Get
		Set(ByVal value As String)
			' Sets only mTagId and leaves mEPCData as it was, unlike the TagId setter. A failed
			' parse leaves mTagId as Nothing.
			mTagId = Nothing
			EPCEncoding.TryParse(value, mTagId)
		End Set
	End Property
	
	'-----------------------------------------------------------------------------------------------------
	'	TagAsString property
	'-----------------------------------------------------------------------------------------------------
	Public ReadOnly Property TagAsString() As String
		Get
			' Uses the parsed tag's pure identity URI when there is one. Otherwise it falls back
			' to the raw text, which is Nothing if neither has been set.
			If (mTagId IsNot Nothing) Then
				Return mTagId.PureIdentityURI
			Else
				Return mEPCData
			End If
		End Get
	End Property
	
	'-----------------------------------------------------------------------------------------------------
	'	ObservationTypeToChar method
	'-----------------------------------------------------------------------------------------------------
	Public Shared Function ObservationTypeToChar(ByVal ObsType As TagObservation.ObservationType) As Char
		' Each letter is the inverse of SetObsType. For example, Scrap gives "S", and
		' SetObsType("S"c) gives Scrap again. Some letters are not initials: FailedTag is "B" and
		' CycleCount is "Y". Unknown, and any number outside the enum, both give "U".
		Dim Chart As Char

		Select Case ObsType
			Case TagObservation.ObservationType.Initialize
				Chart = "I"c
			Case TagObservation.ObservationType.FailedTag
				Chart = "B"c
			Case TagObservation.ObservationType.Visibility
				Chart = "V"c
			Case TagObservation.ObservationType.PreFinishIn
				Chart = "F"c
			Case TagObservation.ObservationType.Modified
				Chart = "M"c
			Case TagObservation.ObservationType.Scrap
				Chart = "S"c
			Case TagObservation.ObservationType.Repair
				Chart = "R"c
			Case TagObservation.ObservationType.LongTermRepair
				Chart = "L"c
			Case TagObservation.ObservationType.Kill
				Chart = "K"c
			Case TagObservation.ObservationType.CycleCount
				Chart = "Y"c
			Case TagObservation.ObservationType.Write
				Chart = "W"c
			Case Else
				Chart = "U"c
		End Select

		Return Chart
	End Function
	
	'-----------------------------------------------------------------------------------------------------
	'	ObsTypeAsChar property
	'-----------------------------------------------------------------------------------------------------
	Public ReadOnly Property ObsTypeAsChar() As Char
		Get
			' Reads the current ObsType, so it follows any later change to that field.
			Return ObservationTypeToChar(ObsType)
		End Get
	End Property
	
	'-----------------------------------------------------------------------------------------------------
	'	SetObsType property
	'-----------------------------------------------------------------------------------------------------
	Public Sub SetObsType(ByVal value As Char)
		' The eleven letters that ObservationTypeToChar produces map back to their types. Any
		' other character, including "U", sets Unknown.
		Select Case value
			Case "I"c : ObsType = Global.RenleTro.CabineTRACK.CALVENEX.TagObservation.ObservationType.Initialize
			Case "B"c : ObsType = Global.RenleTro.CabineTRACK.CALVENEX.TagObservation.ObservationType.FailedTag
			Case "V"c : ObsType = Global.RenleTro.CabineTRACK.CALVENEX.TagObservation.ObservationType.Visibility
			Case "F"c : ObsType = Global.RenleTro.CabineTRACK.CALVENEX.TagObservation.ObservationType.PreFinishIn
			Case "M"c : ObsType = Global.RenleTro.CabineTRACK.CALVENEX.TagObservation.ObservationType.Modified
			Case "S"c : ObsType = Global.RenleTro.CabineTRACK.CALVENEX.TagObservation.ObservationType.Scrap
			Case "R"c : ObsType = Global.RenleTro.CabineTRACK.CALVENEX.TagObservation.ObservationType.Repair
			Case "L"c : ObsType = Global.RenleTro.CabineTRACK.CALVENEX.TagObservation.ObservationType.LongTermRepair
			Case "K"c : ObsType = Global.RenleTro.CabineTRACK.CALVENEX.TagObservation.ObservationType.Kill
			Case "Y"c : ObsType = Global.RenleTro.CabineTRACK.CALVENEX.TagObservation.ObservationType.CycleCount
			Case "W"c : ObsType = Global.RenleTro.CabineTRACK.CALVENEX.TagObservation.ObservationType.Write
			Case Else : ObsType = Global.RenleTro.CabineTRACK.CALVENEX.TagObservation.ObservationType.Unknown
		End Select
	End Sub

	'-----------------------------------------------------------------------------------------------------
	'	Clone Method
	'-----------------------------------------------------------------------------------------------------
	Public Function Clone() As TagObservation
		' Builds the copy through the parameterless constructor and plain field assignments, so no
		' EPC parsing runs.
		Dim NewTagObs As New TagObservation
		
		NewTagObs.Timestamp = Timestamp
		NewTagObs.mEPCData = Me.mEPCData
		NewTagObs.mTagId = Me.mTagId
		NewTagObs.StationName = Me.StationName
		NewTagObs.ReaderId = Me.ReaderId
		NewTagObs.Antenna = Me.Antenna
		NewTagObs.ObsType = Me.ObsType
		NewTagObs.Location = Me.Location
		NewTagObs.UserId = Me.UserId
		NewTagObs.LocationCode = Me.LocationCode
		NewTagObs.DefectCode = Me.DefectCode
		NewTagObs.GroupId = Me.GroupId
		NewTagObs.ProviderBasedScrap = Me.ProviderBasedScrap

		NewTagObs.Comment = Me.Comment
		' A missing or empty list leaves the clone's SubCodes as Nothing. The list itself is new,
		' but its CALVENEXCodeFlag items are the same objects as in the original.
		If Me.SubCodes IsNot Nothing Then
			If Me.SubCodes.Count > 0 Then
				NewTagObs.SubCodes = New List(Of CALVENEXCodeFlag)
				NewTagObs.SubCodes.AddRange(Me.SubCodes)
			End If
		End If

		Return NewTagObs
	End Function

	'-----------------------------------------------------------------------------------------------------
	'	XmlSerialize Method
	'-----------------------------------------------------------------------------------------------------
	Public Overrides Function XmlSerialize() As String
		' Serializes as the TagObservation type. This base-class override is what HostMessage
		' callers reach.
		Return XmlHelper.XmlSerialize(Of TagObservation)(Me)
	End Function

	'-----------------------------------------------------------------------------------------------------
	'	Deserialize Method
	'-----------------------------------------------------------------------------------------------------
	Public Shared Function Deserialize(XmlText As String) As TagObservation
		' Shared because it builds a new instance from the XML text rather than filling an
		' existing one.
		Return XmlHelper.XmlDeserialize(Of TagObservation)(XmlText)
	End Function

	'-----------------------------------------------------------------------------------------------------
	'	ToString method
	'-----------------------------------------------------------------------------------------------------
	Public Overrides Function ToString() As String
		' The resource format string receives nine arguments in this order, from {0} Timestamp to
		' {8} GroupId. Reordering them changes what each placeholder shows. The DebuggerDisplay
		' attribute on the class also uses this text.
		Return String.Format(My.Resources.TagObservationToString1, Timestamp, EPCData, StationName, ReaderId, Antenna, ObsType, Location, UserId, GroupId)
	End Function

	'-----------------------------------------------------------------------------------------------------
	'	ConvertActivityTypeToObservationType method
	'-----------------------------------------------------------------------------------------------------
	Protected Function ConvertActivityTypeToObservationType(ByVal ActType As TagActivity.ActivityType) As TagObservation.ObservationType
		' Only five activity types are mapped, and any other activity type becomes Unknown.
		' Initialize, Scrap-related repair states such as LongTermRepair, and similar types can
		' never come from a TagActivity.
		Select Case ActType
			Case TagActivity.ActivityType.Unknown : Return TagObservation.ObservationType.Unknown
			Case TagActivity.ActivityType.Write : Return TagObservation.ObservationType.Write
			Case TagActivity.ActivityType.Visibility : Return TagObservation.ObservationType.Visibility
			Case TagActivity.ActivityType.Scrap : Return TagObservation.ObservationType.Scrap
			Case TagActivity.ActivityType.Repair : Return TagObservation.ObservationType.Repair
			Case Else : Return TagObservation.ObservationType.Unknown
		End Select
	End Function

	''' <summary>
	''' The code and flag fields carry no meaning inside this class. The empty constructor lets the
	''' class be created before its fields are set, as serializers need.
	''' </summary>
	<System.Serializable()> Public Class CALVENEXCodeFlag
		Public Code1 As String
		Public Code2 As String
		Public Flag1 As Boolean

		Public Sub New()
		End Sub

		Public Sub New(ByVal Code1 As String, ByVal Code2 As String, ByVal Flag1 As Boolean)
			Me.Code1 = Code1
			Me.Code2 = Code2
			Me.Flag1 = Flag1
		End Sub
	End Class

	''' <summary>
	''' Unknown = 0 is the ObsType of any new instance until it is set. Write sits at
	''' Integer.MaxValue, outside the 0 to 10 run, and is marked Obsolete. Both character
	''' conversions still handle it as "W".
	''' </summary>
	Public Enum ObservationType
		Unknown = 0
		Initialize = 1
		FailedTag = 2
		Visibility = 3
		PreFinishIn = 4
		Modified = 5
		Scrap = 6
		Repair = 7
		LongTermRepair = 8
		Kill = 9
		CycleCount = 10
		<[Obsolete]> Write = Integer.MaxValue
	End Enum
End Class

End Namespace
