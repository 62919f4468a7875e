' Drives a tag run on the main form. BeginTagInitialization starts a run only from Idle: it parses
' the requested count into _readCount, resets _failCount, sets the run mode, then updates the
' labels, the device control and the tag list. SetCurrentTag and HandleTagWrite then share
' _calvenexReader, _failCount and _readCount with the label methods. After each write,
' HandleTagWrite compares the two counters and may call ResetReadState to end the run.
' UpdateTagLabel and ShowReadCount read the same state, so the counters and _runMode must be set
' before they are called.
Imports RenleTro.CabineTRACK.CALVENEX
Imports Sentinels

Namespace QualityValidation
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region " Class Level Data Members and Properties "

    ''' <summary>
    ''' Integers from ResourceData are cast to this enum elsewhere, so each member's implicit value
    ''' (0 to 5 in declared order) must not change.
    ''' </summary>
    Protected Enum RunModes
        Idle
        TagInitialization
        ReadTags
        ValidateReadTags
        KillTags
        ReadTagForKill
    End Enum

#End Region 'Class Level Data Members and Properties

#Region " Reusable Code "

#Region " Reusable Code - Protected "

    'This method evaluates the UI Quantity field for validation purposes (to insure that a usable value has been entered)
    Protected Function ValidateQuantity(ByVal Ctrl As Control) As Boolean

        ' Returns at once with a resource flag when this test on the control's text passes,
        ' skipping all parsing.
        If InstanceHolder043.Execute(ControlTextProxy.Invoke(Ctrl)) Then
            Return ResourceData.ReadInt32(3032) <> 0
        End If

        'Store the Control's Text in a local String Variable...
        Dim Entry As String = SingletonHolder077.Invoke(ControlTextProxy.Invoke(Ctrl))

        ' When Entry passes this test, it is adjusted and passed back with the control, so later
        ' steps see the adjusted text.
        If StringTestProxy.Execute(Entry, StringTable.ReadString(5181)) Then
            Entry = AmberSentinel.Invoke(Entry, ResourceData.ReadInt32(3036))
            JadeSentinel.Invoke(Ctrl, Entry)
        End If

        ' This seed value is what intQty holds if the parse below does not assign it.
        Dim intQty As Integer = ResourceData.ReadInt32(3040)

        'Convert the Entry to an Integer and test that a valid integer was generated.
        If Not SingletonHolder131.Execute(Entry, intQty) Then
            ' An Entry that does not parse returns this flag without any range check.
            Return ResourceData.ReadInt32(3044) <> 0
        End If

        'Test the integer value against its boundaries.
        If ResourceData.ReadInt32(3048) <= intQty AndAlso intQty <= ResourceData.ReadInt32(3052) Then
            ' Both bounds are inclusive, so a value equal to either limit takes this branch.
            Return ResourceData.ReadInt32(3056) <> 0
        Else
            Return ResourceData.ReadInt32(3060) <> 0
        End If

    End Function

#End Region 'Reusable Code - Protected

#Region " Reusable Code - Private "

    'This method starts a Tag Initialization run when the form is idle.
    Private Sub BeginTagInitialization()
        ' Calls made while a run is active do nothing.
        If _runMode = RunModes.Idle Then

            ' This runs even when the count parse below fails, in which case the mode stays Idle.
            TagManagerProxy.Invoke(_tagManager, SingletonHolder074.Invoke(FormInputProxy.Invoke(Me)))

            'Store the requested number of Tags.
            If SingletonHolder131.Execute(SingletonHolder077.Invoke(SingletonHolder074.Invoke(InstanceHolder145.Invoke(Me))), _readCount) AndAlso _readCount >= ResourceData.ReadInt32(3068) Then

                ' The counter is reset only after the requested count has parsed and reached its
                ' minimum.
                _failCount = ResourceData.ReadInt32(3072)

                ' The mode must be set before UpdateTagLabel, which picks its labels from _runMode
                ' and returns early for other modes.
                SetRunMode(CType(ResourceData.ReadInt32(3076), RunModes))

                UpdateTagLabel()

                DeviceControlProxy.Invoke(_deviceControl)

                RefreshTagList()
            End If
        End If
    End Sub

    'This method returns the form from a Tag run to its waiting state.
    Private Sub ResetReadState(ByVal clearInputs As Boolean)
        If CInt(_runMode) = ResourceData.ReadInt32(3080) Then

            ' Clears the same tag label that UpdateTagLabel fills.
            SingletonHolder0702.Invoke(SingletonHolder1012.Invoke(Me), Nothing)

            ' The busy state is changed before the mode so the form leaves the run in a consistent
            ' order.
            SetBusy(ResourceData.ReadInt32(3084) <> 0)

            SetRunMode(CType(ResourceData.ReadInt32(3088), RunModes))

            ' Only when asked does this clear the input field and reset the quantity field that
            ' BeginTagInitialization parses into _readCount.
            If clearInputs Then
                InputTextProxy.Invoke(FormInputProxy.Invoke(Me), Nothing)
                InputTextProxy.Invoke(InstanceHolder145.Invoke(Me), StringTable.ReadString(1598))
            End If

            SingletonHolder0392.Invoke(FormInputProxy.Invoke(Me))
        End If
    End Sub

    'This method hands a newly found Tag to the device control.
    Private Sub SetCurrentTag(ByVal tag As CALVENEX96)
        ' The tag stays in _calvenexReader until HandleTagWrite sets it back to Nothing.
        SetBusy(ResourceData.ReadInt32(3092) <> 0)

        _calvenexReader = tag

        HarborBadge.Invoke(_deviceControl, ResourceData.ReadInt32(3096), tag)
    End Sub

    'This method processes the result of a Tag Write.
    Private Sub HandleTagWrite(ByVal record As WriteTagRecord)
        ' This branch advances the counter that the completion check below compares with
        ' _readCount.
        If SingletonHolder075.Invoke(record) Then

            _failCount += ResourceData.ReadInt32(3100)

            ' Fetches the next tag from _tagManager and hands it to the device control before the
            ' labels are updated.
            Dim tag As CALVENEX96 = VelvetToken.Invoke(_tagManager)
            DeltaFlag.Invoke(_deviceControl, WillowBadge.Invoke(InstanceHolder054.Execute(), SingletonHolder0872.Invoke(tag)))

            SingletonHolder0702.Invoke(SingletonHolder0062.Invoke(Me), StringTable.ReadString(5230))
            InstanceHolder096.Invoke(SingletonHolder0062.Invoke(Me), InstanceHolder147.Execute())

            SingletonHolder0702.Invoke(TopazMarker.Invoke(Me), TagTextProxy.Invoke(TopazFlag.Invoke(record)))

            ' Cleared before UpdateTagLabel so that the label reflects the manager's current tag,
            ' not the old one.
            _calvenexReader = Nothing
            UpdateTagLabel()

            SingletonHolder0992.Invoke(SingletonHolder0272.Invoke(Me), InstanceHolder144.Execute())
            JadeToken.Invoke(SingletonHolder0282.Invoke(Me), ResourceData.ReadInt32(3104) <> 0)
        Else
            ' The error kind decides the status text and color; each case except NoTagFound falls
            ' through to RefreshTagList.
            Dim tagError As WriteTagRecord.TagError = BirchSentinel.Invoke(record)

            Select Case tagError
                Case WriteTagRecord.TagError.NoTagFound
                    SingletonHolder0702.Invoke(SingletonHolder0062.Invoke(Me), RecordMessageProxy.Invoke(record))
                    InstanceHolder096.Invoke(SingletonHolder0062.Invoke(Me), InstanceHolder147.Execute())
                    ' This Return skips both RefreshTagList and the completion check, so the run
                    ' continues unchanged.
                    Return

                Case WriteTagRecord.TagError.MultiTagError
                    SingletonHolder0702.Invoke(SingletonHolder0062.Invoke(Me), InstanceHolder128.Execute(StringTable.ReadString(5265), RecordMessageProxy.Invoke(record)))
                    InstanceHolder096.Invoke(SingletonHolder0062.Invoke(Me), AlertColorProxy.Execute())

                ' A fresh tag is fetched and passed to the device, and the status label is left
                ' untouched.
                Case WriteTagRecord.TagError.NewTagError
                    Dim newTag As CALVENEX96 = VelvetToken.Invoke(_tagManager)
                    DeltaFlag.Invoke(_deviceControl, WillowBadge.Invoke(InstanceHolder054.Execute(), SingletonHolder0872.Invoke(newTag)))
                    UpdateTagLabel()

                Case WriteTagRecord.TagError.None
                    SingletonHolder0702.Invoke(SingletonHolder0062.Invoke(Me), RecordMessageProxy.Invoke(record))
                    InstanceHolder096.Invoke(SingletonHolder0062.Invoke(Me), InstanceHolder147.Execute())

                ' Unlisted error kinds are reported like MultiTagError, with the prefixed message
                ' and the alert color.
                Case Else
                    SingletonHolder0702.Invoke(SingletonHolder0062.Invoke(Me), InstanceHolder128.Execute(StringTable.ReadString(5265), RecordMessageProxy.Invoke(record)))
                    InstanceHolder096.Invoke(SingletonHolder0062.Invoke(Me), AlertColorProxy.Execute())
            End Select

            RefreshTagList()
        End If

        ' And does not short-circuit, so both sides are always evaluated. The If yields 1 while
        ' _failCount is below _readCount; with 5 requested and 5 counted it yields 0, and that is
        ' compared with the resource value.
        If _readCount > ResourceData.ReadInt32(3108) And If(_failCount < _readCount, 1, 0) = ResourceData.ReadInt32(3112) Then
            SetBusy(ResourceData.ReadInt32(3116) <> 0)
            ResetReadState(ResourceData.ReadInt32(3120) <> 0)
        End If
    End Sub

    'This method shows the current Tag for the active Run Mode.
    Private Sub UpdateTagLabel()
        Dim tagLabel As Label = Nothing
        Dim statusLabel As Label = Nothing
        Dim countLabel As Label = Nothing

        Select Case _runMode
            Case RunModes.Idle
            ' Only Idle and this resource-chosen mode get past the Select; any other mode returns
            ' below.
            Case CType(ResourceData.ReadInt32(3124), RunModes)
                tagLabel = SingletonHolder1012.Invoke(Me)
                statusLabel = SingletonHolder0732.Invoke(Me)
                countLabel = WillowMarker.Invoke(Me)
            Case Else
                Return
        End Select

        Try
            Dim tag As CALVENEX96 = SingletonHolder030.Invoke(_tagManager)
            If tag IsNot Nothing Then
                Dim tagText As String = TagTextProxy.Invoke(tag)
                SingletonHolder0702.Invoke(tagLabel, tagText)
            Else
                ' A fixed StringTable text is shown when the manager has no current tag.
                SingletonHolder0702.Invoke(tagLabel, StringTable.ReadString(5282))
            End If
            SingletonHolder0702.Invoke(statusLabel, Nothing)
            InstanceHolder096.Invoke(statusLabel, InstanceHolder147.Execute())
        Catch ex As Exception
            SingletonHolder0702.Invoke(statusLabel, ExceptionMessageProvider.Invoke(ex))
            InstanceHolder096.Invoke(statusLabel, AlertColorProxy.Execute())
        End Try

        ShowReadCount(countLabel)
    End Sub

    'This method shows the Tag counts on the given Label.
    Private Sub ShowReadCount(ByVal countLabel As Label)
        ' With 5 requested and 2 counted, the first format shows 2, 5 and the remaining 3. Once
        ' the counts meet, only the two counts are shown, and without a positive request only
        ' _failCount is shown.
        If _readCount > ResourceData.ReadInt32(3128) Then
            If _failCount < _readCount Then
                SingletonHolder0702.Invoke(countLabel, InstanceHolder060.Execute(StringTable.ReadString(5301), _failCount, _readCount, _readCount - _failCount))
            Else
                SingletonHolder0702.Invoke(countLabel, FormatProxy.Execute(StringTable.ReadString(5356), _failCount, _readCount))
            End If
        Else
            SingletonHolder0702.Invoke(countLabel, SingletonHolder1202.Execute(StringTable.ReadString(5401), _failCount))
        End If
    End Sub

    Private Sub HandleFormLoad(ByVal sender As Object, ByVal e As EventArgs)
        JadeToken.Invoke(SingletonHolder0282.Invoke(Me), ResourceData.ReadInt32(3132) <> 0)
        SingletonHolder0992.Invoke(SingletonHolder0272.Invoke(Me), DefaultValueProxy.Execute())
        SingletonHolder0702.Invoke(SingletonHolder0062.Invoke(Me), "")

        ' This is the completion test from HandleTagWrite, negated, so the list is refreshed on
        ' load only while that test does not hold.
        If Not (_readCount > ResourceData.ReadInt32(3136) And If(_failCount < _readCount, 1, 0) = ResourceData.ReadInt32(3140)) Then
            RefreshTagList()
        End If
    End Sub

#End Region 'Reusable Code - Private

#End Region 'Reusable Code


End Class 'frmMain
End Namespace
