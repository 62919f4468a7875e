' Base for host messages carried as XML: each concrete subclass writes its own XML, and shared
' helpers turn XML text back into objects. Callers that know the target type use the generic
' deserializers. Callers that don't use the non-generic one, which tries the listed concrete types
' in order and returns the first that parses. The Try variants return Nothing instead of throwing,
' and ToString shows the serialized XML.
Imports RenleTro.Utility
Imports System.Xml

Namespace RenleTro.CabineTRACK
<Serializable(), System.Diagnostics.DebuggerDisplay("{ToString(),nq}")> _
Public MustInherit Class HostMessage

#Region "Reflection Utilities"

    ''--------------------------------------------------------------------------------
    '' Public Properties
    ''--------------------------------------------------------------------------------
    ' Value: [MessageName]
    ' Comments: Returns a string that is used as a message name (XML tag, database code, etc.)
    Public ReadOnly Property MessageName As String
        Get
            ' A Static local in an instance property is kept per object, so the type name is
            ' looked up once per instance and reused on later reads.
            Static Name As String
            If Name Is Nothing Then
                ' Get the type name.
                Name = Me.GetType().Name()

            End If
            Return Name
        End Get


    End Property

    Public Overrides Function ToString() As String
        ' The debugger display and string conversions show the subclass's XML, so XmlSerialize
        ' runs on every call.
        Return Me.XmlSerialize()
    End Function


    ''--------------------------------------------------------------------------------
    '' Serialization/Deserialization
    ''--------------------------------------------------------------------------------
    Public MustOverride Function XmlSerialize() As String


    Public Shared Function XmlDeserialize(Of TObj As {HostMessage, New})(ByVal XmlString As String) As TObj
        Return Utility.XmlHelper.XmlDeserialize(Of TObj)(New System.IO.StringReader(XmlString))
    End Function

    Public Shared Function TryXmlDeserialize(Of TObj As {HostMessage, New})(ByVal XmlString As String) As TObj
        Try
            Return XmlDeserialize(Of TObj)(XmlString)
        Catch ex As Exception
            ' Any failure while parsing yields Nothing instead of an exception.
            Dim val As TObj = Nothing
            Return val
        End Try
    End Function


    ''' <summary>
    ''' Order matters: XmlDeserialize tries these in turn and the first that parses wins, so CALVENEX
    ''' comes before PRITAVIK.
    ''' </summary>
    Protected Shared ReadOnly ConcreteMessageTypes As Type() = {
     GetType(RenleTro.CabineTRACK.CALVENEX.TagObservation) _
     , GetType(RenleTro.CabineTRACK.PRITAVIK.TagObservation)
     }

    Public Shared Function XmlDeserialize(ByVal XmlText As String) As HostMessage
        For Each HostMessageType In ConcreteMessageTypes
            Try
                ' A type that can't parse the text throws, and the empty Catch lets the loop go on
                ' to the next type.
                Dim message = DirectCast(XmlHelper.XmlDeserialize(XmlText, HostMessageType), HostMessage)
                Return message
            Catch ex As Exception
            End Try
        Next

        ' Reached only when no listed type parses the text.
        Return Nothing
    End Function


    Public Shared Function TryXmlDeserialize(ByVal XmlText As String) As HostMessage
        Try
            Return XmlDeserialize(XmlText)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

#End Region

End Class
End Namespace
