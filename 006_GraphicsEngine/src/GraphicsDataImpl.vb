''' <summary>
''' Stores named data items for one graphics object and turns changes to their values into batched
''' updates. A changed item reaches OnItemChanged, which raises ItemChanged and, unless a handler
''' marks the change Handled, records the item as pending. BeginUpdate and EndUpdate keep a nesting
''' count. When the outermost EndUpdate runs, the pending items become one batch in a queue, and the
''' owning object is added as a task on its root composition, which can drain the batches through
''' GetNextPendingItems.
''' </summary>
Public Class GraphicsDataEventArgs
    Inherits EventArgs

    Public Item As IGraphicsDataItem
    ''' <summary>
    ''' Setting this in an ItemChanged handler keeps the item out of the pending list.
    ''' </summary>
    Public Handled As Boolean
End Class
Public Class GraphicsDataImpl
    Implements IGraphicsData

    Public Event ItemChanged(sender As Object, e As GraphicsDataEventArgs)
    Private m_Name As String
    Protected m_Object As GraphicsObject
    Private m_DataItems As New List(Of IGraphicsDataItem)

    'items which are pending, ie have changed
    Private m_PendingItems As New List(Of IGraphicsDataItem)

    'batches of updates
    Private m_PendingQueue As New Queue(Of IGraphicsDataItem())

    'if in the process of updating
    Private m_Updating As Integer = 0

    'if we need to wait for stuff
    Protected m_Waiting As Boolean = False

    Public Sub New(szName As String)
        m_Name = szName
    End Sub
    Public Sub New(o As GraphicsObject)
        m_Object = o
    End Sub

    ''' <summary>
    ''' Items keep their own copy of the flags, so changes to the object's DataFlags reach them only
    ''' through this call or through Add.
    ''' </summary>
    Public Sub SetFlags()
        SyncLock m_DataItems
            For Each itm In m_DataItems
                DirectCast(itm, GraphicsDataItemImpl).SetFlags(m_Object.DataFlags)
            Next
        End SyncLock
    End Sub
    Public Sub SetWaiting(w As Boolean)
        m_Waiting = w
    End Sub
    Public ReadOnly Property Waiting As Boolean Implements IGraphicsData.Waiting
        Get
            Return m_Waiting
        End Get
    End Property

    Public Overridable Function IsPending() As Boolean
        ' Queued batches are not reported while an update is open.
        If m_Updating = 0 AndAlso m_PendingQueue.Count > 0 Then Return True
        Return False
    End Function
    Public ReadOnly Property [Object]() As GraphicsObject
        Get
            Return m_Object
        End Get
    End Property

    Friend Overridable Sub OnItemChanged(itm As IGraphicsDataItem)
        Dim e As New GraphicsDataEventArgs
        e.Item = itm
        ' Handlers run synchronously before the item is recorded, so a handler that sets Handled
        ' keeps the item out of the next batch.
        RaiseEvent ItemChanged(Me, e)
        If Not e.Handled Then
            AddPendingItem(itm)
        End If
    End Sub

    Public Sub AddPendingItem(itm As IGraphicsDataItem)
        SyncLock m_PendingItems
            ' An item that changes several times between updates appears only once in its batch.
            If Not m_PendingItems.Contains(itm) Then
                m_PendingItems.Add(itm)
            End If
        End SyncLock
    End Sub

    Public ReadOnly Property Name As String Implements IGraphicsData.Name
        Get
            ' Item names are built from this value, so with an owning object they follow the
            ' object's name.
            If m_Object IsNot Nothing Then Return m_Object.Name
            Return m_Name
        End Get
    End Property

    Public Sub Clear()
        SyncLock m_DataItems
            m_DataItems.Clear()
        End SyncLock
    End Sub

    Public Function GetItems() As IGraphicsDataItem()
        SyncLock m_DataItems
            Return m_DataItems.ToArray
        End SyncLock
    End Function

    Public Function GetNextPendingItems() As IGraphicsDataItem()
        SyncLock m_PendingQueue
            If m_PendingQueue.Count > 0 Then
                ' Returns one batch per call, oldest first, or Nothing when the queue is empty.
                Return m_PendingQueue.Dequeue
            End If
        End SyncLock
        Return Nothing
    End Function

    Public Function GetItem(name As String) As IGraphicsDataItem Implements IGraphicsData.GetItem
        SyncLock m_DataItems
            For Each d In m_DataItems
                If d.Name = name Then Return d
            Next
        End SyncLock
        Return Nothing
    End Function

    Public Sub UpdateValue(szName As String, value As String)
        ' Item names are stored qualified, so the short name is prefixed first: with Name "Title",
        ' a call with "Text" looks for "Title.Text". Only the first match is set, an unknown name
        ' is ignored, and SetInitialValue raises no change.
        If Not String.IsNullOrEmpty(Name) Then szName = Name & "." & szName
        SyncLock m_DataItems
            For Each d In m_DataItems
                If d.Name = szName Then
                    d.SetInitialValue(value)
                    Return
                End If
            Next
        End SyncLock
    End Sub

    Public Function Add(name As String, t As GraphicsDataType, f As IGraphicsFont, obj As IGraphicsObject, fll As IGraphicsFill, v As String) As IGraphicsDataItem
        Dim di As New GraphicsDataItemImpl(Me, name, t, v)

        ' Interfaces are attached in font, object, fill order, which is also the order
        ' GetInterface searches.
        If f IsNot Nothing Then di.AddInterface(f)
        If obj IsNot Nothing Then di.AddInterface(obj)
        If fll IsNot Nothing Then di.AddInterface(fll)
        di.SetFlags(m_Object.DataFlags)

        Add(di)
        Return di
    End Function
    Private Sub Add(itm As IGraphicsDataItem)
        SyncLock m_DataItems
            m_DataItems.Add(itm)
        End SyncLock
    End Sub

    Private Sub BeginUpdate() Implements IGraphicsData.BeginUpdate
        m_Updating += 1
    End Sub

    Protected Overridable Sub EndUpdate()
        m_Updating -= 1
        ' The count is clamped at zero, so extra EndUpdate calls cannot push it negative and hold
        ' back a later batch.
        If m_Updating <= 0 Then
            m_Updating = 0
            'move items to the queue
            SyncLock m_PendingItems
                If m_PendingItems.Count > 0 Then
                    ' The list is copied and cleared under its lock, so changes that arrive
                    ' afterwards start the next batch.
                    Dim l() As IGraphicsDataItem = m_PendingItems.ToArray
                    m_PendingItems.Clear()

                    SyncLock m_PendingQueue
                        m_PendingQueue.Enqueue(l)
                    End SyncLock
                End If
            End SyncLock

            ' Tasks are also raised when earlier batches are still queued, not only when this call
            ' added one.
            If m_PendingQueue.Count > 0 Then
                RaiseTasks()
            End If
        End If
    End Sub

    Private Sub CompleteUpdate() Implements IGraphicsData.EndUpdate
        ' The interface method routes through the overridable EndUpdate so subclasses can extend
        ' it.
        EndUpdate()
    End Sub

    Public ReadOnly Property HasChanges As Boolean Implements IGraphicsData.HasChanges
        Get
            SyncLock m_PendingItems
                For Each p In m_PendingItems
                    ' True when an item's flags lack IgnoreChange; items carrying that flag stay
                    ' pending but do not count as changes.
                    If p.Flags <> (p.Flags Or GraphicsDataFlags.IgnoreChange) Then
                        Return True
                    End If
                Next
            End SyncLock
            Return False
        End Get
    End Property

    Public ReadOnly Property EventsEnabled As Boolean Implements IGraphicsData.EventsEnabled
        Get
            ' Events are off only when the owning object's flags include IgnoreInterpolateEvents;
            ' data with no owning object always reports them as on.
            If m_Object IsNot Nothing AndAlso m_Object.DataFlags = (m_Object.DataFlags Or GraphicsDataFlags.IgnoreInterpolateEvents) Then
                Return False
            End If
            Return True
        End Get
    End Property

    Public Function IsUpdating() As Boolean
        If m_Updating > 0 Then Return True
        Return False
    End Function

    Protected Sub RaiseTasks()
        If m_Object IsNot Nothing Then
            Dim rc As GraphicsCompositionRenderBase
            ' The owning object is queued on the root composition rather than the immediate owner;
            ' with no object, nothing is scheduled.
            rc = m_Object.OwnerComposition.GetRootComposition
            If rc IsNot Nothing Then rc.AddTask(m_Object)
        End If
    End Sub

    ''' <summary>
    ''' Returns the qualified item names in insertion order.
    ''' </summary>
    Private Function GetNames() As String() Implements IGraphicsData.GetNames
        Dim l As New List(Of String)
        SyncLock m_DataItems
            For Each itm In m_DataItems
                l.Add(itm.Name)
            Next
        End SyncLock
        Return l.ToArray
    End Function
End Class
