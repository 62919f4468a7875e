Namespace RenleTro.RFID.EPCglobal.TDS

    ''' <summary>
    ''' A tag whose PC has the toggle bit set: the low byte of the PC is an AFI, not an EPC class,
    ''' and the EPC words follow the rules of the tag's own standard.
    ''' </summary>
    <CLSCompliant(False)>
    Public MustInherit Class NonEPCTag
        Inherits EPCEncoding

        Protected mNumBits As Integer

        Protected Sub New(ByVal NumBits As Integer, ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16)
            Init(NumBits, Gen2PC, EPCData)
        End Sub

        ''' <summary>
        ''' Sets the tag anew, for a tag built empty and read later.
        ''' </summary>
        Protected Sub Init(ByVal NumBits As Integer, ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16)
            mNumBits = NumBits
            _Gen2PC = Gen2PC
            mEPCData = CType(EPCData.Clone(), UInt16())
        End Sub

        ''' <summary>
        ''' PC bits 10-0: user memory indicator, XPC indicator, toggle and AFI.
        ''' </summary>
        Public ReadOnly Property EPCClass() As Integer
            Get
                Return _Gen2PC And &H7FF
            End Get
        End Property

        Public ReadOnly Property AFI() As Byte
            Get
                Return CByte(_Gen2PC And &HFF)
            End Get
        End Property

        Public ReadOnly Property TagLengthBits() As Integer
            Get
                Return mNumBits
            End Get
        End Property

        ''' <summary>
        ''' PC bits 15-11: the number of EPC words.
        ''' </summary>
        Public Shared Function ComputeNumWordsFromGen2PC(ByVal Gen2PC As UInt16) As Integer
            Return Gen2PC >> 11
        End Function

        ''' <summary>
        ''' PC bit 8, the toggle: set when the tag holds no EPC.
        ''' </summary>
        Public Shared Function IsNonEPCGen2PC(ByVal Gen2PC As UInt16) As Boolean
            Return (Gen2PC And &H100) <> 0
        End Function

    End Class

    ''' <summary>
    ''' Makes the tags of one non-EPC standard; registered with NonEPCTagFactory.
    ''' </summary>
    <CLSCompliant(False)>
    Public MustInherit Class NonEPCTagSubFactory

        Protected Sub New()
        End Sub

        Public MustOverride Function IsValidAFI(ByVal AFI As Byte) As Boolean
        Public MustOverride Function IsValidTagEncoding(ByVal Uri As String) As Boolean
        Public MustOverride Function Create(ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16) As NonEPCTag
        Public MustOverride Function Create(ByVal NumBits As Integer, ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16) As NonEPCTag
        Public MustOverride Function ParseTagEncodingUri(ByVal Uri As String) As NonEPCTag

        ''' <summary>
        ''' A tag is a whole number of words long.
        ''' </summary>
        Public Overridable Function IsValidTagLength(ByVal NumBits As Integer) As Boolean
            Return NumBits > 0 AndAlso NumBits Mod 16 = 0
        End Function

    End Class

    ''' <summary>
    ''' The registered non-EPC standards. Several may share an AFI: a tag is the first whose factory
    ''' builds it and accepts the URI of what it built.
    ''' </summary>
    <CLSCompliant(False)>
    Public NotInheritable Class NonEPCTagFactory

        Private Shared ReadOnly mFactories As New List(Of NonEPCTagSubFactory)

        Private Sub New()
        End Sub

        Public Shared Sub Register(ByVal Factory As NonEPCTagSubFactory)
            SyncLock mFactories
                If Not mFactories.Contains(Factory) Then mFactories.Add(Factory)
            End SyncLock
        End Sub

        Private Shared Function Factories() As NonEPCTagSubFactory()
            SyncLock mFactories
                Return mFactories.ToArray()
            End SyncLock
        End Function

        Friend Shared Function Create(ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16) As NonEPCTag
            For Each Factory As NonEPCTagSubFactory In Factories()
                If Factory.IsValidAFI(CByte(Gen2PC And &HFF)) Then
                    Try
                        Dim Tag As NonEPCTag = Factory.Create(Gen2PC, EPCData)
                        If Tag IsNot Nothing AndAlso Factory.IsValidTagEncoding(Tag.PureIdentityURI()) Then Return Tag
                    Catch ex As Exception
                        ' Not of this standard
                    End Try
                End If
            Next
            Return Nothing
        End Function

        Friend Shared Function ParseUri(ByVal Uri As String) As NonEPCTag
            For Each Factory As NonEPCTagSubFactory In Factories()
                Try
                    Return Factory.ParseTagEncodingUri(Uri)
                Catch ex As Exception
                    ' Not of this standard
                End Try
            Next
            Return Nothing
        End Function

    End Class

End Namespace
