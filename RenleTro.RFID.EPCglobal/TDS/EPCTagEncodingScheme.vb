Namespace RenleTro.RFID.EPCglobal.TDS

    <CLSCompliant(False)>
    Public Delegate Function EPCEncodingCreator(ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16) As EPCEncoding
    Public Delegate Function EPCEncodingUriParser(ByVal Uri As String) As EPCEncoding

    ''' <summary>
    ''' The registered EPC-class encodings, each told apart by the header inside its EPC: a creator
    ''' gives Nothing for an EPC that is not of its encoding, a URI parser throws for a URI that is not.
    ''' </summary>
    <CLSCompliant(False)>
    Public NotInheritable Class EPCTagEncodingScheme

        Private Shared ReadOnly mCreators As New List(Of EPCEncodingCreator)
        Private Shared ReadOnly mUriParsers As New List(Of EPCEncodingUriParser)

        Private Sub New()
        End Sub

        Public Shared Sub Register(ByVal Creator As EPCEncodingCreator, ByVal UriParser As EPCEncodingUriParser)
            SyncLock mCreators
                If Not mCreators.Contains(Creator) Then
                    mCreators.Add(Creator)
                    mUriParsers.Add(UriParser)
                End If
            End SyncLock
        End Sub

        Friend Shared Function Create(ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16) As EPCEncoding
            Dim Creators() As EPCEncodingCreator
            SyncLock mCreators
                Creators = mCreators.ToArray()
            End SyncLock
            For Each Creator As EPCEncodingCreator In Creators
                Dim Result As EPCEncoding = Creator(Gen2PC, EPCData)
                If Result IsNot Nothing Then Return Result
            Next
            Return Nothing
        End Function

        Friend Shared Function ParseUri(ByVal Uri As String) As EPCEncoding
            Dim Parsers() As EPCEncodingUriParser
            SyncLock mCreators
                Parsers = mUriParsers.ToArray()
            End SyncLock
            For Each Parser As EPCEncodingUriParser In Parsers
                Try
                    Return Parser(Uri)
                Catch ex As Exception
                    ' Not of this encoding
                End Try
            Next
            Return Nothing
        End Function

    End Class

End Namespace
