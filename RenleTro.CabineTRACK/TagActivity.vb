' Holds one recorded tag event as public fields: time, station, location, activity kind, reader,
' antenna, tag id, code and comment. It renders the event either as an XML element or as a
' readable line of text. TypeChar lets the activity kind be read or set as a one-letter code, and
' TagData fills the tag id from a CALVENEX96 value. BuildXml and ToString only read the fields, so
' they can be called in any order once the fields are set.
Imports System.Text
Imports System.Xml
Imports RenleTro.CabineTRACK

Namespace RenleTro.CabineTRACK
<Obsolete()> Public Class TagActivity


#Region " Activity Types "

    ''' <summary>
    ''' TagActivity types
    ''' </summary>
    '''
    Public Enum ActivityType As Integer
        Unknown = 0
        Write = 1
        Visibility = 2
        Scrap = 3
        Repair = 4
    End Enum

#End Region


#Region " Public Fields "

    Public Timestamp As DateTime
    Public StationId As String
    Public Location As String
    ''' <summary>
    ''' New instances start as Unknown until Type or TypeChar is assigned.
    ''' </summary>
    Public Type As ActivityType = ActivityType.Unknown
    Public ReaderId As Integer
    Public Antenna As Integer
    Public TagId As String
    Public Code As String
    Public Comment As String

#End Region


#Region " Overloaded Constructors "

    ''' <summary>
    ''' Default constructor.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Copy constructor.
    ''' </summary>
    ''' <param name="Src">The activity to copy.</param>
    Public Sub New(ByVal Src As TagActivity)

        ' Copies each field one by one; Src must not be Nothing.
        Me.Timestamp = Src.Timestamp
        Me.StationId = Src.StationId
        Me.Location = Src.Location
        Me.Type = Src.Type
        Me.ReaderId = Src.ReaderId
        Me.Antenna = Src.Antenna
        Me.TagId = Src.TagId
        Me.Code = Src.Code
        Me.Comment = Src.Comment

    End Sub

#End Region


#Region " Public Properties "

    Public Property TypeChar() As Char
        Get

            ' Repair has no letter here and falls to Case Else, so it reads as a space.
            Select Case Me.Type
                Case ActivityType.Unknown : Return "U"c
                Case ActivityType.Write : Return "W"c
                Case ActivityType.Visibility : Return "V"c
                Case ActivityType.Scrap : Return "S"c
                Case Else : Return " "c
            End Select

        End Get
        Set(ByVal value As Char)

            ' Any unlisted character, a space included, sets Unknown. So a Repair activity read as
            ' a space and written back becomes Unknown, not Repair.
            Select Case value
                Case "S"c : Me.Type = ActivityType.Scrap
                Case "V"c : Me.Type = ActivityType.Visibility
                Case "U"c : Me.Type = ActivityType.Unknown
                Case "W"c : Me.Type = ActivityType.Write
                Case Else : Me.Type = ActivityType.Unknown
            End Select

        End Set
    End Property

    Public WriteOnly Property TagData() As CALVENEX.CALVENEX96
        Set(ByVal value As CALVENEX.CALVENEX96)
            ' The CALVENEX96 value is converted to a String and stored as the tag id.
            Me.TagId = value
        End Set
    End Property

#End Region


#Region " Public Methods "

    Public Function BuildXml() As String

        Dim StringBuilder As New StringBuilder
        Dim Settings As XmlWriterSettings = Common.CreateDefaultXmlWriterSettings()

        ' Turns indentation off, overriding the default settings, so no line breaks or indent
        ' whitespace are added to the output.
        Settings.Indent = False

        Dim XmlWriter As XmlWriter = XmlWriter.Create(StringBuilder, Settings)

        XmlWriter.WriteStartElement(GrammarXml.XmlElement.TagActivity)

        XmlWriter.WriteAttributeString(GrammarXml.XmlAttribute.Time, Me.Timestamp.ToString(Constants.Common.DateTimeFormat))
        XmlWriter.WriteAttributeString(GrammarXml.XmlAttribute.StationId, Me.StationId)
        ' Location, Code and Comment are optional: each attribute is written only when its field
        ' is not Nothing, while StationId is always written.
        If Me.Location IsNot Nothing Then
            XmlWriter.WriteAttributeString(GrammarXml.XmlAttribute.Location, Me.Location)
        End If
        ' The activity is written by its enum name, for example "Visibility", not by its number 2.
        XmlWriter.WriteAttributeString(GrammarXml.XmlAttribute.Activity, Me.Type.ToString())
        XmlWriter.WriteAttributeString(GrammarXml.XmlAttribute.ReaderId, Me.ReaderId.ToString())
        XmlWriter.WriteAttributeString(GrammarXml.XmlAttribute.AntennaId, Me.Antenna.ToString())

        ' TagId must not be Nothing here, since StartsWith is called on it.
        Dim TagId As String = Me.TagId

        ' A tag id that begins with the UriRfid prefix, in any letter case, has that prefix
        ' replaced by RfIdUrnPrefix. The rest of the id is kept unchanged.
        If TagId.StartsWith(Constants.UriTag.UriRfid, StringComparison.OrdinalIgnoreCase) Then
            TagId = Constants.UriRfid.RfIdUrnPrefix & TagId.Substring(Constants.UriTag.UriRfid.Length)
        End If

        XmlWriter.WriteAttributeString(GrammarXml.XmlAttribute.TagId, TagId)

        If Me.Code IsNot Nothing Then
            XmlWriter.WriteAttributeString(GrammarXml.XmlAttribute.Code, Me.Code)
        End If

        If Me.Comment IsNot Nothing Then
            XmlWriter.WriteAttributeString(GrammarXml.XmlAttribute.Comment, Me.Comment)
        End If

        XmlWriter.WriteEndElement()
        ' Closing flushes the writer into the StringBuilder; reading the builder before this could
        ' return incomplete XML.
        XmlWriter.Close()

        Return StringBuilder.ToString

    End Function

    Public Overrides Function ToString() As String

        ' Comment follows code directly with no separator, and any field that is Nothing prints as
        ' empty text.
        Return String.Format( _
                            "TagActivity: time={0}, stationId={1}, location={2}, activity={3}, readerId={4}, antenna={5}, tagId={6}, code={7}{8}", _
                            Me.Timestamp.ToString(Constants.Common.DateTimeFormat), _
                            Me.StationId, _
                            Me.Location, _
                            Me.Type.ToString(), _
                            Me.ReaderId.ToString(), _
                            Me.Antenna.ToString(), _
                            Me.TagId, _
                            Me.Code, _
                            Me.Comment _
                            )

    End Function

#End Region

End Class
End Namespace
