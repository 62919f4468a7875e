Imports RenleTro.CabineTRACK
Imports RenleTro.Logger
Imports RenleTro.NAAP
Imports System.Text
Imports System.Xml

Namespace Rfid.Records


''' <summary>Class ChannelBridge sends data to the remote system.</summary>
Friend NotInheritable Class ChannelBridge

  ''' <summary>The address</summary>
  Private systemAddress As String

  ''' <summary>The port</summary>
  Private systemPort As Integer

  ''' <summary>The session</summary>
  Private activeSession As RenleTro.NAAP.Session

  ''' <summary>The channel</summary>
  Private activeChannel As RenleTro.NAAP.Channel

  ''' <summary>Constructor.</summary>
  ''' <param name="systemAddress">The address of the recipient system.</param>
  ''' <param name="systemPort">The port of the recipient system.</param>
  Public Sub New(ByVal systemAddress As String, ByVal systemPort As Integer)
    ' Copy the values
    Me.systemAddress = systemAddress
    Me.systemPort = systemPort
  End Sub

  ''' <summary>
  ''' Gets a boolean value that indicates whether or not the session is open.
  ''' </summary>
  Public ReadOnly Property IsConnected As Boolean
    Get
      ' Counts as connected only when a session exists and reports itself active; an inactive
      ' session left over from earlier counts as disconnected, so Open replaces it.
      Return (activeSession IsNot Nothing AndAlso activeSession.Active)
    End Get
  End Property

  ''' <summary>Establishes the session.</summary>
  Public Sub Open()

    ' If the session is NOT already open, attempt to create it, then start the monitoring
    If Not IsConnected Then

      ' Close the session if it exists
      If activeSession IsNot Nothing Then
        ' The leftover session is closed before the field is overwritten, so only one session is
        ' held at a time.
        activeSession.Close()
      End If

      ' Create the session, then start listening
      activeSession = NAAPConnection.Session(systemAddress, systemPort)

      ' When the factory returns Nothing, no channel is started and IsConnected stays False.
      If activeSession IsNot Nothing Then

        ' Hook to the events
        AddHandler activeSession.Closed, AddressOf SessionClosed
        AddHandler activeSession.ChannelStarted, AddressOf ChannelStarted
        AddHandler activeSession.ChannelClosed, AddressOf ChannelClosed

        ' Open the session
        activeSession.Open()

        ' Wait for the session to open
        System.Threading.Thread.Sleep(PackedResource.ReadInt(5120))

        ' Get the channel
        activeChannel = activeSession.StartChannel()

        ' Hook to the messages
        AddHandler activeChannel.MSGReceived, AddressOf MSGReceived

      End If

    End If

  End Sub

  ''' <summary>
  ''' Stops the session.
  ''' </summary>
  Public Sub Close()

    ' If the session is already open, stop it
    If IsConnected Then

      ' Remove the hooks to this event
      RemoveHandler activeChannel.MSGReceived, AddressOf MSGReceived

      ' Stop the channel
      activeChannel.Stop()

      ' Remove the hooks to the events
      RemoveHandler activeSession.Closed, AddressOf SessionClosed
      ' Handlers are removed so the closed session no longer calls into this instance. Close does
      ' nothing when the session is already inactive; Open disposes of it on the next attempt.
      RemoveHandler activeSession.ChannelStarted, AddressOf ChannelStarted
      RemoveHandler activeSession.ChannelClosed, AddressOf ChannelClosed

      ' Close the session
      activeSession.Close()

    End If

  End Sub

  ''' <summary>
  ''' Sends the settings to the remote system.
  ''' </summary>
  ''' <param name="interval">The interval value to be sent.</param>
  ''' <param name="firstOption">The first option value to be sent.</param>
  ''' <param name="secondOption">The second option value to be sent.</param>
  ''' <param name="thirdOption">The third option value to be sent.</param>
  ''' <returns>A boolean value that indicates the outcome of the transfer.</returns>
  Public Function UpdateSettings(ByVal interval As TimeSpan, ByVal firstOption As Boolean, ByVal secondOption As Boolean, ByVal thirdOption As Boolean) As Boolean

    ' If the session is not open, exit immediately
    If Not IsConnected Then
      Return False
    End If

    Dim settingsMessageText As String
    Dim responseText As String

    ' Create a string builder - uses for performance reasons
    Dim settingsStringBuilder As StringBuilder = New StringBuilder()
    Dim settingsWriter As XmlWriter
    Dim writerSettings As XmlWriterSettings = New XmlWriterSettings()
    writerSettings.Encoding = Encoding.UTF8

    ' Create a serialization file
    settingsWriter = XmlWriter.Create(settingsStringBuilder, writerSettings)

    ' Write the settings
    settingsWriter.WriteStartElement(PackedStrings.ReadString(4691))
    ' Values are written with ToString, e.g. an interval of 90 seconds becomes "00:01:30".
    settingsWriter.WriteElementString(PackedStrings.ReadString(4704), interval.ToString())
    ' Boolean options are written as "True" or "False".
    settingsWriter.WriteElementString(PackedStrings.ReadString(4717), firstOption.ToString())
    settingsWriter.WriteElementString(PackedStrings.ReadString(4736), secondOption.ToString())
    settingsWriter.WriteElementString(PackedStrings.ReadString(4755), thirdOption.ToString())
    settingsWriter.WriteEndElement()

    ' Flush the buffer
    settingsWriter.Flush()

    ' Now capture the value of the settings string and send it
    settingsMessageText = settingsStringBuilder.ToString()
    ' Preset because ExecuteQuery returns on a failed send without assigning the ByRef argument.
    responseText = Nothing
    Dim result As String = ExecuteQuery(settingsMessageText, responseText)

    Return (responseText IsNot Nothing)

  End Function

  ''' <summary>
  ''' Sends a tag observation to the remote system.
  ''' </summary>
  ''' <param name="tagObservation">The tag observation to send.</param>
  ''' <returns>A boolean value that indicates the outcome of the transfer.</returns>
  Public Function SendObservation(ByVal tagObservation As RenleTro.CabineTRACK.PRITAVIK.TagObservation) As Boolean
    ' Only the EPC is sent; a Nothing observation throws before any check.
    Return SendCommand(tagObservation.EPC)
  End Function

  ''' <summary>
  ''' Sends a tag activity item to the remote system.
  ''' </summary>
  ''' <param name="tagActivity">The tag activity to send.</param>
  ''' <returns>A boolean value that indicates the outcome of the transfer.</returns>
  Public Function SendActivity(ByVal tagActivity As TagActivity) As Boolean
    ' Only the EPC is sent; a Nothing activity throws before any check.
    Return SendCommand(tagActivity.EPC)
  End Function

  ''' <summary>
  ''' Sends a message to the remote system.
  ''' </summary>
  ''' <param name="epc">The EPC value of the tag.</param>
  ''' <returns>A boolean value that indicates the outcome of the transfer.</returns>
  Public Function SendCommand(ByVal epc As String) As Boolean

    ' If the session is not open, exit immediately
    If Not IsConnected Then
      Return False
    End If

    ' Define the message
    Dim observationMessageText As String = Nothing

    ' Send the message
    ExecuteQuery(epc, observationMessageText)

    Return (observationMessageText IsNot Nothing)

  End Function

  ''' <summary>Sends a message to the remote system and reads the reply.</summary>
  ''' <param name="messageText">The message to send.</param>
  ''' <param name="responseText">The text of the reply.</param>
  ''' <returns>The text of the reply, or Nothing if no reply was received.</returns>
  Public Function ExecuteQuery(ByVal messageText As String, ByRef responseText As String) As String

    ' Create a reply
    Dim reply As RenleTro.NAAP.Reply = New RenleTro.NAAP.Reply

    ' If a reply is NOT received, return null - likely a comms error
    If Not activeChannel.MessageSend(messageText, reply) Then
      ' Close the session
      Close()
      ' The session is closed first, so every later call returns False until Open succeeds again.
      Return Nothing
    End If

    ' Cleared so a value passed in by the caller never survives a completed send; it is set again
    ' only by a successful reply that carries a value.
    responseText = Nothing

    ' The second argument is True for any nonzero stored value.
    If reply.WasSuccess(PackedResource.ReadInt(5140), PackedResource.ReadInt(5144) <> 0) Then

      ' A successful reply without a value is logged, and Nothing is returned.
      If reply.ReplyValue IsNot Nothing Then
        responseText = reply.ReplyValue
      Else
        ' VB array bounds are inclusive, so a stored count of 2 gives a two-element argument
        ' array, and 0 gives an empty one.
        SysLog.Log(CType(PackedResource.ReadInt(5148), LogLevel), PackedStrings.ReadString(4780), New Object(PackedResource.ReadInt(5152) - 1) {})
      End If

    Else
      ' The link is closed before logging, so the entry is written with the session already down.
      Close()
      SysLog.Log(CType(PackedResource.ReadInt(5156), LogLevel), PackedStrings.ReadString(4827), New Object(PackedResource.ReadInt(5160) - 1) {})

    End If

    ' Returns the same value that was written to responseText.
    Return responseText

  End Function

  ''' <summary>
  ''' The event raised when the session is closed.
  ''' </summary>
  ''' <param name="sender">The sender object.</param>
  Private Sub SessionClosed(ByVal sender As Session)

  End Sub

  ''' <summary>
  ''' Handles the ChannelStarted event of the session.
  ''' </summary>
  ''' <param name="sender">The started channel.</param>
  Private Sub ChannelStarted(ByVal sender As Channel)

  End Sub

  ''' <summary>
  ''' Handles the ChannelClosed event of the session.
  ''' </summary>
  ''' <param name="sender">The closed channel.</param>
  Private Sub ChannelClosed(ByVal sender As Channel)

  End Sub

  ''' <summary>
  ''' Handles the MSGReceived event of the channel.
  ''' </summary>
  ''' <param name="sender">The channel.</param>
  ''' <param name="message">The message received.</param>
  Private Sub MSGReceived(ByVal sender As Channel, ByVal message As RenleTro.NAAP.Message)

  End Sub

End Class

End Namespace
