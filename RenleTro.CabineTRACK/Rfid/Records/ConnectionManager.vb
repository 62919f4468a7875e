' Keeps one session open with the connection string and event ID from the constructor, and sends
' XML messages over the session's system channel. Connect opens the session, attaches the session
' and channel handlers, and fetches the channel that SendAndReceive writes to. Disconnect removes
' the same handlers and closes the session. Every send first checks IsConnected and returns False
' when there is no live session. A send counts as successful only when a reply holding non-empty
' XML comes back. A failed send or a rejected reply calls Disconnect, so the next Connect opens a
' new session.
Imports System.Xml
Imports System.Text

Namespace Rfid.Records

    Friend NotInheritable Class ConnectionManager

        ' Methods
#Region "Session Management"

#Region "Private Variables"
        ''' <summary>
        ''' Captured once in the constructor, so every later Connect, including a reconnect after a
        ''' drop, opens the session with the same parameters.
        ''' </summary>
        Private _ConnectionString As String
        Private _EventID As Integer
        ''' <summary>
        ''' _SysChl is assigned by Connect once a session opens; SendAndReceive writes to it and
        ''' Disconnect detaches from it.
        ''' </summary>
        Private _Session As RenleTro.NAAP.Session : Private _SysChl As RenleTro.NAAP.Channel
#End Region

        Sub New(ByVal ConnectionString As String, ByVal EventID As Integer)
            ' Set up Private Variables
            Me._ConnectionString = ConnectionString : Me._EventID = EventID
        End Sub

        ReadOnly Property IsConnected() As Boolean
            Get
                ' Short-circuits: a Nothing session yields False without invoking the check, so
                ' this is safe to query before the first Connect.
                Return Not Me._Session Is Nothing AndAlso InstanceHolder150.Invoke(Me._Session)
            End Get
        End Property

        Sub Connect()

            If Not Me.IsConnected Then

                ' A leftover session object that fails the connected check goes through the same
                ' final call Disconnect uses, rather than simply being overwritten.
                If Not Me._Session Is Nothing Then InstanceHolder1042.Invoke(Me._Session)

                ' Create and Establish the session
                Me._Session = SessionOpener.InvokeStatic(Me._ConnectionString, Me._EventID)

                ' If opening returns Nothing, no handlers are attached and IsConnected stays
                ' False, so all sends return False.
                If Not Me._Session Is Nothing Then

                    ' Setup Events
                    SessionClosedAdder.Invoke(Me._Session, AddressOf Me.OnSessionClosed)
                    ChannelStartedAdder.Invoke(Me._Session, AddressOf Me.OnChannelStarted)
                    InstanceHolder7.Invoke(Me._Session, AddressOf Me.OnChannelClosed)
                    InstanceHolder1362.Invoke(Me._Session)

                    InstanceHolder58.InvokeStatic(PackedResource.ReadInt(1752))

                    ' Get SysChl
                    Me._SysChl = SystemChannelGetter.Invoke(Me._Session)

                    ' Register for Incoming Messages
                    InstanceHolder1372.Invoke(Me._SysChl, AddressOf Me.OnMessageReceived)

                End If

            End If

        End Sub

        Sub Disconnect()
            ' Does nothing when not connected, so SendAndReceive can call it freely. Handlers come
            ' off in reverse order, channel first, then the session's.
            If Me.IsConnected Then

                ' Remove Events
                InstanceHolder099.Invoke(Me._SysChl, AddressOf Me.OnMessageReceived)

                InstanceHolder127.Invoke(Me._SysChl)
                InstanceHolder78.Invoke(Me._Session, AddressOf Me.OnSessionClosed)
                ChannelStartedRemover.Invoke(Me._Session, AddressOf Me.OnChannelStarted) : ChannelClosedRemover.Invoke(Me._Session, AddressOf Me.OnChannelClosed)

                InstanceHolder1042.Invoke(Me._Session)
            End If
        End Sub

        Private Sub OnSessionClosed(ByVal Session As RenleTro.NAAP.Session)
        End Sub

        Private Sub OnChannelStarted(ByVal Channel As RenleTro.NAAP.Channel)
        End Sub

        Private Sub OnChannelClosed(ByVal Channel As RenleTro.NAAP.Channel)
        End Sub

        Private Sub OnMessageReceived(ByVal Channel As RenleTro.NAAP.Channel, ByVal msg As RenleTro.NAAP.Message)
        End Sub

#End Region

#Region "Messaging API"

        Function SendStatusReport(ByVal Timeout As TimeSpan, ByVal RestoreEnabled As Boolean, ByVal FileTransferEnabled As Boolean, ByVal DRConnectionSBE As Boolean) As Boolean

            ' Check we're connected
            If Not Me.IsConnected Then Return False

            ' Build Message
            Dim ms As StringBuilder = New StringBuilder()
            ' Fragment conformance lets a single element be written without a document wrapper.
            Dim xw As XmlWriter = XmlWriter.Create(ms, New XmlWriterSettings With {.ConformanceLevel = ConformanceLevel.Fragment})
            xw.WriteStartElement(PackedStrings.ReadString(4691))
            ' TimeSpan renders in constant format, e.g. 30 seconds gives "00:00:30". The Boolean
            ' attributes render as "True" or "False".
            xw.WriteAttributeString(PackedStrings.ReadString(4704), Timeout.ToString())
            xw.WriteAttributeString(PackedStrings.ReadString(4717), RestoreEnabled.ToString(Nothing))
            xw.WriteAttributeString(PackedStrings.ReadString(4736), FileTransferEnabled.ToString(Nothing))
            xw.WriteAttributeString(PackedStrings.ReadString(4755), DRConnectionSBE.ToString(Nothing))
            ' Flush and Close must run before ms is read, or buffered output would be missing from
            ' the string.
            xw.WriteEndElement() : xw.Flush() : xw.Close()

            Dim xml As String = ms.ToString()

            ' Send Message
            Dim resp As String = Nothing
            ' The return value is ignored; success is judged from the ByRef reply.
            SendAndReceive(xml, resp)

            ' Return True if a successful reply came back
            Return Not String.IsNullOrEmpty(resp)

        End Function

        Function SubmitObservation(ByVal msg As RenleTro.CabineTRACK.CALVENEX.TagObservation) As Boolean
            ' Observations and activities are turned into XML here and share SubmitTag's
            ' connection check and success rule.
            Return SubmitTag(InstanceHolder72.Invoke(msg))
        End Function

        Function SubmitActivity(ByVal msg As RenleTro.CabineTRACK.TagActivity) As Boolean
            Return SubmitTag(InstanceHolder95.Invoke(msg))
        End Function

        Function SubmitTag(ByVal xml As String) As Boolean

            ' Check we're connected
            If Not Me.IsConnected Then Return False

            ' Send Message
            Dim r As String = Nothing
            SendAndReceive(xml, r)

            ' Return True if a successful reply came back
            Return Not String.IsNullOrEmpty(r)

        End Function


        ''' <summary>
        ''' Returns the reply XML and also stores it in ResultXML. When the send fails, ResultXML is
        ''' left untouched, so callers start it at Nothing.
        ''' </summary>
        Function SendAndReceive(ByVal xml As String, ByRef ResultXML As String) As String

            ' Declarations
            Dim msg As RenleTro.NAAP.Reply = InstanceHolder135.InvokeStatic()

            ' Send
            If Not InstanceHolder66.Invoke(Me._SysChl, xml, msg) Then
                Me.Disconnect()
                Return Nothing
            End If

            ' Reply
            ResultXML = Nothing
            ' An accepted reply without XML is only logged and keeps the connection. A rejected
            ' reply disconnects first and then logs.
            If ReplyChecker.Invoke(msg, PackedResource.ReadInt(1772), PackedResource.ReadInt(1776) <> 0) Then
                If Not ReplyXmlReader.Invoke(msg) Is Nothing Then
                    ResultXML = ReplyXmlReader.Invoke(msg)
                Else
                    LogWriter.InvokeStatic(CType(PackedResource.ReadInt(1780), RenleTro.Logger.LogLevel), PackedStrings.ReadString(4780), New Object(PackedResource.ReadInt(1784) - 1) {})
                End If

            Else
                Me.Disconnect()

                LogWriter.InvokeStatic(CType(PackedResource.ReadInt(1788), RenleTro.Logger.LogLevel), PackedStrings.ReadString(4827), New Object(PackedResource.ReadInt(1792) - 1) {})

            End If

            Return ResultXML
        End Function

#End Region

    End Class

End Namespace
