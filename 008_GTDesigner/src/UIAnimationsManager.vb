Imports GraphicsEngine
Imports C1.Win.C1Ribbon

''' <summary>
''' The Animations tab: for the chosen event, each selected object has up to three transition
''' slots; a slot's builder is picked from the gallery and its delay, duration, speed, direction
''' and axis are edited here. Playback runs the event's storyboard on the instance's clock. Only
''' with the Animations licence is the tab enabled.
''' </summary>
Public Class UIAnimationsManager
    Inherits UIManagerBase

    ''' <summary>
    ''' Licence flag given to the constructor. When it is False, UpdateUI only disables the groups,
    ''' and Play, PlayInOut and the clock buttons do nothing.
    ''' </summary>
    Private m_Enabled As Boolean
    ''' <summary>
    ''' Stays Nothing until SetComposition is called. GetBuilder, UpdateUI, Play and the clock
    ''' handlers test for that and return early.
    ''' </summary>
    Private m_Composition As GraphicsComposition
    Private m_Tab As RibbonTab
    Private WithEvents m_Gallery As RibbonGallery
    Private WithEvents m_PlayStop As RibbonButton
    Private WithEvents m_PlayInOut As RibbonButton
    Private WithEvents m_Event As RibbonComboBox
    Private WithEvents m_Delay As RibbonComboBox
    Private WithEvents m_Duration As RibbonComboBox
    Private WithEvents m_Speed As RibbonComboBox
    Private WithEvents m_Axis As RibbonComboBox
    Private WithEvents m_Reverse As RibbonCheckBox
    Private WithEvents m_Style As RibbonComboBox
    Private WithEvents m_ClockPlay As RibbonButton
    Private WithEvents m_ClockPause As RibbonButton
    Private WithEvents m_PrevEvent As RibbonButton
    Private WithEvents m_NextEvent As RibbonButton
    Private WithEvents m_CopyTo As RibbonMenu
    Private WithEvents m_PlayButton As GraphicsUI.UIButton
    Private WithEvents m_PlayInOutButton As GraphicsUI.UIButton
    Private WithEvents m_Direction As UIDirection
    ''' <summary>
    ''' Toggle buttons that share one toggle group. The index of the pressed one is the slot number
    ''' passed to GetAnimationBuilderByIndex and SetAnimationBuilderByIndex.
    ''' </summary>
    Private m_Slots() As RibbonToggleButton
    ''' <summary>
    ''' Index 0 holds the options for fixed builders and index 1 the options for continuous
    ''' builders. UpdateAnimations shows at most one of them, matching the current event's kind.
    ''' </summary>
    Private m_Options() As RibbonGroup

    Public Sub New(enabled As Boolean, tab As RibbonTab, gTransitions As RibbonGroup, glTransitions As RibbonGallery, _
                   playStop As RibbonButton, playInOut As RibbonButton, cboEvent As RibbonComboBox, cboDelay As RibbonComboBox, cboDuration As RibbonComboBox, _
                   chkReverse As RibbonCheckBox, cboStyle As RibbonComboBox, clockPlay As RibbonButton, _
                   clockPause As RibbonButton, gDirection As RibbonGroup, cboSpeed As RibbonComboBox, gOptions As RibbonGroup, gOptionsContinuous As RibbonGroup, _
                   slots() As RibbonToggleButton, prevEvent As RibbonButton, nextEvent As RibbonButton, copyTo As RibbonMenu, playButton As GraphicsUI.UIButton, _
                   playInOutButton As GraphicsUI.UIButton, gExtra As RibbonGroup, cboAxis As RibbonComboBox)
        m_Enabled = enabled
        m_Tab = tab
        m_Groups = New RibbonGroup() {gTransitions, gDirection, gOptions, gOptionsContinuous, gExtra}
        m_Gallery = glTransitions
        m_PlayStop = playStop
        m_PlayInOut = playInOut
        m_Event = cboEvent
        m_Delay = cboDelay
        m_Duration = cboDuration
        m_Reverse = chkReverse
        m_Style = cboStyle
        m_ClockPlay = clockPlay
        m_ClockPause = clockPause
        m_Speed = cboSpeed
        m_Axis = cboAxis
        m_Slots = slots
        m_PrevEvent = prevEvent
        m_NextEvent = nextEvent
        m_CopyTo = copyTo
        m_PlayButton = playButton
        m_PlayInOutButton = playInOutButton
        m_Options = New RibbonGroup() {gOptions, gOptionsContinuous}
        ' Finds the hosted direction control inside the direction group. If the group holds none,
        ' m_Direction stays Nothing, and UpdateUI checks for that before using it.
        For Each it As RibbonItem In gDirection.Items
            If TypeOf it Is UIDirectionControlHost Then m_Direction = DirectCast(it, UIDirectionControlHost).Control
        Next

        BeginUpdate()
        UIHelper.FillComboFromEnum(m_Event, GraphicsEventType.TransitionIn, GraphicsEventType.TransitionIn)
        ' The first entry the enum fill produced is removed, so that event can be neither picked
        ' nor reached with the previous and next buttons.
        m_Event.Items.Remove(m_Event.Items(0))
        ' Delay, duration and speed get the same eight presets. On commit, Number_ChangeCommitted
        ' parses whatever text the box holds, so other values can also be typed.
        For Each v As String In New String() {"0", "0.25", "0.5", "1", "1.5", "2", "3", "5"}
            m_Delay.Items.Add(v)
            m_Duration.Items.Add(v)
            m_Speed.Items.Add(v)
        Next
        UIHelper.FillComboFromEnum(m_Axis, GraphicsAxis.Both, GraphicsAxis.Both)
        UIHelper.FillComboFromEnum(m_Style, GraphicsInterpolation.Linear, GraphicsInterpolation.Linear)
        ' The shared ToggleGroupName makes the slots act as one group. The single PressedChanged
        ' handler works out which slot changed from the sender.
        For i As Integer = 0 To m_Slots.Length - 1
            m_Slots(i).ToggleGroupName = "Slot"
            AddHandler m_Slots(i).PressedChanged, AddressOf Slot_PressedChanged
        Next
        ' Slot 0 starts pressed so that CurrentSlot points at a real slot before the user picks
        ' one.
        m_Slots(0).Pressed = True
        EndUpdate()

        ' The two play buttons outside the tab follow the same licence flag as the tab.
        m_Tab.Enabled = m_Enabled
        m_PlayButton.Enabled = m_Enabled
        m_PlayInOutButton.Enabled = m_Enabled
        UpdateUI()
    End Sub

    Public Sub SetComposition(c As GraphicsComposition)
        m_Composition = c
    End Sub

    Private ReadOnly Property CurrentEvent As GraphicsEventType
        Get
            ' Falls back to TransitionIn when the combo holds no usable value.
            Return UIHelper.GetEnumFromCombo(m_Event, GraphicsEventType.TransitionIn)
        End Get
    End Property

    ''' <summary>
    ''' Returns the index of the first pressed slot, and 0 when none is pressed. With three slots
    ''' and the third pressed, the result is 2.
    ''' </summary>
    Private ReadOnly Property CurrentSlot As Integer
        Get
            For i As Integer = 0 To m_Slots.Length - 1
                If m_Slots(i).Pressed Then Return i
            Next
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' Reads only the first selected object's builder. Returns Nothing when nothing is selected or
    ''' no composition is set.
    ''' </summary>
    Private Function GetBuilder() As GraphicsAnimationBuilder
        Dim o As GraphicsObject = GetFirstObject()
        If o Is Nothing OrElse m_Composition Is Nothing Then Return Nothing
        Return m_Composition.GetStoryboard(CurrentEvent).GetAnimationBuilderByIndex(o.Name, CurrentSlot)
    End Function

    ''' <summary>
    ''' Lists the builders that fit the current event (fixed or continuous) in the gallery.
    ''' </summary>
    Public Sub UpdateAnimations()
        BeginUpdate()
        ' Whether the current event takes fixed or continuous builders. This decides both the
        ' gallery contents and which option group is shown.
        Dim kind As GraphicsAnimationBuilderType = GraphicsStoryboard.GetAnimationBuilderType(CurrentEvent)
        m_Gallery.Items.Clear()
        ' Rebuilds the gallery from every registered builder type. It keeps only editor-visible
        ' types whose attribute kind matches, and lists each by its TypeName, the same string that
        ' st.Create receives and that UpdateUI matches against.
        For Each t As GraphicsType In GraphicsXML.GetTypes(GetType(GraphicsAnimationBuilder))
            Dim a As GraphicsAnimationBuilderXMLAttribute = TryCast(t.Attribute, GraphicsAnimationBuilderXMLAttribute)
            If t.EditorVisible AndAlso a IsNot Nothing AndAlso a.Type = kind Then m_Gallery.Items.Add(t.Attribute.TypeName)
        Next
        m_Options(0).Visible = kind = GraphicsAnimationBuilderType.Fixed
        m_Options(1).Visible = kind = GraphicsAnimationBuilderType.Continuous
        EndUpdate()
        ' Runs after EndUpdate so the rebuilt gallery reselects the type of the builder already in
        ' the slot.
        UpdateUI()
    End Sub

    Protected Overrides Sub UpdateUI()
        If Not m_Enabled Then
            SetGroups(False)
            Return
        End If
        BeginUpdate()
        Dim o As GraphicsObject = GetFirstObject()
        ' The groups are enabled only when an object is selected and a composition is set.
        SetGroups(o IsNot Nothing AndAlso m_Composition IsNot Nothing)
        Dim b As GraphicsAnimationBuilder = GetBuilder()
        ' Finds the gallery item whose text equals the builder's TypeName. The index is -1 when
        ' the slot has no builder, which leaves the gallery unselected.
        m_Gallery.SelectedIndex = If(b Is Nothing, -1, m_Gallery.Items.IndexOf(m_Gallery.Items.FirstOrDefault(Function(i) i.Text = GraphicsXMLAttribute.GetAttribute(b).TypeName)))
        ' The boxes show the first selected object's builder only; other selected objects may hold
        ' different values.
        If b IsNot Nothing Then
            m_Delay.Text = b.Delay.ToString()
            m_Duration.Text = b.Duration.ToString()
            m_Speed.Text = b.Speed.ToString()
            ' Only a DirectionBuilder has a direction, so other builder types leave the direction
            ' control as it was.
            If m_Direction IsNot Nothing AndAlso TypeOf b Is DirectionBuilder Then m_Direction.Direction = DirectCast(b, DirectionBuilder).Direction
        End If
        EndUpdate()
    End Sub

    Private Sub Slot_PressedChanged(sender As Object, e As EventArgs)
        ' Pressing a slot also releases the previous one, and both raise PressedChanged. Only the
        ' newly pressed button refreshes: moving from slot 0 to slot 1 ignores slot 0's False and
        ' runs UpdateUI once, for slot 1.
        If Not Updating AndAlso DirectCast(sender, RibbonToggleButton).Pressed Then UpdateUI()
    End Sub

    Private Sub m_Event_ChangeCommitted(sender As Object, e As EventArgs) Handles m_Event.ChangeCommitted
        UpdateAnimations()
    End Sub

    ''' <summary>
    ''' Moves the event selection by d and does nothing past either end. At index 0, a step of -1
    ''' gives -1 and is ignored.
    ''' </summary>
    Private Sub StepEvent(d As Integer)
        Dim i As Integer = m_Event.SelectedIndex + d
        If i >= 0 AndAlso i < m_Event.Items.Count Then
            m_Event.SelectedIndex = i
            UpdateAnimations()
        End If
    End Sub

    Private Sub m_PrevEvent_Click(sender As Object, e As EventArgs) Handles m_PrevEvent.Click
        StepEvent(-1)
    End Sub

    Private Sub m_NextEvent_Click(sender As Object, e As EventArgs) Handles m_NextEvent.Click
        StepEvent(1)
    End Sub

    ''' <summary>
    ''' Puts a builder of the picked type into the current slot of every selected object.
    ''' </summary>
    Private Sub m_Gallery_SelectedIndexChanged(sender As Object, e As EventArgs) Handles m_Gallery.SelectedIndexChanged
        ' UpdateUI sets SelectedIndex itself between BeginUpdate and EndUpdate. The Updating check
        ' keeps that from replacing the slot's builders.
        If Updating OrElse m_Gallery.SelectedItem Is Nothing Then Return
        Dim oo() As GraphicsObject = GetAllObjects()
        If oo Is Nothing Then Return
        Dim st As GraphicsStoryboard = m_Composition.GetStoryboard(CurrentEvent)
        ' The whole replacement is bracketed by one undo entry named Transition, committed after
        ' every object is done.
        m_Composition.Undo.Begin("Transition")
        m_Composition.Undo.Add(oo(0), GraphicsEditorChangeType.NewObject)
        For Each o As GraphicsObject In oo
            ' Each object gets a new builder of the picked type, tagged with the object's name.
            ' This code copies no settings from the builder previously in that slot.
            Dim b As GraphicsAnimationBuilder = st.Create(m_Gallery.SelectedItem.Text)
            b.Object = o.Name
            st.SetAnimationBuilderByIndex(CurrentSlot, b)
        Next
        m_Composition.Undo.Commit(True)
        UpdateUI()
    End Sub

    ''' <summary>
    ''' Writes one named property on the current slot's builder of every selected object. Objects
    ''' with an empty slot, or whose builder lacks the property, are skipped, so a direction change
    ''' only reaches builders that expose it. No undo step is recorded here.
    ''' </summary>
    Private Sub SetBuilderValue(name As String, value As Object)
        If Updating Then Return
        Dim oo() As GraphicsObject = GetAllObjects()
        If oo Is Nothing Then Return
        Dim st As GraphicsStoryboard = m_Composition.GetStoryboard(CurrentEvent)
        For Each o As GraphicsObject In oo
            Dim b As GraphicsAnimationBuilder = st.GetAnimationBuilderByIndex(o.Name, CurrentSlot)
            If b IsNot Nothing AndAlso b.GetProperty(name) IsNot Nothing Then b.GetProperty(name).Value = value
        Next
    End Sub

    Private Sub Number_ChangeCommitted(sender As Object, e As EventArgs) Handles m_Delay.ChangeCommitted, m_Duration.ChangeCommitted, m_Speed.ChangeCommitted
        Dim v As Single
        ' Text that does not parse as a number is ignored and changes nothing.
        If Not Single.TryParse(DirectCast(sender, RibbonComboBox).Text, v) Then Return
        ' The sender's identity decides which of the three properties receives the parsed value.
        If sender Is m_Delay Then SetBuilderValue(GraphicsAnimationBuilder.DELAY_PROPERTY, v)
        If sender Is m_Duration Then SetBuilderValue(GraphicsAnimationBuilder.DURATION_PROPERTY, v)
        If sender Is m_Speed Then SetBuilderValue(GraphicsAnimationBuilder.SPEED_PROPERTY, v)
    End Sub

    Private Sub m_Axis_ChangeCommitted(sender As Object, e As EventArgs) Handles m_Axis.ChangeCommitted
        SetBuilderValue("CenterAxis", UIHelper.GetEnumFromCombo(m_Axis, GraphicsAxis.Both))
    End Sub

    Private Sub m_Style_ChangeCommitted(sender As Object, e As EventArgs) Handles m_Style.ChangeCommitted
        SetBuilderValue("Style", UIHelper.GetEnumFromCombo(m_Style, GraphicsInterpolation.Linear))
    End Sub

    Private Sub m_Reverse_CheckedChanged(sender As Object, e As EventArgs) Handles m_Reverse.CheckedChanged
        ' Also fires when Checked is set in code. SetBuilderValue returns while Updating is set.
        SetBuilderValue("Reverse", m_Reverse.Checked)
    End Sub

    Private Sub m_Direction_DirectionChanged(sender As Object, e As EventArgs) Handles m_Direction.DirectionChanged
        SetBuilderValue(DirectionBuilder.DIRECTION_PROPERTY, m_Direction.Direction)
    End Sub

    ''' <summary>
    ''' Copies the current event's builders of the first object to the event picked.
    ''' </summary>
    Private Sub m_CopyTo_DropDown(sender As Object, e As EventArgs) Handles m_CopyTo.DropDown
        ' The menu is rebuilt on every drop-down, one entry per event in the event combo. Clearing
        ' first keeps entries and handlers from piling up.
        m_CopyTo.Items.Clear()
        For Each s As String In m_Event.Items.Cast(Of RibbonItem).Select(Function(i) i.Text)
            ' Relies on each item's text parsing back as a GraphicsEventType name; Enum.Parse
            ' throws when it does not.
            Dim target As GraphicsEventType = [Enum].Parse(GetType(GraphicsEventType), s)
            ' target is declared inside the loop body, so each menu entry's handler captures its
            ' own event.
            AddHandler CType(m_CopyTo.Items.Add(s), RibbonButton).Click, Sub()
                                                        Dim o As GraphicsObject = GetFirstObject()
                                                        If o Is Nothing Then Return
                                                        Dim dst As GraphicsStoryboard = m_Composition.GetStoryboard(target)
                                                        ' The source event and the first selected object are
                                                        ' read when the entry is clicked. Each builder is
                                                        ' copied by clone into the same index of the target,
                                                        ' so the two storyboards do not share instances. No
                                                        ' undo step is recorded.
                                                        Dim src() As GraphicsAnimationBuilder = m_Composition.GetStoryboard(CurrentEvent).GetAnimationBuildersForObject(o.Name)
                                                        For i As Integer = 0 To src.Length - 1
                                                            dst.SetAnimationBuilderByIndex(i, src(i).Clone())
                                                        Next
                                                    End Sub
        Next
    End Sub

    Public Sub Play()
        If Not m_Enabled OrElse m_Composition Is Nothing Then Return
        ' Ends any running storyboard before the current event's storyboard begins.
        m_Composition.EndStoryboard()
        m_Composition.BeginStoryboard(CurrentEvent)
    End Sub

    ''' <summary>
    ''' Plays the in transition and queues the out transition after it.
    ''' </summary>
    Public Sub PlayInOut()
        If Not m_Enabled OrElse m_Composition Is Nothing Then Return
        m_Composition.EndStoryboard()
        ' In is begun before out; this order is what places the out transition after the in
        ' transition.
        m_Composition.BeginStoryboard(GraphicsEventType.TransitionIn)
        m_Composition.BeginStoryboard(GraphicsEventType.TransitionOut)
    End Sub

    ''' <summary>
    ''' Called each second: the play button shows Stop while a storyboard runs.
    ''' </summary>
    Public Sub Tick()
        ' The label follows the timeline state, not the clicks, so it returns to Play once a
        ' storyboard finishes on its own.
        If m_Composition Is Nothing Then Return
        m_PlayStop.Text = If(m_Composition.TimelineState = GraphicsTimelineState.Running, "Stop", "Play")
    End Sub

    Private Sub m_PlayStop_Click(sender As Object, e As EventArgs) Handles m_PlayStop.Click, m_PlayButton.Click
        ' The ribbon button and the preview button share this toggle. A running storyboard is
        ' ended; otherwise Play applies its own licence and composition checks.
        If m_Composition IsNot Nothing AndAlso m_Composition.TimelineState = GraphicsTimelineState.Running Then
            m_Composition.EndStoryboard()
        Else
            Play()
        End If
    End Sub

    Private Sub m_PlayInOut_Click(sender As Object, e As EventArgs) Handles m_PlayInOut.Click, m_PlayInOutButton.Click
        PlayInOut()
    End Sub

    Private Sub m_ClockPlay_Click(sender As Object, e As EventArgs) Handles m_ClockPlay.Click
        ' Drives the composition's clock, which is separate from beginning and ending storyboards.
        If m_Enabled AndAlso m_Composition IsNot Nothing Then m_Composition.GetClock().Play()
    End Sub

    Private Sub m_ClockPause_Click(sender As Object, e As EventArgs) Handles m_ClockPause.Click
        If m_Enabled AndAlso m_Composition IsNot Nothing Then m_Composition.GetClock().Pause()
    End Sub

End Class
