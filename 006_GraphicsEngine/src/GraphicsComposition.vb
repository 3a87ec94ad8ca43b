' Defines the top-level composition, a container of objects and layers that also owns the
' storyboards, an animation clock and the queue of timelines that play them, together with its
' sizing base class. Storyboards are keyed by event type and an optional data name.
' BeginStoryboard builds a timeline from the matching storyboards and either queues it or, for
' continuous events, swaps it in as the separately running continuous timeline. RenderObjects runs
' on each render pass: once the current timeline has stopped or is holding, it dequeues the next
' one, starts it and ticks it once, and it raises TimelinesCompleted when nothing more can start
' or the current timeline reports a pending event. The pending queue is shared between callers and
' the render path, and those operations lock on the queue itself. GraphicsCompositionBase keeps
' the cached size and aspect ratio in step with the Width and Height properties.
Imports System.Xml

<GraphicsXMLAttribute("Composition", True)> _
Public Class GraphicsComposition
    Inherits GraphicsCompositionRenderBase

    ''' <summary>
    ''' Timeline currently played by RenderObjects; it is replaced only there, and disposed there or
    ''' in Clear.
    ''' </summary>
    Private m_Timeline As GraphicsTimeline
    Private m_Undo As GraphicsEditorUndo

    ''' <summary>
    ''' Timelines waiting to play, in request order; every access that can race with rendering locks
    ''' on this queue object.
    ''' </summary>
    Private m_PendingTimelines As Queue(Of GraphicsTimeline)
    ''' <summary>
    ''' Timeline for the Continuous event; it runs beside the queued ones and is never placed in the
    ''' queue.
    ''' </summary>
    Private m_ContinuousTimeline As GraphicsTimeline

    ''' <summary>
    ''' Kept as an array, never a List: AddStoryboard builds a new array and swaps it in, so a For
    ''' Each already running over the old array is not disturbed.
    ''' </summary>
    Private m_Storyboards() As GraphicsStoryboard
    Private m_Clock As GraphicsClock

    Event TimelinesCompleted(ByVal sender As Object, ByVal e As EventArgs)

    Public Sub New(ByVal d As GraphicsDevice, ByVal doc As GraphicsDocument)
        ' The size overload first sets the size, clock, undo, queue and data, so the document
        ' branch below can rely on all of them.
        Me.New(d, doc.Size)

        If TypeOf (doc) Is GraphicsDocumentXML Then
            LoadDocument(DirectCast(doc, GraphicsDocumentXML))
        Else
            CreateNew()

            ' Add a layer

            Dim ll As LayerObject
            ll = AddLayer()
            ' For the vertical format, the default layer gets a fixed width and horizontal offset
            ' instead of the full composition width that AddLayer sets.
            If doc.Format = GraphicsFormat.VERTICALHD1920 Then
                ll.Width = 1080
                ll.X = 1166
            End If

        End If

    End Sub

    Protected Sub OnTimelinesCompleted()
        ' The current timeline state is logged before the event is raised, so handlers that start
        ' new storyboards do not change what is recorded.
        GraphicsLogging.WriteInfo(TimelineState.ToString, "OnTimelinesCompleted")
        RaiseEvent TimelinesCompleted(Me, EventArgs.Empty)
    End Sub

    Public Sub New(ByVal d As GraphicsDevice, ByVal sz As GraphicsSize)
        MyBase.New(d)

        ' Starts with an empty array rather than Nothing, so the For Each loops over storyboards
        ' work before any storyboard exists.
        ReDim m_Storyboards(-1)

        ' Set properties

        GetProperty(WIDTH_PROPERTY).Value = sz.Width
        ' Setting these properties goes through OnPropertyChanged in the base class, which fills
        ' m_Size and m_AspectRatio.
        GetProperty(HEIGHT_PROPERTY).Value = sz.Height

        m_Clock = New GraphicsClock(d.FrameRate)
        m_Undo = New GraphicsEditorUndo(d.GetUserInterface)
        m_PendingTimelines = New Queue(Of GraphicsTimeline)

        m_Data = New GraphicsDataComposition(Me)

    End Sub

    Public ReadOnly Property Undo() As GraphicsEditorUndo
        Get
            Return m_Undo
        End Get
    End Property

    Public Overrides Sub Resize(ByVal sz As GraphicsSize)
        Dim osz As GraphicsSize
        Dim ratio As Single

        osz = Size
        ' The ratio is taken from heights only and before the base resize overwrites Size, so it
        ' compares new to old; going from a height of 1080 to 720 passes 720/1080 = 0.667 to
        ' ResizeObjects, whatever the widths do.
        ratio = sz.Height / osz.Height
        MyBase.Resize(sz)

        ResizeObjects(ratio)
    End Sub

    ' Storyboards

    Public Function GetStoryboard(ByVal e As GraphicsEventType, _
                                  Optional ByVal dataName As String = "") _
                    As GraphicsStoryboard
        Dim st As GraphicsStoryboard

        ' Return storyboard

        st = GetStoryboardNoCreate(e, dataName)
        If Not st Is Nothing Then
            GetStoryboard = st
            Exit Function
        End If

        ' Create new storyboard

        st = New GraphicsStoryboard(Me)
        st.Type = e
        ' An empty data name means the general storyboard for the event; a non-empty one ties it
        ' to a single data field.
        st.DataName = dataName
        AddStoryboard(st)

        GetStoryboard = st

    End Function

    Private Function GetStoryboardNoCreate(ByVal e As GraphicsEventType, _
                                  Optional ByVal dataName As String = "") _
                    As GraphicsStoryboard
        ' Returns the first exact match on type and data name, and Nothing if none exists; unlike
        ' GetStoryboard it never adds a storyboard, so read-only queries such as HasAnimations use
        ' it.
        For Each st As GraphicsStoryboard In m_Storyboards
            If (st.Type = e And st.DataName = dataName) Then
                Return st
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Empties each storyboard's animations but keeps the storyboards themselves registered.
    ''' </summary>
    Public Sub ClearAllStoryboards()
        For Each st As GraphicsStoryboard In m_Storyboards
            st.Animations.Clear()
        Next
    End Sub

    Public Function GetStoryboard(ByVal i As GraphicsEventItem) As GraphicsStoryboard
        Return GetStoryboard(i.EventType, i.DataName)
    End Function

    Public Function GetAllStoryboards() As GraphicsStoryboard()
        ' Returns a new array, so callers can change it without touching the composition's own
        ' list.
        Return m_Storyboards.ToArray
    End Function

    ''' <summary>
    ''' Collects clones of every animation that targets the object, grouped into detached
    ''' storyboards, one per event key; two composition storyboards with the same type and data name
    ''' merge into one entry, and storyboards with no matching animations are left out.
    ''' </summary>
    Public Function GetAllAnimationBuildersForObject(ByVal o As GraphicsObject) As GraphicsPropertiesList

        Dim l As GraphicsPropertiesList
        Dim sbd As New Dictionary(Of String, GraphicsStoryboard)

        l = New GraphicsPropertiesList

        ' Add animations

        For Each st As GraphicsStoryboard In m_Storyboards

            Dim a() As GraphicsAnimationBuilder

            a = st.GetAnimationBuildersForObject(o.Name)
            If (Not a Is Nothing AndAlso a.Length > 0) Then

                ' Get storyboard from dictionary

                Dim sb As GraphicsStoryboard = Nothing
                Dim key As String

                ' The key is the text form of the event item, so type and data name together pick
                ' the group.
                key = New GraphicsEventItem(st.Type, st.DataName).ToString

                If (Not sbd.ContainsKey(key)) Then
                    ' Built only as a holder for the copies; it is not passed to AddStoryboard, so
                    ' it does not join the composition's storyboard list.
                    sb = New GraphicsStoryboard(Me)
                    sb.DataName = st.DataName
                    sb.Type = st.Type
                    sbd.Add(key, sb)
                Else
                    sb = sbd(key)
                End If

                ' Clone animations

                For Each al As GraphicsAnimationBuilder In a
                    ' Cloned so that editing the returned list does not change the live
                    ' animations.
                    sb.Animations.Add(al.Clone)
                Next

            End If
        Next

        For Each gst As GraphicsStoryboard In sbd.Values
            l.Add(gst)
        Next

        Return l
    End Function

    ''' <summary>
    ''' Counterpart of GetAllAnimationBuildersForObject: it drops every animation now aimed at the
    ''' object, then adds clones of the list's animations to the matching composition storyboards,
    ''' creating any that are missing, and retargets each clone to this object. A list taken from
    ''' one object can therefore be applied to another.
    ''' </summary>
    Public Sub ReplaceAllAnimationBuildersForObject(ByVal o As GraphicsObject, _
                                                    ByVal l As GraphicsPropertiesList)
        ' Clear storyboards

        RemoveTransitions(o)

        ' Add animations

        For i As Integer = 0 To l.Count - 1
            Dim gst As GraphicsStoryboard

            ' Get storyboard

            gst = l(i)
            Dim ei As New GraphicsEventItem(gst.Type, gst.DataName)
            Dim sb As GraphicsStoryboard

            sb = GetStoryboard(ei)

            ' Write animations

            For j As Integer = 0 To gst.Animations.Count - 1
                Dim ga As GraphicsAnimationBuilder

                ga = gst.Animations(j)
                ga = ga.Clone

                ' Store Data

                ga.Object = o.Name
                sb.Animations.Add(ga)
            Next
        Next

    End Sub

    ''' <summary>
    ''' Rewrites every reference to a renamed object in storyboard data names, animation targets,
    ''' masks and bounding objects.
    ''' </summary>
    Public Sub UpdateReferences(ByVal oldName As String, ByVal newName As String)
        For Each ss As GraphicsStoryboard In m_Storyboards

            ' Update storyboard

            If (Not String.IsNullOrEmpty(ss.DataName)) Then
                ' The trailing dot limits matches to fields of that object; renaming Title to
                ' Label turns Title.Text into Label.Text but leaves Titles.Text untouched.
                Dim prefix As String = oldName + "."

                If (ss.DataName.StartsWith(prefix)) Then
                    ss.DataName = newName + "." + ss.DataName.Substring(prefix.Length)
                End If
            End If

            ' Update animations

            For i As Integer = 0 To ss.Animations.Count - 1
                Dim ai As GraphicsAnimationBuilder

                ai = ss.Animations(i)
                ' Animation targets must match the old name exactly; no prefix matching is done
                ' here.
                If (ai.Object = oldName) Then
                    ai.Object = newName
                End If
            Next

        Next

        ' Update object masking

        Dim o() As GraphicsObject

        o = GetAllObjects()
        If (Not o Is Nothing) Then
            For Each oi As GraphicsObject In o
                Dim [m] As GraphicsMask, b As GraphicsBounding

                [m] = oi.Mask
                If Not [m] Is Nothing Then
                    If [m].Object = oldName Then
                        [m].Object = newName
                    End If
                End If

                b = oi.Bounding
                If Not b Is Nothing Then
                    If b.Object = oldName Then
                        b.Object = newName
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Only mask references are cleared, set to an empty name; bounding references to the removed
    ''' object stay as they are.
    ''' </summary>
    Protected Sub RemoveReferences(ByVal name As String)
        Dim o() As GraphicsObject

        ' Update object masking

        o = GetAllObjects()
        If (Not o Is Nothing) Then
            For Each oi As GraphicsObject In o
                Dim [m] As GraphicsMask
                [m] = oi.Mask
                If Not [m] Is Nothing Then
                    If [m].Object = name Then
                        [m].Object = ""
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' The base removal runs first, then every animation aimed at the object is removed from each
    ''' storyboard, then masks pointing at it are cleared.
    ''' </summary>
    Protected Overrides Sub OnRemoved(ByVal o As GraphicsObject)
        MyBase.OnRemoved(o)
        RemoveTransitions(o)
        RemoveReferences(o.Name)
    End Sub

    ''' <summary>
    ''' Copies the old array into a list, appends, and swaps in a new array; each add costs time in
    ''' proportion to the storyboards already held.
    ''' </summary>
    Private Sub AddStoryboard(ByVal t As GraphicsStoryboard)
        Dim l As List(Of GraphicsStoryboard)

        l = New List(Of GraphicsStoryboard)

        If (Not m_Storyboards Is Nothing) Then
            l.AddRange(m_Storyboards)
        End If

        l.Add(t)
        m_Storyboards = l.ToArray
    End Sub

    ''' <summary>
    ''' Writes the storyboards after the base objects, leaving out those that could not play:
    ''' storyboards of type None, data storyboards whose field is not among the current data names,
    ''' and storyboards with no animations.
    ''' </summary>
    Public Overrides Sub ExportObjects(ByVal c As System.Xml.XmlNode)
        MyBase.ExportObjects(c)

        If (Not m_Storyboards Is Nothing) Then

            ' Get a list of all data fields

            Dim l As New List(Of String)
            Dim d As IGraphicsData

            d = GetData()
            If Not d Is Nothing Then
                ' Collected once up front so each storyboard's data name can be checked against
                ' the current data fields.
                l.AddRange(d.GetNames())
            End If

            ' Save storyboards

            For Each ss As GraphicsStoryboard In m_Storyboards

                ' Check storyboard type

                If ss.Type <> GraphicsEventType.None Then

                    ' Check that if this is a data storyboard the variable actually exists

                    If String.IsNullOrEmpty(ss.DataName) OrElse l.Contains(ss.DataName) Then

                        ' Export storyboard

                        If ss.Animations.Count > 0 Then
                            Dim e As XmlNode

                            e = ss.ToXML(c.OwnerDocument)
                            c.AppendChild(e)
                        End If

                    End If

                End If

            Next

        End If

    End Sub

    ''' <summary>
    ''' Takes each object's animations out of every storyboard but keeps the storyboards, even ones
    ''' left empty.
    ''' </summary>
    Friend Sub RemoveTransitions(ByVal o As GraphicsObject)
        For Each st As GraphicsStoryboard In m_Storyboards
            Dim a() As GraphicsAnimationBuilder

            a = st.GetAnimationBuildersForObject(o.Name)
            For Each ai As GraphicsAnimationBuilder In a
                st.Animations.Remove(ai)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Resets all timeline state as well as objects: pending timelines are finished and disposed,
    ''' storyboards are disposed and replaced by an empty array, and the continuous and current
    ''' timelines are disposed and set to Nothing.
    ''' </summary>
    Public Overrides Sub Clear()
        MyBase.Clear()
        Me.ClearPendingTimelines()
        If (Not m_Storyboards Is Nothing) Then
            For Each t As GraphicsStoryboard In m_Storyboards
                t.Dispose()
            Next
        End If
        ReDim m_Storyboards(-1)

        If Not m_ContinuousTimeline Is Nothing Then
            m_ContinuousTimeline.Dispose()
            m_ContinuousTimeline = Nothing
        End If

        If Not Me.m_Timeline Is Nothing Then
            m_Timeline.Dispose()
            m_Timeline = Nothing
        End If
    End Sub

    Public Sub BuildTimeline(ByVal e As GraphicsEventType, _
                             ByVal t As GraphicsTimeline, _
                             Optional ByVal dataName As String = "")
        Dim st As GraphicsStoryboard

        ' GetStoryboard creates an empty storyboard when none matches, so building a timeline for
        ' a new event also registers a storyboard for it.
        st = GetStoryboard(e, dataName)
        If Not st Is Nothing Then
            st.Build(t)
        End If
    End Sub

    ''' <summary>
    ''' Lists the events an editor can attach storyboards to: None, the two transitions, ten pages,
    ''' Continuous, the general data-change pair, then a data-change pair for each eligible data
    ''' field.
    ''' </summary>
    Public Function GetEventItems() As GraphicsEventItem()
        Dim l As List(Of GraphicsEventItem)

        l = New List(Of GraphicsEventItem)

        l.Add(New GraphicsEventItem(GraphicsEventType.None))

        l.Add(New GraphicsEventItem(GraphicsEventType.TransitionIn))
        l.Add(New GraphicsEventItem(GraphicsEventType.TransitionOut))
        For i As Integer = 0 To 9
            ' Adding i to Page1 yields Page1 through Page10, which relies on those enum values
            ' being consecutive.
            l.Add(New GraphicsEventItem(GraphicsEventType.Page1 + i))
        Next
        l.Add(New GraphicsEventItem(GraphicsEventType.Continuous))

        l.Add(New GraphicsEventItem(GraphicsEventType.DataChangeIn))
        l.Add(New GraphicsEventItem(GraphicsEventType.DataChangeOut))

        ' Add all the data fields to make this easier
        ' Do not include checkbox data they cause duplicate items

        If Not (m_Data Is Nothing) Then
            Dim a() As String

            a = m_Data.GetNames()
            For Each s As String In a
                Dim it As IGraphicsDataItem
                it = m_Data.GetItem(s)
                ' OR-ing a flag into Flags changes the value only when the flag is missing, so
                ' this keeps items that are neither OwnerDraw nor ReadOnly.
                If (it.Flags Or GraphicsDataItemFlags.OwnerDraw) <> it.Flags And _
                   (it.Flags Or GraphicsDataItemFlags.[ReadOnly]) <> it.Flags Then
                    l.Add(New GraphicsEventItem(GraphicsEventType.DataChangeIn, s))
                    l.Add(New GraphicsEventItem(GraphicsEventType.DataChangeOut, s))
                End If
            Next
        End If

        Return l.ToArray
    End Function

    ''' <summary>
    ''' Checks the fifteen listed event types, stopping at the first hit; only each event's general
    ''' storyboard with an empty data name is examined, so animations that exist only in
    ''' data-specific storyboards are not counted.
    ''' </summary>
    Public Function HasAnimations() As Boolean
        If HasAnimations(GraphicsEventType.Continuous) Then Return True
        If HasAnimations(GraphicsEventType.TransitionIn) Then Return True
        If HasAnimations(GraphicsEventType.TransitionOut) Then Return True
        If HasAnimations(GraphicsEventType.DataChangeIn) Then Return True
        If HasAnimations(GraphicsEventType.DataChangeOut) Then Return True
        If HasAnimations(GraphicsEventType.Page1) Then Return True
        If HasAnimations(GraphicsEventType.Page2) Then Return True
        If HasAnimations(GraphicsEventType.Page3) Then Return True
        If HasAnimations(GraphicsEventType.Page4) Then Return True
        If HasAnimations(GraphicsEventType.Page5) Then Return True
        If HasAnimations(GraphicsEventType.Page6) Then Return True
        If HasAnimations(GraphicsEventType.Page7) Then Return True
        If HasAnimations(GraphicsEventType.Page8) Then Return True
        If HasAnimations(GraphicsEventType.Page9) Then Return True
        If HasAnimations(GraphicsEventType.Page10) Then Return True
        Return False
    End Function

    Public Function HasAnimations(ByVal et As GraphicsEventType) As Boolean
        Dim sb As GraphicsStoryboard

        sb = GetStoryboardNoCreate(et)
        If Not sb Is Nothing AndAlso sb.HasAnimations Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Checks the general storyboard first, then the storyboard for each given data name; none of
    ''' these lookups create storyboards.
    ''' </summary>
    Public Function HasAnimations(ByVal et As GraphicsEventType, ByVal dataNames() As String) As Boolean
        If HasAnimations(et) Then
            Return True
        End If

        For Each dataName As String In dataNames
            Dim sb As GraphicsStoryboard

            sb = GetStoryboardNoCreate(et, dataName)
            If Not sb Is Nothing AndAlso sb.HasAnimations Then
                Return True
            End If
        Next

        Return False
    End Function

    Public Function AddLayer() As LayerObject
        Dim l As LayerObject

        ' Create new layer

        l = New LayerObject(Me)
        ' New layers span the whole composition, taking its current size and starting at the
        ' origin.
        l.Dimensions = New GraphicsVector(Me.m_Size.Width, Me.m_Size.Height)
        l.Location = GraphicsVector.Zero

        ' Add to start of list

        Add(l, False)

        ' Return new layer

        Return l
    End Function

    Public ReadOnly Property LayerCount As Integer
        Get

            ' Get number of layers

            Dim c As Integer

            c = 0
            ' Counts only the top-level objects that are layers.
            For Each p As GraphicsObject In m_Objects
                If TypeOf (p) Is LayerObject Then
                    c = c + 1
                End If
            Next
            Return c

        End Get
    End Property

    Public Sub RemoveLayer(ByVal l As LayerObject)
        Remove(l)
    End Sub

    Public Overrides Sub RenderObjects()
        ' The count is read without the lock as a quick test; the dequeue below locks and checks
        ' again, because another thread may have emptied the queue in between.
        If m_PendingTimelines.Count > 0 Then

            ' Check if we can run a new timeline

            If m_Timeline Is Nothing OrElse _
               m_Timeline.StoppedOrHolding Then

                ' Get current timeline

                Dim t As GraphicsTimeline

                t = Nothing

                SyncLock (m_PendingTimelines)
                    If m_PendingTimelines.Count > 0 Then
                        t = m_PendingTimelines.Dequeue
                    End If
                End SyncLock

                If Not t Is Nothing Then

                    ' Release any other running timelines

                    EndStoryboard(False)

                    ' Release old timeline

                    If Not m_Timeline Is Nothing Then
                        GraphicsLogging.WriteInfo("EndStoryboard: " + _
                                                  m_Timeline.EventType.ToString + "," + _
                                                  m_Timeline.State.ToString, "Render")
                        m_Timeline.Dispose()
                    End If

                    ' Assign new timeline

                    m_Timeline = t

                    ' Execute first timeline tick immediately

                    m_Timeline.Begin()
                    ' Ticking right after Begin applies the first frame on this same pass rather
                    ' than waiting for the next render.
                    m_Timeline.Tick()
                Else
                    ' Reached when the queue emptied between the unlocked check and the lock; with
                    ' nothing to start, the completion event is raised.
                    OnTimelinesCompleted()
                End If

            End If

        Else

            If Not m_Timeline Is Nothing Then
                ' With an empty queue, completion is signalled only when the current timeline
                ' reports a pending event.
                If (m_Timeline.CheckEventPending()) Then
                    OnTimelinesCompleted()
                End If
            End If

        End If

        ' Objects are drawn only after timeline changes, so a timeline started on this pass
        ' affects this frame.
        MyBase.RenderObjects()
    End Sub

    Public Function IsTimelinePending(ByVal e As GraphicsEventType) As Boolean
        ' True when the running timeline has this event type or any queued timeline does; a
        ' current timeline that is holding or stopped does not count.
        If TimelineType = e And TimelineState = GraphicsTimelineState.Running Then Return True

        SyncLock (m_PendingTimelines)
            For Each t As GraphicsTimeline In m_PendingTimelines
                If t.EventType = e Then
                    Return True
                End If
            Next
        End SyncLock

        Return False
    End Function

    Public Function BeginStoryboard(ByVal e As GraphicsEventItem) As GraphicsTimeline
        Return BeginStoryboard(e.EventType, e.DataName)
    End Function

    ''' <summary>
    ''' Continuous events replace the continuous timeline at once; every other event is queued
    ''' behind what is already pending and starts in RenderObjects.
    ''' </summary>
    Public Function BeginStoryboard(ByVal e As GraphicsEventType, _
                                    Optional ByVal dataName As String = "") _
                                             As GraphicsTimeline
        Dim t As GraphicsTimeline

        ' Create timeline

        t = New GraphicsTimeline(m_Clock, e)
        BuildTimeline(e, t, dataName)

        ' Queue or start timeline

        If GraphicsStoryboard.GetAnimationBuilderType(e) = GraphicsAnimationBuilderType.Continuous Then
            UpdateContinuousTimeline(t)
        Else
            QueueTimeline(t)
        End If

        ' The timeline is returned whether it was queued or started, so callers can watch its
        ' state.
        Return t

    End Function

    ''' <summary>
    ''' Builds one timeline from the event's general storyboard plus the storyboard of each
    ''' non-empty data field, so several fields animate together; this overload always queues, even
    ''' for Continuous.
    ''' </summary>
    Public Function BeginStoryboard(ByVal e As GraphicsEventType, _
                                    ByVal dataFields() As String) _
                                             As GraphicsTimeline
        Dim t As GraphicsTimeline

        ' Create timeline

        t = New GraphicsTimeline(m_Clock, e)
        BuildTimeline(e, t)
        For Each s As String In dataFields
            If Not String.IsNullOrEmpty(s) Then
                BuildTimeline(e, t, s)
            End If
        Next

        ' Queue or start timeline

        QueueTimeline(t)

        Return t
    End Function

    Protected Overrides Sub AddObject(ByVal o As GraphicsProperties)
        MyBase.AddObject(o)
        If TypeOf o Is GraphicsStoryboard Then
            ' Storyboards added as objects, as during import, are also entered in the storyboard
            ' list so lookups and export can find them.
            AddStoryboard(DirectCast(o, GraphicsStoryboard))
        End If
    End Sub

    Private Sub UpdateContinuousTimeline(ByVal t As GraphicsTimeline)

        ' Begun before replacing the old one, and set to restart on the clock rather than wait in
        ' the queue.
        t.RestartOnClock = True
        t.Begin()

        ' Release old timeline

        If Not m_ContinuousTimeline Is Nothing Then
            m_ContinuousTimeline.Dispose()
        End If

        ' Assign new timeline

        m_ContinuousTimeline = t

    End Sub

    Public Sub UpdateContinuousTimeline()
        BeginStoryboard(GraphicsEventType.Continuous)
    End Sub

    Private Sub QueueTimeline(ByVal t As GraphicsTimeline)

        ' Locks the queue so the clear and enqueue happen as one step with respect to rendering
        ' and EndStoryboard.
        SyncLock (Me.m_PendingTimelines)

            ' If clock isn't running already then force clear pending timelines

            If Not m_Clock.Running Then
                ' While the clock is stopped, waiting timelines are finished and dropped, so only
                ' the newest request is kept.
                ClearPendingTimelines()
            End If

            ' Queue new event

            m_PendingTimelines.Enqueue(t)
        End SyncLock

    End Sub

    Public Overrides Function GetClock() As GraphicsClock
        Return m_Clock
    End Function

    ''' <summary>
    ''' Takes no lock itself; QueueTimeline and EndStoryboard call it while holding the queue lock.
    ''' Each timeline is finished before disposal.
    ''' </summary>
    Private Sub ClearPendingTimelines()
        For Each t As GraphicsTimeline In m_PendingTimelines
            t.Finish()
            t.Dispose()
        Next
        m_PendingTimelines.Clear()
    End Sub

    ''' <summary>
    ''' Finishes the current timeline and, by default, drops the queue; RenderObjects passes False
    ''' so queued timelines survive a handover.
    ''' </summary>
    Public Sub EndStoryboard(Optional ByVal clearPending As Boolean = True)

        ' Cancel current timeline

        SyncLock (m_PendingTimelines)
            If (clearPending) Then
                ClearPendingTimelines()
            End If
            If Not m_Timeline Is Nothing Then
                m_Timeline.Finish()
            End If
        End SyncLock

    End Sub

    Public ReadOnly Property TimelineState() As GraphicsTimelineState
        Get
            Dim t As GraphicsTimeline

            ' Get current timeline state

            t = m_Timeline
            If Not t Is Nothing Then
                Return t.State
            End If

            Return GraphicsTimelineState.Stopped
        End Get
    End Property

    Public ReadOnly Property TimelineType() As GraphicsEventType
        Get
            Dim t As GraphicsTimeline

            ' Get current timeline type

            t = m_Timeline
            If Not t Is Nothing Then
                Return t.EventType
            End If

            ' With no current timeline this reports None, matching the Stopped state above.
            Return GraphicsEventType.None
        End Get
    End Property

    Public ReadOnly Property QueuedTimelines() As Integer
        Get
            ' Read without the lock, so the count can already be out of date by the time the
            ' caller uses it.
            Return m_PendingTimelines.Count
        End Get
    End Property

    Public ReadOnly Property Timeline() As GraphicsTimeline
        Get
            Return m_Timeline
        End Get
    End Property

    ' Save/Load

    Public Function ToDocument() As GraphicsDocumentXML
        Dim d As XmlDocument
        Dim e As XmlNode

        d = New XmlDocument
        ' Serializes the whole composition into a new XmlDocument as its root element.
        e = ToXML(d)
        d.AppendChild(e)

        Return New GraphicsDocumentXML(d)
    End Function

    Public Function ToZip(ByVal generalize As Boolean) As GraphicsDocumentZip
        Dim d As XmlDocument
        Dim e As XmlNode

        d = New XmlDocument
        e = ToXML(d)
        d.AppendChild(e)

        Return New GraphicsDocumentZip(d, m_Device.BitmapCache, generalize)
    End Function

    Public Sub LoadDocument(ByVal x As GraphicsDocumentXML)
        Dim e As XmlNode

        ' Paired with EndObjectsUpdating in the Finally block, so the interface leaves updating
        ' mode even if loading throws.
        m_Device.GetUserInterface.BeginObjectsUpdating()

        Try
            ' End all current scripts

            EndStoryboard()
            ' Storyboards are ended before Clear so no timeline keeps playing over objects that
            ' are about to be disposed.
            Clear()

            e = x.CompositionElement

            FromXML(e)
            ImportObjects(e)
            ' Run last, once all objects and storyboards have been imported, so each storyboard
            ' can check its animations against the loaded objects.
            ClearUnusedAnimations()

        Finally
            m_Device.GetUserInterface.EndObjectsUpdating()
        End Try
    End Sub

    ''' <summary>
    ''' Same reset as the start of LoadDocument, with nothing loaded afterwards.
    ''' </summary>
    Public Sub CreateNew()
        EndStoryboard()
        Clear()
    End Sub

    Public Sub ClearUnusedAnimations()
        If Not m_Storyboards Is Nothing Then
            For Each t As GraphicsStoryboard In m_Storyboards
                t.ClearUnusedAnimations()
            Next
        End If
    End Sub

End Class

<GraphicsXMLAttribute("CompositionBase", True)> _
Public Class GraphicsCompositionBase
    Inherits GraphicsProperties

    ' The composition data contains the backend state of the project
    ' It is an abstract base class which may be implemented in many ways
    ' Here it is directly implemented as part of the backend

    Protected m_Device As GraphicsDevice
    ''' <summary>
    ''' Cached copy of the Width and Height properties, rebuilt in OnPropertyChanged; it is not
    ''' assigned anywhere else.
    ''' </summary>
    Protected m_Size As GraphicsSize
    ''' <summary>
    ''' Width divided by Height, updated together with m_Size.
    ''' </summary>
    Protected m_AspectRatio As Single
    Protected m_Context As GraphicsContext

    ' Properties that I have no particular home for yet

    Public Const WIDTH_PROPERTY As String = "Width"
    Public Const HEIGHT_PROPERTY As String = "Height"

    Event Resized(ByVal sender As Object, ByVal e As EventArgs)

    ''' <summary>
    ''' A composition answers for its own properties, so property lookups stop here.
    ''' </summary>
    Protected Overrides Function GetCompositionForProperty(ByVal p As GraphicsProperty) As GraphicsCompositionBase
        Return Me
    End Function

    Protected m_Parent As GraphicsCompositionBase

    Public ReadOnly Property Parent() As GraphicsCompositionBase
        Get
            Return m_Parent
        End Get
    End Property

    ''' <summary>
    ''' Follows parent links until it reaches a composition without one.
    ''' </summary>
    Public Function GetRootComposition() As GraphicsCompositionBase
        If Not m_Parent Is Nothing Then
            Return m_Parent.GetRootComposition
        Else
            Return Me
        End If
    End Function

    ''' <summary>
    ''' Asks the parent chain; a root composition at this level has no owner and returns Nothing.
    ''' </summary>
    Public Overridable Function GetOwner() As GraphicsObject
        If Not m_Parent Is Nothing Then
            Return m_Parent.GetOwner
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Delegates up the parent chain and yields Nothing at the root unless a subclass overrides it,
    ''' as GraphicsComposition does with its own clock.
    ''' </summary>
    Public Overridable Function GetClock() As GraphicsClock
        If Not m_Parent Is Nothing Then
            Return m_Parent.GetClock
        Else
            Return Nothing
        End If
    End Function

    Public Sub New(ByVal dev As GraphicsDevice)
        m_Device = dev
        m_Context = dev.GetContext

        ' Both properties start at 0; callers such as the GraphicsComposition constructor set the
        ' real size.
        AddProperty(WIDTH_PROPERTY, 0)
        AddProperty(HEIGHT_PROPERTY, 0)
    End Sub

    ReadOnly Property Device() As GraphicsDevice
        Get
            Return m_Device
        End Get
    End Property

    Public ReadOnly Property Size() As GraphicsSize
        Get
            Return m_Size
        End Get
    End Property

    ' Dimensions

    Public ReadOnly Property Width() As Integer
        Get
            Return CInt(GetProperty(WIDTH_PROPERTY).Value)
        End Get
    End Property

    Public ReadOnly Property Height() As Integer
        Get
            Return CInt(GetProperty(HEIGHT_PROPERTY).Value)
        End Get
    End Property

    Public ReadOnly Property AspectRatio() As Single
        Get
            Return m_AspectRatio
        End Get
    End Property

    ''' <summary>
    ''' Changes size only through the two properties, so the cached size, aspect ratio and Resized
    ''' event all come from OnPropertyChanged.
    ''' </summary>
    Public Overridable Sub Resize(ByVal sz As GraphicsSize)
        GetProperty(WIDTH_PROPERTY).Value = sz.Width
        GetProperty(HEIGHT_PROPERTY).Value = sz.Height
    End Sub

    Protected Overridable Sub OnResize()
        RaiseEvent Resized(Me, EventArgs.Empty)
    End Sub

    Protected Overrides Sub OnPropertyChanged(ByVal e As GraphicsPropertyEventArgs)
        Dim p As GraphicsProperty = e.Property
        MyBase.OnPropertyChanged(e)
        ' Width and height change one at a time, so a resize raises Resized twice; from 1920x1080
        ' to 1280x720, handlers first see 1280x1080 (ratio 1.185), then 1280x720 (ratio 1.778).
        If p.Name = WIDTH_PROPERTY Or p.Name = HEIGHT_PROPERTY Then
            m_Size = New GraphicsSize(Width, Height)
            ' VB's / on integers divides in floating point, so a height of 0 gives infinity or NaN
            ' here instead of throwing.
            m_AspectRatio = Width / Height
            OnResize()
        End If
    End Sub

End Class
