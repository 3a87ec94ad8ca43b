' Holds the ordered object list of one composition and drives both drawing passes over it. The
' array order is the z-order: RenderObjects and ComposeObjects walk it front to back, so later
' objects draw on top, and HitTest walks it in reverse. Each change builds a new array under
' m_SyncRoot and swaps it in, so readers that take a copy of m_Objects never see a half-edited
' list. Name lookups and uniqueness checks start at the root composition and go down through every
' LayerObject. m_Invalidated moves from Render to Composition in RenderObjects, and from
' Composition to None in EndCompose.
Imports System.Text
Imports System.Linq
Imports System.Xml

Public Class GraphicsCompositionRenderBase
   Inherits GraphicsCompositionBase
   ''' <summary>
   ''' Z-ordered children: index 0 is drawn first (bottom) and the last index is drawn on top. This
   ''' array is never changed in place; it is replaced as a whole under m_SyncRoot.
   ''' </summary>
   Protected m_Objects() As GraphicsObject = New GraphicsObject() {}
   Public Delegate Sub ObjectPropertyChangedEventHandler(ByVal sender As Object, ByVal e As GraphicsObjectEventArgs)
   Public Event ObjectPropertyChanged As ObjectPropertyChangedEventHandler
   ''' <summary>
   ''' Starts as Render so the first RenderObjects call renders every object.
   ''' </summary>
   Protected m_Invalidated As InvalidatedType = InvalidatedType.Render
   Private m_Editor As GraphicsEditor
   ''' <summary>
   ''' Guards m_Objects changes and the render and compose loops. m_PendingTasksLock guards only the
   ''' task queue, so queuing a task does not wait for a running render.
   ''' </summary>
   Private m_SyncRoot As New Object
   Private m_PendingTasksLock As New Object
   Private m_PendingTasks As New Queue(Of IGraphicsTask)
   Protected m_Data As GraphicsDataComposition

   ''' <summary>
   ''' Scales each object's edit bounds, its radius (RadiusObjectBase) and its font size
   ''' (TextObjectBase) by ratio, and recurses into layer compositions. Example with ratio 0.5:
   ''' bounds (100,40,200,80,10) become (50,20,100,40,5).
   ''' </summary>
   Protected Sub ResizeObjects(ByVal ratio As Single)
      Dim oo() As GraphicsObject = m_Objects

      If Not oo Is Nothing Then
         For Each o In oo
            ' Locked is cleared for the resize and restored afterwards, so a locked object keeps
            ' its flag but is still scaled.
            Dim bLocked As Boolean = o.Locked
            o.Locked = False

            Dim b As GraphicsCubeF = o.GetEditBounds

            b.X *= ratio
            b.Y *= ratio
            b.Width *= ratio
            b.Height *= ratio
            b.Depth *= ratio

            o.SetEditBounds(b)

            If TypeOf o Is RadiusObjectBase Then
               Dim rr As RadiusObjectBase = o
               Dim r As GraphicsVector2 = rr.Radius
               r.X *= ratio
               r.Y *= ratio
               rr.Radius = r
            End If

            If TypeOf o Is TextObjectBase Then
               Dim rr As TextObjectBase = o
               rr.FontSize *= ratio
            End If


            If TypeOf o Is LayerObject Then
               Dim c As LayerObject = o
               c.Composition.ResizeObjects(ratio)
            End If

            o.Locked = bLocked
         Next
      End If
   End Sub

   ''' <summary>
   ''' Shared by every composition. When True, CheckUniqueName accepts any name and no renaming
   ''' happens.
   ''' </summary>
   Private Shared m_AllowDuplicateNames As Boolean = False

   Public Shared Property AllowDuplicateNames() As Boolean
      Get
         Return m_AllowDuplicateNames
      End Get
      Set(ByVal value As Boolean)
         m_AllowDuplicateNames = value
      End Set
   End Property

   Private Const ALPHATYPE As GraphicsAlphaType = GraphicsAlphaType.Premultiplied

   Private Shared m_HideEditor As Boolean = False

   Public Shared Property HideEditor() As Boolean
      Get
         Return m_HideEditor
      End Get
      Set(ByVal value As Boolean)
         m_HideEditor = value
      End Set
   End Property

   Public Sub Invalidate()
      m_Invalidated = InvalidatedType.Render
   End Sub

   ''' <summary>
   ''' Adds a task that the next RenderObjects call runs. Null values and a task already queued are
   ''' ignored.
   ''' </summary>
   Public Sub AddTask(ByVal o As IGraphicsTask)
      If Not o Is Nothing Then
         SyncLock m_PendingTasksLock
            If Not m_PendingTasks.Contains(o) Then m_PendingTasks.Enqueue(o)
         End SyncLock
      End If
   End Sub

   Public ReadOnly Property Invalidated() As InvalidatedType
      Get
         Return m_Invalidated
      End Get
   End Property

   Public ReadOnly Property Editor() As GraphicsEditor
      Get
         Return m_Editor
      End Get
   End Property

   Public Sub New(ByVal d As GraphicsDevice)
      MyBase.New(d)
      m_Editor = New GraphicsEditor(Me)
   End Sub

   ''' <summary>
   ''' m_Parent is set only when c is a render composition, because OnRemoved casts m_Parent to
   ''' GraphicsCompositionRenderBase to pass removals upward.
   ''' </summary>
   Public Sub New(ByVal c As GraphicsCompositionBase)
      Me.New(c.Device)
      If TypeOf c Is GraphicsCompositionRenderBase Then
         m_Parent = c
      End If
   End Sub

   Public ReadOnly Property Objects() As GraphicsObject()
      Get
         Return m_Objects
      End Get
   End Property

   ''' <summary>
   ''' Removes objects from last to first with disposal and no per-object UI event, then clears the
   ''' editor.
   ''' </summary>
   Public Overridable Sub Clear()
      Dim oo() As GraphicsObject = m_Objects
      If Not oo Is Nothing Then
         For i As Integer = oo.Length - 1 To 0 Step -1
            Remove(oo(i), False, True)
         Next
      End If

      If Not m_Editor Is Nothing Then m_Editor.Clear()
   End Sub

   ''' <summary>
   ''' Searches from the root composition, so the result covers the whole tree and not just this
   ''' composition. A null or empty name matches every object.
   ''' </summary>
   Private Function FindAllObjects(ByVal szName As String) As GraphicsObject()
      Dim oo As New List(Of GraphicsObject)
      Dim c As GraphicsCompositionBase = GetRootComposition()
      If TypeOf c Is GraphicsCompositionRenderBase Then
         Dim cc As GraphicsCompositionRenderBase = c
         oo.AddRange(cc.FindChildren(szName))
      End If

      Return oo.ToArray
   End Function

   Public Function GetAllObjects() As GraphicsObject()
      Return FindAllObjects(Nothing)
   End Function

   ''' <summary>
   ''' Depth-first: each object comes before the children of its layer, so the order is what
   ''' FindObject relies on to pick its result.
   ''' </summary>
   Private Function FindChildren(ByVal szName As String) As GraphicsObject()
      Dim oo As New List(Of GraphicsObject)

      For Each o In m_Objects
         If String.IsNullOrEmpty(szName) OrElse o.Name = szName Then
            oo.Add(o)
         End If

         If TypeOf o Is LayerObject Then
            Dim l As LayerObject = o
            oo.AddRange(l.Composition.FindChildren(szName))
         End If
      Next

      Return oo.ToArray
   End Function

   ''' <summary>
   ''' Returns the first match in root-first depth order, or Nothing.
   ''' </summary>
   Public Function FindObject(ByVal szName As String) As GraphicsObject
      Dim oo() As GraphicsObject = FindAllObjects(szName)
      If Not oo Is Nothing AndAlso oo.Length > 0 Then
         Return oo(0)
      Else
         Return Nothing
      End If
   End Function

   ''' <summary>
   ''' Returns the array position, which is the z-index. An object not found also gives 0, the same
   ''' as the bottom object.
   ''' </summary>
   Public Function GetObjectZIndex(ByVal o As GraphicsObject) As Integer
      For i As Integer = 0 To m_Objects.Length - 1
         If m_Objects(i) Is o Then
            Return i
         End If
      Next
      Return 0
   End Function

   ''' <summary>
   ''' The comparison ignores case and covers the whole tree from the root. excludeObject lets an
   ''' object keep its own current name.
   ''' </summary>
   Public Function CheckUniqueName(ByVal name As String, Optional ByVal excludeObject As GraphicsObject = Nothing) As Boolean
      If m_AllowDuplicateNames Then
         Return True
      Else
         Dim oo() As GraphicsObject = FindAllObjects(Nothing)

         If Not oo Is Nothing Then
            For Each o In oo
               If Not o Is excludeObject AndAlso o.Name.ToLower = name.ToLower Then Return False
            Next
         End If

         Return True
      End If
   End Function

   ''' <summary>
   ''' Returns one more than the largest number that follows baseName in any name, ignoring case, or
   ''' 1 if there is none. Example: with base "layer" and names "Layer1", "Layer5" and "LayerX", the
   ''' result is 6; "LayerX" is skipped because "X" does not parse.
   ''' </summary>
   Private Function GetNextNumber(ByVal baseName As String) As Integer
      Dim nNext As Integer = 1

      If Not baseName Is Nothing Then
         baseName = baseName.ToLower
         Dim oo() As GraphicsObject = FindAllObjects(Nothing)

         If Not oo Is Nothing Then
            For Each o In oo
               Dim szName As String = o.Name
               If Not String.IsNullOrEmpty(szName) AndAlso szName.ToLower.StartsWith(baseName) Then

                  szName = szName.Substring(baseName.Length)
                  If Not String.IsNullOrEmpty(szName) Then
                     Dim nValue As Integer = 0
                     If Integer.TryParse(szName, nValue) Then
                        If nValue >= nNext Then nNext = nValue + 1
                     End If
                  End If
               End If
            Next
         End If
      End If

      Return nNext
   End Function

   ''' <summary>
   ''' Takes the trailing digits off baseName to get the stem, for example "Layer12" gives "Layer".
   ''' It then tries stem plus number, starting from GetNextNumber and counting up, until
   ''' CheckUniqueName accepts one. If duplicates are allowed, the first try is returned.
   ''' </summary>
   Public Function CreateUniqueName(ByVal baseName As String, Optional ByVal excludeObject As GraphicsObject = Nothing) As String
      Dim sb As New StringBuilder
      Dim szBase As String = baseName
      For i As Integer = baseName.Length - 1 To 0 Step -1
         If Char.IsNumber(baseName(i)) Then
            sb.Insert(0, baseName(i))
         Else
            szBase = baseName.Substring(0, i + 1)
            Exit For
         End If
      Next

      Dim nNext As Integer = GetNextNumber(szBase)
      Do
         Dim szUniqueName As String = szBase & nNext
         If CheckUniqueName(szUniqueName, excludeObject) Then Return szUniqueName
         nNext += 1
      Loop
   End Function

   ''' <summary>
   ''' A pending Render is never lowered to a lighter state. The owning object is always told to
   ''' re-render, so changes reach the parent compositions.
   ''' </summary>
   Public Sub OnInvalidated(ByVal t As InvalidatedType)
      If Not m_Invalidated = InvalidatedType.Render Then
         m_Invalidated = t
      End If

      Dim o As GraphicsObject = GetOwner()
      If Not o Is Nothing Then
         o.Invalidate(InvalidatedType.Render)
      End If
   End Sub

   Public Sub BeginCompose(ByVal rt As GraphicsRenderTarget)
      m_Context.BeginCompose(rt)
   End Sub

   ''' <summary>
   ''' The editor overlay is drawn into the same context before EndCompose. A Composition state ends
   ''' as None here, but a Render request made meanwhile is kept.
   ''' </summary>
   Public Sub EndCompose()
      If Not m_HideEditor And Not m_Editor Is Nothing Then
         m_Editor.Compose(m_Context)
      End If

      m_Context.EndCompose()

      If m_Invalidated = InvalidatedType.Composition Then
         m_Invalidated = InvalidatedType.None
      End If
   End Sub


   Public Sub ComposeObjects()
      SyncLock m_SyncRoot
         For Each o In m_Objects
            ComposeObject(o)
         Next
      End SyncLock
   End Sub

   ''' <summary>
   ''' Objects with opacity 0 or below are skipped. An exception from one object is caught, so the
   ''' other objects are still composed.
   ''' </summary>
   Public Sub ComposeObject(ByVal o As GraphicsObject)
      SyncLock m_SyncRoot
         If o.Opacity > 0 Then
            Try
               o.Compose(m_Context)
            Catch ex As Exception
            End Try
         End If
      End SyncLock
   End Sub

   ''' <summary>
   ''' Runs queued tasks first, then renders the objects only if a Render is pending, then always
   ''' lets the editor render.
   ''' </summary>
   Public Overridable Sub RenderObjects()
      If m_PendingTasks.Count > 0 Then
         SyncLock m_PendingTasksLock
            Dim q As Queue(Of IGraphicsTask) = m_PendingTasks
            ' The queue is swapped for a new one, so a task that calls AddTask on this thread
            ' while it runs lands in the new queue and runs on the next call.
            m_PendingTasks = New Queue(Of IGraphicsTask)

            While q.Count > 0
               Dim o = q.Dequeue
               Try
                  o.Process()
               Catch ex As Exception
                  GraphicsLogging.WriteError(ex, "ProcessTasks")
               End Try
            End While
         End SyncLock
      End If


      ' The state is set to Composition before the loop, so EndCompose can then clear it. Each
      ' object's exception is logged under its name, and the loop goes on.
      If m_Invalidated = InvalidatedType.Render Then
         m_Invalidated = InvalidatedType.Composition

         SyncLock m_SyncRoot
            For Each o In m_Objects
               Try
                  o.Render(m_Context)
               Catch ex As Exception
                  GraphicsLogging.WriteError(ex, o.Name & ".Render")
               End Try
            Next
         End SyncLock
      End If

      If Not m_Editor Is Nothing Then
         m_Editor.Render(m_Context)
      End If
   End Sub

   Public Sub Add(ByVal o As GraphicsObject, ByVal skipEvents As Boolean)
      AddInternal(-1, o, skipEvents)
   End Sub

   Public Sub Insert(ByVal index As Integer, ByVal o As GraphicsObject, ByVal skipEvents As Boolean)
      AddInternal(index, o, skipEvents)
   End Sub

   ''' <summary>
   ''' Throws if the object belongs to another composition. Adding an object that is already present
   ''' does nothing. An index of -1 appends, and an index past the end is clamped: with 3 objects,
   ''' index 10 inserts at 3.
   ''' </summary>
   Protected Sub AddInternal(ByVal index As Integer, ByVal o As GraphicsObject, ByVal skipEvents As Boolean)
      If Not o.OwnerComposition Is Me Then Throw New GraphicsException("Object does not belong to this composition")

      SyncLock m_SyncRoot
         Dim l As New List(Of GraphicsObject)
         l.AddRange(m_Objects)
         If Not l.Contains(o) Then
            If index >= 0 Then
               If index > l.Count Then index = l.Count
               l.Insert(index, o)
            Else
               l.Add(o)
            End If
            m_Objects = l.ToArray

            ' The names inside a layer are checked against the whole tree, and clashing ones are
            ' renamed through CreateUniqueName.
            If TypeOf o Is LayerObject Then
               Dim c As LayerObject = o
               c.Composition.CheckUniqueNames()
            End If

            OnInvalidated(InvalidatedType.Render)

            If Not skipEvents Then m_Device.GetUserInterface.OnObjectsChanged()
         End If
      End SyncLock
   End Sub

   ''' <summary>
   ''' Renames each object whose name clashes with another object anywhere in the tree, giving it a
   ''' free numbered form of its current name.
   ''' </summary>
   Public Sub CheckUniqueNames()
      For Each o In m_Objects
         If Not CheckUniqueName(o.Name, o) Then
            o.Name = CreateUniqueName(o.Name, o)
         End If
      Next
   End Sub

   ''' <summary>
   ''' Clamps index into range: -5 becomes 0, and anything at or past Count becomes the last slot.
   ''' Only the compose pass is invalidated, because the objects themselves did not change.
   ''' </summary>
   Public Sub SetObjectZIndex(ByVal o As GraphicsObject, ByVal index As Integer)
      SyncLock m_SyncRoot
      Dim l As New List(Of GraphicsObject)
      l.AddRange(m_Objects)
      If l.Contains(o) Then
         If index < 0 Then index = 0
         If index >= l.Count Then index = l.Count - 1

         l.Remove(o)
         l.Insert(index, o)
         m_Objects = l.ToArray
         OnInvalidated(InvalidatedType.Composition)
         m_Device.GetUserInterface.OnObjectsChanged()
      End If
      End SyncLock
   End Sub

   ''' <summary>
   ''' Moves the object one step toward the bottom, if it is not already at index 0. MoveForward
   ''' does the same one step toward the top.
   ''' </summary>
   Public Sub MoveBack(ByVal o As GraphicsObject)
      SyncLock m_SyncRoot
      Dim l As New List(Of GraphicsObject)
      l.AddRange(m_Objects)
      If l.Contains(o) Then
         For i As Integer = 0 To l.Count - 1
            If l(i) Is o Then
               If i > 0 Then
                  l.Remove(o)
                  l.Insert(i - 1, o)
               End If
               Exit For
            End If
         Next

         m_Objects = l.ToArray
         OnInvalidated(InvalidatedType.Composition)
         m_Device.GetUserInterface.OnObjectsChanged()
      End If
      End SyncLock
   End Sub

   Public Sub MoveToBack(ByVal o As GraphicsObject)
      SyncLock m_SyncRoot
      Dim l As New List(Of GraphicsObject)
      l.AddRange(m_Objects)
      If l.Contains(o) Then
         l.Remove(o)
         l.Insert(0, o)
         m_Objects = l.ToArray
         OnInvalidated(InvalidatedType.Composition)
         m_Device.GetUserInterface.OnObjectsChanged()
      End If
      End SyncLock
   End Sub

   Public Sub MoveToFront(ByVal o As GraphicsObject)
      SyncLock m_SyncRoot
      Dim l As New List(Of GraphicsObject)
      l.AddRange(m_Objects)
      If l.Contains(o) Then
         l.Remove(o)
         l.Add(o)
         m_Objects = l.ToArray
         OnInvalidated(InvalidatedType.Composition)
         m_Device.GetUserInterface.OnObjectsChanged()
      End If
      End SyncLock
   End Sub

   Public Sub MoveForward(ByVal o As GraphicsObject)
      SyncLock m_SyncRoot
      Dim l As New List(Of GraphicsObject)
      l.AddRange(m_Objects)
      If l.Contains(o) Then
         For i As Integer = 0 To l.Count - 1
            If l(i) Is o Then
               If i < l.Count - 1 Then
                  l.Remove(o)
                  l.Insert(i + 1, o)
               End If
               Exit For
            End If
         Next
         m_Objects = l.ToArray
         OnInvalidated(InvalidatedType.Composition)
         m_Device.GetUserInterface.OnObjectsChanged()
      End If
      End SyncLock
   End Sub

   ''' <summary>
   ''' Serializes src with every flag, removes and disposes it here, rebuilds it under dst from the
   ''' XML element name, and inserts it at dstIndex. The returned object is a new instance; the src
   ''' reference the caller passed in is disposed.
   ''' </summary>
   Public Function MoveTo(ByVal src As GraphicsObject, ByVal dst As GraphicsCompositionRenderBase, ByVal dstIndex As Integer) As GraphicsObject
      Dim doc As New XmlDocument
      Dim n As XmlNode = src.ToXML(doc, GraphicsXMLFlags.IncludeAll)
      ' The XML is taken before Remove disposes src, so the copy holds the object's full state.
      Remove(src, False, False)

      src = GraphicsXML.CreateByName(n.Name, dst)

      src.FromXML(n, Nothing, Nothing)
      dst.Insert(dstIndex, src, False)

      Dim rc As GraphicsComposition = GetRootComposition()
      If Not rc Is Nothing Then
         rc.UpdateContinuousTimeline()
      End If

      Return src
   End Function

   Public ReadOnly Property Count() As Integer
      Get
         If Not m_Objects Is Nothing Then
            Return m_Objects.Length
         Else
            Return 0
         End If
      End Get
   End Property

   Default Public ReadOnly Property Item(ByVal index As Integer) As GraphicsObject
      Get
         Return m_Objects(index)
      End Get
   End Property

   Friend Sub ObjectInvalidated(ByVal sender As Object, ByVal e As InvalidatedEventArgs)
      OnInvalidated(e.Type)
   End Sub

   Friend Sub OnObjectPropertyChanged(ByVal sender As Object, ByVal e As GraphicsPropertyEventArgs)
      RaiseEvent ObjectPropertyChanged(Me, New GraphicsObjectEventArgs(sender, e))
   End Sub

   ''' <summary>
   ''' Tests from top to bottom, so where objects overlap the topmost one wins.
   ''' </summary>
   Public Function HitTest(ByVal p As GraphicsVector2) As GraphicsObject
      Dim oo() As GraphicsObject = m_Objects
      If Not oo Is Nothing Then
         For i As Integer = oo.Length - 1 To 0 Step -1
            Dim o As GraphicsObject = oo(i)
            If o.HitTest(p) Then Return o
         Next
      End If

      Return Nothing
   End Function

   ''' <summary>
   ''' Clears the editor selection first. For a layer, its children are removed first with the same
   ''' flags, so each child is unselected, passed to OnRemoved and disposed as well. A null o only
   ''' reaches OnRemoved and the events.
   ''' </summary>
   Public Sub Remove(ByVal o As GraphicsObject, Optional ByVal skipDispose As Boolean = False, Optional ByVal skipEvents As Boolean = False)
      SyncLock m_SyncRoot
         If Not m_Editor Is Nothing Then
            m_Editor.UnselectObject(o)
         End If

         If Not o Is Nothing AndAlso TypeOf o Is LayerObject Then
            Dim l As LayerObject = o
            Dim ll() As GraphicsObject = l.Composition.Objects
            If Not ll Is Nothing Then
               For Each c In ll
                  l.Composition.Remove(c, skipDispose, skipEvents)
               Next
            End If
         End If

         Dim oo As New List(Of GraphicsObject)
         oo.AddRange(m_Objects)
         If oo.Contains(o) Then
            oo.Remove(o)
         End If
         m_Objects = oo.ToArray

         ' Raised before disposal, so the handlers up the m_Parent chain still get a live object.
         OnRemoved(o)

         If Not skipDispose AndAlso Not o Is Nothing Then o.Dispose()
         If Not skipEvents Then m_Device.GetUserInterface.OnObjectsChanged()
         OnInvalidated(InvalidatedType.Render)
      End SyncLock
   End Sub

   Protected Overridable Sub OnRemoved(ByVal o As GraphicsObject)
      Dim cc As GraphicsCompositionRenderBase = m_Parent
      If Not cc Is Nothing Then
         cc.OnRemoved(o)
      End If
   End Sub

   ''' <summary>
   ''' The target uses the composition's size, the device quality and premultiplied alpha. Only the
   ''' pixel format is chosen by the caller.
   ''' </summary>
   Public Function CreateRenderTarget(ByVal fmt As GraphicsPixelFormat) As GraphicsRenderTarget
      Dim props As New GraphicsRenderTargetProperties

      props.Size = m_Size
      props.Quality = m_Device.Quality
      props.AlphaType = ALPHATYPE
      props.PixelFormat = fmt

      Return m_Context.CreateRenderTarget(props)
   End Function

   Protected Overrides Sub DisposeInternal()
      m_Parent = Nothing

      If Not m_Editor Is Nothing Then
         m_Editor.Dispose()
         m_Editor = Nothing
      End If

      MyBase.DisposeInternal()
      Clear()
   End Sub

   ''' <summary>
   ''' Writes only exportable objects, in z-order, with no flags, as children of c. ToXML passes the
   ''' node made by the base class here.
   ''' </summary>
   Public Overridable Sub ExportObjects(ByVal c As XmlNode)
      If Not m_Objects Is Nothing Then
         For Each o In m_Objects
            If o.IsExportable Then
               Dim n As XmlNode = o.ToXML(c.OwnerDocument, GraphicsXMLFlags.None)
               c.AppendChild(n)
            End If
         Next
      End If
   End Sub

   ''' <summary>
   ''' Clear runs first, so existing objects are removed and disposed. Child nodes for which
   ''' CreateByName returns Nothing are skipped. Adding goes through the overridable AddObject, and
   ''' each add raises the UI objects-changed event.
   ''' </summary>
   Public Sub ImportObjects(ByVal n As XmlNode)
      Clear()

      For Each c As XmlNode In n.ChildNodes
         Dim o As GraphicsProperties = GraphicsXML.CreateByName(c.Name, Me)
         If Not o Is Nothing Then
            o.FromXML(c, Nothing, Nothing)
            AddObject(o)
         End If
      Next
   End Sub

   ''' <summary>
   ''' Non-GraphicsObject properties are dropped here; subclasses can override this to accept them.
   ''' </summary>
   Protected Overridable Sub AddObject(ByVal o As GraphicsProperties)
      If TypeOf o Is GraphicsObject Then
         Add(o, False)
      End If
   End Sub

   ''' <summary>
   ''' Makes a copy from XML with no flags, created for this composition. The copy is not put into
   ''' m_Objects; the caller must still call Add or Insert.
   ''' </summary>
   Public Function CopyObject(ByVal src As GraphicsObject) As GraphicsObject
      Dim doc As New XmlDocument
      Dim n As XmlNode = src.ToXML(doc, GraphicsXMLFlags.None)

      Dim o As GraphicsObject = GraphicsXML.CreateByName(n.Name, Me)
      o.FromXML(n, Nothing, Nothing)
      Return o
   End Function

   Public Overrides Function ToXML(ByVal x As XmlDocument, Optional ByVal flags As GraphicsXMLFlags = GraphicsXMLFlags.None) As XmlNode
      Dim root As XmlNode = MyBase.ToXML(x, flags)
      ExportObjects(root)
      Return root
   End Function

   Public Function GetData() As IGraphicsData
      Return m_Data
   End Function

   ''' <summary>
   ''' Moves only the axis that the alignment names and keeps the other one. Example: with
   ''' composition width 1920 and a rectangle 500 wide, Center gives X = 710.
   ''' </summary>
   Public Function Align(ByVal a As GraphicsAlign, ByVal r As GraphicsRectangleF) As GraphicsRectangleF
      Dim rNew As GraphicsRectangleF = r
      Dim sz As GraphicsSize = Size

      Select Case a
         Case GraphicsAlign.Left
            rNew.X = 0
         Case GraphicsAlign.Right
            rNew.X = sz.Width - r.Width
         Case GraphicsAlign.Center
            ' Math.Round rounds halves to even, so 1921 - 500 = 1421 gives 1421 / 2 = 710.5, which
            ' becomes 710.
            rNew.X = Math.Round((sz.Width - r.Width) / 2)
         Case GraphicsAlign.Middle
            rNew.Y = Math.Round((sz.Height - r.Height) / 2)
         Case GraphicsAlign.Top
            rNew.Y = 0
         Case GraphicsAlign.Bottom
            rNew.Y = sz.Height - r.Height
      End Select

      Return rNew
   End Function
End Class
