''' <summary>
''' Presents the data of objects inside the composition's layer objects as one data source and runs
''' one batched update across all of them. BeginUpdate captures the sources and opens an update on
''' each one. EndUpdate only queues this object as a task, and Process later steps through a state
''' machine: it waits for the sources, plays the data-change-in and data-change-out storyboards, and
''' then ends the update on every source. The snapshot in m_PendingUpdate exists from BeginUpdate
''' until the Completed state clears it, so Process does nothing unless BeginUpdate came first.
''' </summary>
Public Class GraphicsDataComposition
    Implements IGraphicsData, IGraphicsTask

    Private m_Composition As GraphicsComposition

    ''' <summary>
    ''' Process only tests states by name, and it sends any value not listed here to Completed.
    ''' </summary>
    Private Enum PendingUpdateState
        Begin
        InTransition
        InTransitionWait = 5
        OutTransition = 10
        OutTransitionWait = 15
        Completed = 20
    End Enum

    ''' <summary>
    ''' One update in flight: the sources captured at BeginUpdate, the field names that changed, and
    ''' the timelines started for the in and out transitions.
    ''' </summary>
    Private Class PendingUpdate
        Public State As PendingUpdateState
        Public Data() As IGraphicsData
        Public Fields() As String = New String() {}
        Public InTimeline As GraphicsTimeline
        Public OutTimeline As GraphicsTimeline
    End Class
    Private m_PendingUpdate As PendingUpdate

    Public Sub New(c As GraphicsComposition)
        m_Composition = c
    End Sub
    Public ReadOnly Property Name() As String Implements IGraphicsData.Name
        Get
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Data is gathered only from objects directly inside each LayerObject, so top-level non-layer
    ''' objects and deeper nesting are skipped. The list is reversed, so with layers A then B the
    ''' sources of B come first.
    ''' </summary>
    Private Function GetAllData() As IGraphicsData()
        Dim l As New List(Of IGraphicsData)

        For Each o In m_Composition.Objects
            If TypeOf o Is LayerObject Then
                Dim lo As LayerObject = DirectCast(o, LayerObject)
                For Each oInt In lo.Composition.Objects
                    Dim data As IGraphicsData = oInt.GetData
                    If data IsNot Nothing Then
                        l.Add(data)
                    End If
                Next
            End If
        Next

        l.Reverse()
        Return l.ToArray
    End Function
    Public Sub BeginUpdate() Implements IGraphicsData.BeginUpdate
        ' A second BeginUpdate while an update is pending is ignored. Each source therefore gets
        ' one BeginUpdate per pending update, and the snapshot stays fixed until the update
        ' completes.
        If m_PendingUpdate Is Nothing Then
            Dim p As New PendingUpdate
            p.Data = GetAllData()

            For Each d In p.Data
                d.BeginUpdate()
            Next
            m_PendingUpdate = p
        End If
    End Sub
    Public Sub EndUpdate() Implements IGraphicsData.EndUpdate
        ' Nothing is ended here; the work happens when the composition runs this task through
        ' Process.
        m_Composition.AddTask(Me)
    End Sub
    Public ReadOnly Property Waiting As Boolean Implements IGraphicsData.Waiting
        Get
            ' The composition never reports waiting or changes itself; Process reads those from
            ' the individual sources.
            Return False
        End Get
    End Property

    Public ReadOnly Property HasChanges As Boolean Implements IGraphicsData.HasChanges
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property EventsEnabled As Boolean Implements IGraphicsData.EventsEnabled
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Runs as many state steps as it can in one call. It returns whenever it must wait, and it
    ''' re-adds itself as a task so the next call resumes from p.State.
    ''' </summary>
    Public Sub Process() Implements IGraphicsTask.Process
        If m_PendingUpdate IsNot Nothing Then
            Dim p As PendingUpdate = m_PendingUpdate
            For Each d In p.Data
                ' On every pass, sources with events disabled are ended at once instead of waiting
                ' for the transitions.
                If Not d.EventsEnabled Then d.EndUpdate()
            Next

            While True
                Select Case p.State
                    Case PendingUpdateState.Begin
                        Dim waiting As Boolean = False
                        Dim changed As Boolean = False
                        Dim fields As New List(Of String)
                        ' The loop stops at the first waiting source, so fields from later sources
                        ' are not gathered on this pass. The Begin state is then retried on the
                        ' next task run.
                        For Each d In p.Data
                            If d.Waiting Then
                                waiting = True
                                Exit For
                            End If
                            If d.HasChanges Then
                                changed = True
                                fields.AddRange(d.GetNames)
                            End If
                        Next
                        p.Fields = fields.ToArray

                        If Not waiting Then
                            ' With no source waiting and none changed, all animation is skipped
                            ' and the update completes directly.
                            If Not changed Then
                                p.State = PendingUpdateState.Completed
                                Continue While
                            End If
                            p.State = PendingUpdateState.InTransition
                            Continue While
                        End If

                        m_Composition.AddTask(Me)
                        Return

                    Case PendingUpdateState.InTransition
                        ' When the clock is not running there is nothing to animate, so the update
                        ' moves on without storyboards.
                        If m_Composition.GetClock.Running Then
                            ' While a timeline is already running, a data-change-in timeline is
                            ' left to finish by retrying later, and a running timeline of any
                            ' other type skips the in transition.
                            If m_Composition.TimelineState = GraphicsTimelineState.Running Then
                                'do nothing, we are already executing, so wait
                                If m_Composition.TimelineType = GraphicsEventType.DataChangeIn Then
                                    m_Composition.AddTask(Me)
                                    Return
                                Else
                                    'go straight to out
                                    p.State = PendingUpdateState.OutTransition
                                    Continue While
                                End If
                            End If

                            If m_Composition.HasAnimations(GraphicsEventType.DataChangeIn, p.Fields) Then
                                p.InTimeline = m_Composition.BeginStoryboard(GraphicsEventType.DataChangeIn, p.Fields)
                                p.State = PendingUpdateState.InTransitionWait
                            Else
                                p.State = PendingUpdateState.OutTransition
                            End If

                            ' The out storyboard starts together with the in storyboard, not after
                            ' it, and OutTransitionWait only waits for it to stop or hold.
                            If m_Composition.HasAnimations(GraphicsEventType.DataChangeOut, p.Fields) Then
                                p.OutTimeline = m_Composition.BeginStoryboard(GraphicsEventType.DataChangeOut, p.Fields)
                            End If
                        Else
                            p.State = PendingUpdateState.OutTransition
                        End If

                    Case PendingUpdateState.InTransitionWait
                        ' InTimeline is assigned just before this state is entered, so it is set
                        ' here.
                        If Not p.InTimeline.StoppedOrHolding Then
                            m_Composition.AddTask(Me)
                            Return
                        End If
                        p.State = PendingUpdateState.OutTransition

                    Case PendingUpdateState.OutTransition
                        If p.OutTimeline IsNot Nothing Then
                            p.State = PendingUpdateState.OutTransitionWait
                        Else
                            p.State = PendingUpdateState.Completed
                        End If

                    Case PendingUpdateState.OutTransitionWait
                        ' On each pass that finds the out timeline still playing, every source is
                        ' ended and the task is requeued. Once the timeline stops or holds,
                        ' Completed ends the sources once more.
                        If Not p.OutTimeline.StoppedOrHolding Then
                            'do the actual end that changes state
                            For Each d In p.Data
                                d.EndUpdate()
                            Next
                            m_Composition.AddTask(Me)
                            Return
                        End If
                        p.State = PendingUpdateState.Completed

                    Case PendingUpdateState.Completed
                        For Each d In p.Data
                            d.EndUpdate()
                        Next
                        ' Clearing the snapshot lets the next BeginUpdate start a fresh update.
                        m_PendingUpdate = Nothing
                        Return

                    Case Else
                        p.State = PendingUpdateState.Completed
                End Select
            End While
        End If
    End Sub

    ''' <summary>
    ''' Searches in GetAllData order and returns the item from the first source that exposes the
    ''' name. If layers A and B both expose "x", B's item wins. The source list is rebuilt on every
    ''' call rather than taken from the pending snapshot.
    ''' </summary>
    Public Function GetItem(name As String) As IGraphicsDataItem Implements IGraphicsData.GetItem
        For Each d In GetAllData()
            Dim l() As String = d.GetNames
            For Each s In l
                If s = name Then Return d.GetItem(s)
            Next
        Next
        Return Nothing
    End Function

    Public Function GetNames() As String() Implements IGraphicsData.GetNames
        Dim l As New List(Of String)
        ' Duplicate names from different sources are kept as they are.
        For Each d In GetAllData()
            l.AddRange(d.GetNames)
        Next
        Return l.ToArray
    End Function
End Class
