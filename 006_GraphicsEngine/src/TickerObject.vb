Imports System.Threading

<GraphicsXMLAttribute("Ticker", True)> _
Public Class TickerObject
    Inherits TextObjectBase
    Implements IGraphicsTicker

#Region "Fields"

    Public Const SPEED_PROPERTY As String = "Speed"
    Public Const DIRECTION_PROPERTY As String = "Direction"
    Public Const TYPE_PROPERTY As String = "Type"
    Public Const TEMPLATE_PROPERTY As String = "Template"

    ''' <summary>
    ''' Limit on displayed plus queued pieces in Add mode.
    ''' </summary>
    Public Const MAXIMUM_QUEUED As Integer = 50
    ''' <summary>
    ''' Characters per horizontal piece before the text is split.
    ''' </summary>
    Public Const MAX_TEXT_PER_OBJECT_X As Integer = 100
    Public Const MAX_TEXT_PER_OBJECT_Y As Integer = 500

    Private m_Queue As Queue(Of GraphicsObject) = New Queue(Of GraphicsObject)
    Private m_CurrentPosition As Single = 0

    Private WithEvents m_Clock As GraphicsClock
    Private m_FirstTick As Boolean = True
    Private m_CompositionRender As GraphicsCompositionLayer
    Private m_Template As GraphicsObject = Nothing

#End Region

#Region "Public Properties"

#Region "Composition"

    Public ReadOnly Property Composition() As GraphicsCompositionLayer
        Get
            Return m_CompositionRender
        End Get
    End Property

    Protected Overrides Function GetDefaultLockedValue() As Boolean
        Return False
    End Function

#End Region

#Region "Template"

    Public Property Template() As GraphicsObject
        Get
            Return CType(GetProperty(TEMPLATE_PROPERTY).Value, GraphicsObject)
        End Get
        Set(ByVal Value As GraphicsObject)
            GetProperty(TEMPLATE_PROPERTY).Value = Value
        End Set
    End Property

#End Region

#Region "Ticker Properties"

    Public Property Speed() As Single Implements IGraphicsTicker.Speed
        Get
            Return GetPropertySingle(SPEED_PROPERTY)
        End Get
        Set(ByVal Value As Single)
            SetPropertySingle(SPEED_PROPERTY, Value)
        End Set
    End Property

    Public Property Direction() As GraphicsTickerDirection Implements IGraphicsTicker.Direction
        Get
            Return CType(GetProperty(DIRECTION_PROPERTY).Value, GraphicsTickerDirection)
        End Get
        Set(ByVal value As GraphicsTickerDirection)
            GetProperty(DIRECTION_PROPERTY).Value = value
        End Set
    End Property

    Public Property Type() As GraphicsTickerType Implements IGraphicsTicker.Type
        Get
            Return CType(GetProperty(TYPE_PROPERTY).Value, GraphicsTickerType)
        End Get
        Set(ByVal Value As GraphicsTickerType)
            GetProperty(TYPE_PROPERTY).Value = Value
        End Set
    End Property

#End Region

#End Region

#Region "Template Functions"

    Private Function CreateTemplate(ByVal data As IGraphicsDataItem()) As GraphicsObject()
        'get a clone of the template object injecting in new data.
        If TypeOf (m_Template) Is TextObject Then
            Dim sz As String = CType(m_Template, TextObject).Text

            'if we have any data && this template doesn't start with '{' - we should resolve any data
            '  {} - wont be used at all
            If data IsNot Nothing AndAlso GetTextData(data) IsNot Nothing Then sz = GetTextData(data)

            Return CreateObjectsFromText(sz)
        Else
            Dim o As GraphicsObject = CType(m_Template.Clone, GraphicsObject)
            ' Stored data is applied before the incoming items, so an incoming value overrides
            ' the stored one of the same name.
            ApplyDataToLayer(o, m_Data.GetItems)
            ApplyDataToLayer(o, data)

            Return New GraphicsObject() {o}
        End If
    End Function

    Private Function CreateObjectsFromText(ByVal szData As String) As GraphicsObject()
        Dim objects As List(Of GraphicsObject) = New List(Of GraphicsObject)
        Dim s() As String = Nothing
        'handle vertical vs. horizontal first.
        Select Case Direction
            Case GraphicsTickerDirection.Bottom, GraphicsTickerDirection.Top
                s = SplitTextVertical(szData)

            Case Else
                s = SplitTextHorizontal(szData, MAX_TEXT_PER_OBJECT_X)
        End Select

        For Each sz As String In s
            ' The cast means this is reached only for a text template. Text is assigned after
            ' FormatTextObject, which copies this ticker's properties onto the piece.
            Dim t As TextObject = CType(m_Template.Clone(), TextObject)
            FormatTextObject(t)
            t.Text = sz
            objects.Add(t)
        Next

        Return objects.ToArray
    End Function

    Private Function SplitTextVertical(ByVal s As String) As String()
        'for vertical tickers, each carriage return is a new object.
        Dim c As List(Of String) = New List(Of String)

        Using sr As IO.StringReader = New IO.StringReader(s)
            Do
                Dim sz As String = sr.ReadLine
                If sz Is Nothing Then Exit Do
                ' Blank lines become a single space so each still yields its own object. Empty
                ' input yields no objects at all.
                If sz = "" Then
                    c.Add(" ")
                Else
                    c.Add(sz)
                End If
            Loop
        End Using

        Return c.ToArray
    End Function

    Private Function SplitTextHorizontal(ByVal s As String, ByVal maxLength As Integer, Optional ByVal includeSpace As Boolean = True) As String()
        'for horizontal tickers, limit the size of the text object.
        Dim c As List(Of String) = New List(Of String)
        Do
            ' An empty string yields one empty piece.
            If s.Length <= maxLength Then
                c.Add(s)
                Exit Do
            End If

            ' Example with maxLength 8 and "hello world": the first 8 characters hold a space
            ' at index 5, so "hello" is emitted and " world" kept, with its leading space when
            ' includeSpace is True. That fits, giving {"hello", " world"}. A space at index 0
            ' is not taken as a break point, so a leading space never yields an empty piece;
            ' with no usable space the text is cut at exactly maxLength.
            Dim frag As String = s.Substring(0, maxLength)
            Dim last As Integer = frag.LastIndexOf(" ")
            If last > 0 Then
                'break up the string at a space rather than in the middle of a word.
                frag = s.Substring(0, last)
                If includeSpace = False Then
                    s = s.Substring(last + 1)
                Else
                    s = s.Substring(last)
                End If
            Else
                'no space in this length - just break the string up.
                s = s.Substring(maxLength)
            End If
            c.Add(frag)
        Loop

        Return c.ToArray
    End Function

    Private Function GetTextData(ByVal data As IGraphicsDataItem()) As String
        Return GetTextData(Name & ".Text", data, True)
    End Function

    Private Function GetTextData(ByVal szName As String, ByVal data As IGraphicsDataItem(), ByVal directionFormat As Boolean) As String
        If data IsNot Nothing Then
            For Each itm As IGraphicsDataItem In data
                If itm.Name = szName Then
                    If directionFormat Then
                        Select Case Direction
                            Case GraphicsTickerDirection.Bottom, GraphicsTickerDirection.Top
                                ' Each value ends with a line break for vertical tickers and a
                                ' space for horizontal ones, so consecutive items do not run
                                ' together. Only the first item whose name matches is used; no
                                ' match, or no data, returns Nothing.
                                Return itm.Value & vbCrLf
                            Case Else
                                Return itm.Value & " "
                        End Select
                    Else
                        Return itm.Value
                    End If
                End If
            Next
        End If

        Return Nothing
    End Function

    Private Sub ApplyDataToLayer(ByVal o As GraphicsObject, ByVal data As IGraphicsDataItem())
        If data Is Nothing Then Exit Sub
        If TypeOf (o) Is LayerObject Then
            ' Only direct children of the layer are matched, and item names carry this
            ' ticker's Name as a prefix.
            For Each p As GraphicsObject In CType(o, LayerObject).Composition.Objects
                If TypeOf (p) Is TextObject Then
                    Dim t As TextObject = CType(p, TextObject)
                    'if we allow pre-pended data - strip them out in template data (since for tickers it will be the name of the ticker, like Ticker 1.Ghost Text 1.Text - which is 50% correct.
                    Dim s As String = GetTextData(Name & "." & t.Name & ".Text", data, False)
                    If s IsNot Nothing Then t.Text = s
                ElseIf TypeOf (p) Is ImageObject Then
                    Dim i As ImageObject = CType(p, ImageObject)
                    Dim b As GraphicsBitmapSource = CType(i.Bitmap, GraphicsBitmapSource)
                    If b IsNot Nothing Then
                        For Each itm As IGraphicsDataItem In data
                            If itm.Name = Name & "." & i.Name & ".Source" Then
                                b.Source = itm.Value
                                Exit For
                            End If
                        Next
                    End If
                End If
            Next
        End If
    End Sub

    Private Sub FormatTextObject(ByVal t As TextObject)
        Dim dir As GraphicsTickerDirection = Direction

        t.FromProperties(ToProperties)

        ' Vertical pieces keep the ticker's width and grow in height with wrapping; horizontal
        ' pieces keep its height and grow in width on one line. Their length along the travel
        ' axis is therefore set by their content.
        Select Case dir
            Case GraphicsTickerDirection.Bottom, GraphicsTickerDirection.Top
                t.AutoSize = GraphicsAutoSize.Height
                t.WordWrapping = GraphicsWordWrapping.Wrap
                t.TextEffect = t.TextEffect And (Not GraphicsTextEffect.SingleLine)

                t.Width = Width
            Case Else
                t.AutoSize = GraphicsAutoSize.Width
                t.WordWrapping = GraphicsWordWrapping.NoWrap
                t.TextEffect = t.TextEffect Or GraphicsTextEffect.SingleLine

                t.Height = Height
        End Select
    End Sub

#End Region

#Region "Surface"

    Protected Overrides Sub CreateSurface()
        ' The render target is rebuilt only when missing or when its size no longer matches
        ' the layer.
        If m_Surface Is Nothing OrElse m_Surface.Size <> m_CompositionRender.Size Then
            m_CompositionRender.UpdateRenderTarget(m_Surface)
        End If
    End Sub

#End Region

#Region "Constructor"

    Public Sub New(ByVal c As GraphicsCompositionBase)
        MyBase.New(c)

        'set up properties
        AddProperty(SPEED_PROPERTY, 1.0F)
        AddProperty(DIRECTION_PROPERTY, GraphicsTickerDirection.Left)
        AddProperty(TYPE_PROPERTY, GraphicsTickerType.Replace)

        m_Clock = m_Composition.GetClock
        ' The layer must exist before the template, because the template TextObject is created
        ' in it. Data items and the Text property are derived last so the Text default matches
        ' the template.
        m_CompositionRender = New GraphicsCompositionLayer(c)
        m_CompositionRender.AlwaysCreateRenderTarget = True
        m_CompositionRender.SetOwner(Me)
        m_CompositionRender.Resize(New GraphicsSize(CInt(Width), CInt(Height)))

        m_Template = New TextObject(m_CompositionRender)

        AddProperty(TEMPLATE_PROPERTY, m_Template)

        UpdateDataItems()
        UpdateTextPropertyFromTemplate()
    End Sub


#End Region

#Region "Data Items"

    Private Sub UpdateDataItems()
        'for this class (currently) we don't "parse" text.
        'rather, the text property is just a template which we insert 
        'data items into.
        Dim me0 As IGraphicsTicker = Me

        ' Cleared first so items from a previous template do not remain. A text template
        ' exposes one item under TEXT_PROPERTY; a layer template exposes one per direct text
        ' child and per image child with a bitmap source.
        m_Data.Clear()
        If m_Template IsNot Nothing Then
            If TypeOf (m_Template) Is TextObject Then
                Dim to0 As TextObject = CType(m_Template, TextObject)
                CType(m_Data.Add(TEXT_PROPERTY, GraphicsDataType.Text, CType(Me, IGraphicsFont), Nothing, Nothing, to0.Text), GraphicsDataItemImpl).AddInterface(me0)
            ElseIf TypeOf (m_Template) Is LayerObject Then
                For Each o As GraphicsObject In CType(m_Template, LayerObject).Composition.Objects
                    If TypeOf (o) Is TextObject Then
                        Dim to0 As TextObject = CType(o, TextObject)
                        CType(m_Data.Add(to0.Name & ".Text", GraphicsDataType.Text, to0, Nothing, Nothing, to0.Text), GraphicsDataItemImpl).AddInterface(me0)
                    ElseIf TypeOf (o) Is ImageObject Then
                        Dim io0 As ImageObject = CType(o, ImageObject)
                        Dim bp0 As GraphicsBitmapSource = CType(io0.Bitmap, GraphicsBitmapSource)
                        If bp0 IsNot Nothing Then
                            CType(m_Data.Add(io0.Name & ".Source", GraphicsDataType.Image, Nothing, Nothing, Nothing, bp0.Source), GraphicsDataItemImpl).AddInterface(me0)
                        End If
                    End If
                Next
            End If
        End If
    End Sub

    Private Sub UpdateTextPropertyFromTemplate()
        If m_Template IsNot Nothing Then
            If TypeOf (m_Template) Is TextObject Then
                Dim tm0 As TextObject = CType(m_Template, TextObject)
                Dim p0 As GraphicsProperty = GetProperty(TEXT_PROPERTY)
                p0.SetValue(tm0.Text, Nothing, True)
                p0.SetAsDefault()
            End If
        End If
    End Sub

    Private Sub UpdateTemplateFromTextProperty()
        'the text property takes priority.
        If m_Template IsNot Nothing Then
            If TypeOf (m_Template) Is TextObject Then
                Dim tm0 As TextObject = CType(m_Template, TextObject)
                Dim p0 As GraphicsProperty = GetProperty(TEXT_PROPERTY)
                tm0.Text = CStr(p0.Value)
            End If
        End If
    End Sub

    Private Sub UpdateTemplateFromCurrentData()
        'put the data into the template.
        If m_Template IsNot Nothing Then
            If TypeOf (m_Template) Is TextObject Then
                CType(m_Template, TextObject).Text = GetTextData(m_Data.GetItems)
            Else
                ApplyDataToLayer(m_Template, m_Data.GetItems)
            End If
        End If
    End Sub

#End Region

#Region "Properties"

    Protected Overrides Function GetCompositionForProperty(ByVal p As GraphicsProperty) As GraphicsCompositionBase
        ' Template objects belong to the render layer, not to the outer composition.
        If p.Name = TEMPLATE_PROPERTY Then Return m_CompositionRender

        Return MyBase.GetCompositionForProperty(p)
    End Function

#End Region

#Region "Data"

    Protected Overrides Sub OnProcessTextData(ByVal i() As IGraphicsDataItem)
        UpdateData(i)
    End Sub

    Protected Sub UpdateData(ByVal itm As IGraphicsDataItem())
        'Call the '"process data items" code for tickers.
        'Set the template to match our items.

        If Type = GraphicsTickerType.Add Then
            'tickerobjects only include a count for objects that are "active" - that is, 
            'are counted for "ticker pause" events and for "FITI" events.  Objects as they
            'are being added are not active until they are fully on screen.  So the count
            'of the # of "ticker objects" won't reflect the objects that have not 
            'finished scrolling into view.  We need to check our SELECTED count here
            'so as to ensure the new object doesn't start scrolling until all items above it are 
            'completely on the screen.
            Dim iActive As Integer = GetActiveAndQueuedCount()

            ' Incoming items are dropped, not deferred, while the clock is stopped or once
            ' displayed plus queued pieces reach MAXIMUM_QUEUED.
            If m_Clock.Running And iActive < MAXIMUM_QUEUED Then
                QueueObjects(CreateTemplate(itm))
            End If
        Else
            UpdateDataReplace(itm)
        End If

        ' Runs in both modes: the template is rewritten from the stored data and the Text
        ' property then mirrors it.
        UpdateTemplateFromCurrentData()
        UpdateTextPropertyFromTemplate()
    End Sub

    Private Function GetActiveAndQueuedCount() As Integer
        Return GetActiveCount() + GetQueuedCount()
    End Function

    Private Function GetQueuedCount() As Integer
        If m_Queue IsNot Nothing Then
            Return m_Queue.Count
        End If

        Return 0
    End Function

    Private Function GetActiveCount() As Integer
        If m_CompositionRender IsNot Nothing Then
            Return m_CompositionRender.Count
        End If

        Return 0
    End Function

    Private Function GetFirstObject() As GraphicsObject
        SyncLock m_Queue
            Dim c As GraphicsCompositionLayer = m_CompositionRender
            If c IsNot Nothing AndAlso c.Count > 0 Then
                Return c.Objects(0)
            ElseIf m_Queue.Count > 0 Then
                Return m_Queue.ToArray()(0)
            End If
        End SyncLock

        Return Nothing
    End Function

    Private Sub UpdateDataReplace(ByVal itm As IGraphicsDataItem())
        ResetTickerAsync(True, itm)
    End Sub

#End Region

#Region "Rendering"

    Protected Overrides Sub OnRender(ByVal ctx As GraphicsContext)
        SyncLock m_Queue
            'put the first object in the queue on the screen (just so we can 
            'be sure it is rendered appropriately.
            If m_Queue.Count > 0 Then
                Dim g0 As GraphicsObject = m_Queue.Peek
                If g0.Invalidated = InvalidatedType.Render Then
                    g0.Render(ctx)
                End If
            End If
        End SyncLock

        If m_CompositionRender IsNot Nothing Then m_CompositionRender.Render()
    End Sub

#End Region

#Region "Calculations"

    Private Function GetActiveLength(ByVal screenLength As Single) As Single
        'the idea here is to determine how 'filled' our screen is.
        Dim l As Single = 0
        Dim d As GraphicsTickerDirection = Direction

        Dim objects() As GraphicsObject = m_CompositionRender.Objects
        If objects IsNot Nothing Then
            Dim l0 As Single = 0
            ' Only the part of each piece lying inside the screen is counted. Example, Left: a
            ' piece 100 wide at X=-30 adds 70.
            For Each g As GraphicsObject In objects
                l0 = 0
                Select Case d
                    Case GraphicsTickerDirection.Top
                        If g.Y >= 0 Then
                            l0 = g.Height
                        Else
                            l0 = g.Y + g.Height
                        End If
                    Case GraphicsTickerDirection.Bottom
                        If g.Y <= 0 Then
                            l0 = g.Height
                        ElseIf g.Y < screenLength Then
                            l0 = Math.Min(screenLength - g.Y, g.Height)
                        End If

                    Case GraphicsTickerDirection.Right
                        If g.X <= 0 Then
                            l0 = g.Width
                        ElseIf g.X < screenLength Then
                            l0 = Math.Min(screenLength - g.X, g.Width)
                        End If

                    Case Else
                        If g.X >= 0 Then
                            l0 = g.Width
                        Else
                            l0 = g.X + g.Width
                        End If
                End Select

                If l0 > 0 Then l += l0
            Next
        End If

        Return l
    End Function

    Private Function GetScreenLength() As Single
        Return GetObjectLength(Me)
    End Function

    Private Function GetObjectLength(ByVal o As GraphicsObject) As Single
        Select Case Direction
            Case GraphicsTickerDirection.Bottom, GraphicsTickerDirection.Top
                Return o.Height
            Case Else
                Return o.Width
        End Select
    End Function

    ''' <summary>
    ''' The trailing edge is the side that enters last: the right edge for Left, the bottom for
    ''' Top, the left edge for Right and the top for Bottom.
    ''' </summary>
    Private Function GetObjectLastPosition(ByVal o As GraphicsObject) As Single
        Select Case Direction
            Case GraphicsTickerDirection.Right
                Return o.X
            Case GraphicsTickerDirection.Top
                Return o.Y + o.Height
            Case GraphicsTickerDirection.Bottom
                Return o.Y
            Case Else
                Return o.X + o.Width
        End Select
    End Function

    Private Function GetLastPosition() As Single
        Dim d As GraphicsTickerDirection = Direction
        Dim c() As GraphicsObject = m_CompositionRender.Objects
        If c IsNot Nothing AndAlso c.Length > 0 Then
            Return GetObjectLastPosition(c(c.Length - 1))
        End If

        Return 0
    End Function

#End Region

#Region "Ticker functions"

    Protected Sub ResetTickerAsync(ByVal clearObjects As Boolean, Optional ByVal data As IGraphicsDataItem() = Nothing)
        GraphicsDispatcher.Current.BeginInvoke( _
          New WaitCallback( _
          Sub()
              Try
                  ' Running under m_Lock keeps the reset from overlapping Tick or
                  ' ClockRestart. Errors are logged and not rethrown, so a failed reset leaves
                  ' the ticker in whatever state it had reached.
                  SyncLock m_Lock
                      ResetTicker(clearObjects, data)
                  End SyncLock
              Catch ex As Exception
                  GraphicsLogging.WriteError(ex, "ResetTickerAsync")
              End Try
          End Sub))
    End Sub

    Protected Sub ResetTicker(ByVal clearObjects As Boolean, Optional ByVal data As IGraphicsDataItem() = Nothing)
        If m_CompositionRender Is Nothing Then Exit Sub

        Dim rCount As Integer = 0
        SyncLock m_Queue
            If clearObjects Then
                ClearQueue()
                ClearActiveObjects()
            Else
                'we still have other "REPLACE" objects in this ticker
                'RE-Queue the ones currently displayed, so that "All data" gets 
                'repeated before being replaced with what's new.
                Dim c() As GraphicsObject = m_Queue.ToArray

                'format all the objects in the queue.
                For Each g As GraphicsObject In c
                    ' Formatting again lets queued and displayed pieces pick up a changed
                    ' direction or size before they are shown again.
                    If TypeOf g Is TextObject Then FormatTextObject(CType(g, TextObject))
                Next

                Dim objects() As GraphicsObject = m_CompositionRender.Objects

                'remove objects from the display
                For Each g As GraphicsObject In objects
                    If TypeOf g Is TextObject Then FormatTextObject(CType(g, TextObject))
                    m_CompositionRender.Remove(g, True, True)
                Next

                'Re-queue them.
                m_Queue.Clear()

                ' Displayed pieces go back first and previously queued ones follow, so the
                ' content restarts from what was on screen. Their positions are set again as
                ' Tick dequeues them.
                For Each g As GraphicsObject In objects
                    m_Queue.Enqueue(g)
                Next

                For Each g As GraphicsObject In c
                    m_Queue.Enqueue(g)
                Next
            End If

            rCount = m_Queue.Count
        End SyncLock

        ' A refill from the template happens only in Replace mode with nothing left to show.
        ' In Add mode a cleared ticker stays empty until new data arrives.
        If Type = GraphicsTickerType.Replace And rCount = 0 Then
            'no more text to scroll, can probably add first couple of 
            'objects to our queue so that it is immediately apparent.
            QueueObjects(CreateTemplate(data))
        End If
    End Sub

    Private Sub ClearActiveObjects()
        For Each o As GraphicsObject In m_CompositionRender.Objects
            m_CompositionRender.Remove(o, False, True)
        Next
    End Sub

    Protected Overrides Sub ResetText()
        MyBase.ResetText()
        ResetTickerAsync(False)
    End Sub

    Private Function IsReplace() As Boolean
        ' False once the layer is gone after disposal.
        If m_CompositionRender IsNot Nothing AndAlso Type = GraphicsTickerType.Replace Then
            Return True
        End If
        Return False
    End Function

    Private Sub QueueObject(ByVal value As GraphicsObject)
        SyncLock m_Queue
            m_Queue.Enqueue(value)
        End SyncLock
    End Sub

    Private Sub QueueObjects(ByVal value() As GraphicsObject)
        SyncLock m_Queue
            For Each g As GraphicsObject In value
                m_Queue.Enqueue(g)
            Next
        End SyncLock
    End Sub

    Private Sub SetObjectPosition(ByVal o As GraphicsObject, ByVal pos As Single)
        'set the object's position IN LAYER COORDINATES - that is, they are 
        'relative to the composition - NOT to this ticker object.
        Select Case Direction
            ' pos is the left edge of the previous piece, so the new piece ends flush against
            ' it. Example: pos -40 and width 200 give X=-240.
            Case GraphicsTickerDirection.Right
                'if we're moving to the right, then set the Pos to the 
                'LEFT of the screen - but subtract the object width when setting.

                'Also set the Y value to 0 in case it was off screen.
                o.X = pos - o.Width
                o.Y = 0
            Case GraphicsTickerDirection.Top
                o.Y = pos
                o.X = 0
            Case GraphicsTickerDirection.Bottom
                'bottom - set the Y + the ticker height = the bottom?
                o.Y = pos - o.Height
                o.X = 0
            Case Else
                'no adjustment necessary here, since left is the 'default'
                o.X = pos
                o.Y = 0
        End Select
    End Sub

    ''' <summary>
    ''' Puts the piece just outside the entry edge: at screenLength for Left and Top, a full
    ''' piece length before 0 for Right and Bottom.
    ''' </summary>
    Private Sub SetObjectPositionOffscreen(ByVal o As GraphicsObject, ByVal screenLength As Single)
        Select Case Direction
                'if it is top, we want to set it to the Y value of our size
            Case GraphicsTickerDirection.Top
                o.Y = screenLength
                o.X = 0
            Case GraphicsTickerDirection.Bottom
                'bottom = set it to the NEGATIVE of the height of the
                'object itself.
                o.Y = -o.Height
                o.X = 0
            Case GraphicsTickerDirection.Right
                'right - negative of the object's width
                o.X = -o.Width
                o.Y = 0

            Case Else
                o.X = screenLength
                o.Y = 0
        End Select

    End Sub

    ''' <summary>
    ''' A piece is completed once it has fully passed the exit edge: beyond screenLength for
    ''' Right and Bottom, trailing edge below 0 for Left and Top.
    ''' </summary>
    Private Function IsObjectPositionCompleted(ByVal o As GraphicsObject, ByVal screenLength As Single) As Boolean
        Select Case Direction
            Case GraphicsTickerDirection.Right
                'greater than the screen length?
                If o.X > screenLength Then Return True

            Case GraphicsTickerDirection.Bottom
                'if position is gt. screen length?
                If o.Y > screenLength Then Return True

            Case Else
                'left/top are the same
                'WidthOfObject + x position < 0
                If GetObjectLastPosition(o) < 0 Then Return True
        End Select

        Return False
    End Function

    Protected Sub Tick()
        ' A hidden ticker neither scrolls nor takes anything from the queue.
        If Visible() = False Then Exit Sub

        ' The reset is only scheduled; it runs later on the dispatcher, so this tick works
        ' with whatever is already queued.
        If m_FirstTick Then
            ResetTickerAsync(False)
            m_FirstTick = False
        End If

        'we have a ticker object tick.
        'tickerObjects *should not* use the standard speed tick, rather should scroll
        'the ticker at a constant speed regardlesss of the # of ticks since our last
        'event.  Tickers, however are updated on our timer event (currently at a 500
        'millisecond interval).

        'grab the active length
        Dim fLength As Single = GetScreenLength()
        Dim fCurrentLength As Single = GetActiveLength(fLength)

        'if we have room - fill the rest w/ objects.
        While (fCurrentLength <= fLength)
            Dim g As GraphicsObject = Nothing

            SyncLock m_Queue
                If m_Queue.Count > 0 Then
                    g = m_Queue.Peek

                    'if the object has the InvalidatedType.CompositionChanged - then we must wait for it's clock tick
                    '(the object will InvalidatedType.render - only when it is animating)  In this case, we want to
                    'set the layer object as the ticker object's InvalidatedType.CompositionChanged - and quit for now.
                    'the next call to Tick will attempt to reprocess this object.
                    If g.Invalidated = InvalidatedType.Render Then
                        Invalidate(InvalidatedType.Render)
                        Exit While
                    Else
                        g = m_Queue.Dequeue
                    End If
                End If
            End SyncLock

            'if we didn't get a new object, return
            If g Is Nothing Then Exit While

            'get the length of the object.
            fCurrentLength += GetObjectLength(g)

            'put the object in place on the screen.
            'for the SetObjectPosition - we're simply going to set the position according to the screen height,
            'not the entire ticker object height.
            'what if we want to set an object's specific postition for other reasons??
            Dim fPos As Single = GetLastPosition()
            'the last object is on the screen.
            If fPos >= 0 And fPos <= fLength Then
                SetObjectPositionOffscreen(g, fLength)
            Else
                SetObjectPosition(g, fPos)
            End If

            m_CompositionRender.Add(g, True)
        End While

        Dim o0() As GraphicsObject = m_CompositionRender.Objects
        'add tick
        If o0.Length > 0 Then
            'move all the objects.
            Select Case Direction
                ' Speed is applied once per tick and is not scaled by elapsed time.
                Case GraphicsTickerDirection.Right
                    For Each g As GraphicsObject In o0
                        g.X += Speed
                    Next
                Case GraphicsTickerDirection.Top
                    For Each g As GraphicsObject In o0
                        g.Y -= Speed
                    Next
                Case GraphicsTickerDirection.Bottom
                    For Each g As GraphicsObject In o0
                        g.Y += Speed
                    Next
                Case Else
                    For Each g As GraphicsObject In o0
                        g.X -= Speed
                    Next
            End Select

            For Each g As GraphicsObject In o0
                If IsObjectPositionCompleted(g, fLength) Then
                    ' In Replace mode a piece that has fully left is sent to the back of the
                    ' queue instead of being disposed, which is what makes the content loop.
                    ' In Add mode it is only removed.
                    If Type = GraphicsTickerType.Replace Then
                        m_CompositionRender.Remove(g, True, True)

                        SyncLock m_Queue
                            m_Queue.Enqueue(g)
                        End SyncLock
                    Else
                        m_CompositionRender.Remove(g, False, True)
                    End If
                End If
            Next

            Invalidate(InvalidatedType.Render)
        End If
    End Sub

    Private Sub m_Clock_FrameTick(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_Clock.FrameTick
        ' TryEnter skips this frame while a reset or clock restart holds m_Lock, so frames are
        ' dropped rather than waiting behind it.
        If Threading.Monitor.TryEnter(m_Lock) Then
            Try
                If m_Clock IsNot Nothing Then
                    Tick()
                End If
            Finally
                Threading.Monitor.Exit(m_Lock)
            End Try
        End If
    End Sub

    Private Sub m_Clock_ClockRestart(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_Clock.ClockRestart
        ' Outside Replace mode the displayed pieces are moved into the queue and the whole
        ' queue is then disposed, leaving the ticker empty. Replace mode clears everything and
        ' rebuilds from the template.
        SyncLock m_Lock
            If m_Clock IsNot Nothing Then
                If IsReplace() = False Then
                    ResetTicker(False)
                    ClearQueue()
                Else
                    ResetTicker(True)
                End If
            End If
        End SyncLock
    End Sub

#End Region

#Region "Overrides"

    Protected Overrides Sub SetTextData(ByVal value As String)
        MyBase.SetTextData(value)

        ' The template takes the new text before the reset so rebuilt pieces use it. The reset
        ' clears queued and displayed pieces in either mode.
        UpdateTemplateFromTextProperty()
        UpdateDataReplace(Nothing)
        GetProperty(TEXT_PROPERTY).SetAsDefault()

    End Sub

    ''' <summary>
    ''' Text reaches the ticker only through SetTextData and data items; this override does
    ''' nothing.
    ''' </summary>
    Protected Overrides Sub SetText(ByVal value As String)
        'text is implemented through the data.
        Return
    End Sub

    Protected Overrides Sub OnPropertyChanged(ByVal e As GraphicsPropertyEventArgs)
        Select Case e.Property.Name
            Case DIMENSIONS_PROPERTY
                'when the ticker is re-sized, the size of the composition must change
                'as well.
                m_CompositionRender.Resize(New GraphicsSize(CInt(Width), CInt(Height)))

            Case DIRECTION_PROPERTY
                'when the ticker direction is changed - we should pull all the text
                'items in queue and re-format them for the new direction.
                ResetTickerAsync(True)
            Case TEMPLATE_PROPERTY
                ' The reference check keeps a reassignment of the same template from resetting
                ' the ticker. Text is synced before the data items are rebuilt, and the
                ' display is cleared last.
                If Object.ReferenceEquals(e.Property.Value, m_Template) = False Then
                    m_Template = CType(e.Property.Value, GraphicsObject)

                    UpdateTextPropertyFromTemplate()
                    UpdateDataItems()
                    ResetTickerAsync(True)
                End If
            Case TYPE_PROPERTY
                ' Switching to Replace clears the display and refills it from the template.
                If e.Property.Value = GraphicsTickerType.Replace Then
                    UpdateDataReplace(Nothing)
                End If
        End Select

        MyBase.OnPropertyChanged(e)
    End Sub

#End Region

#Region "IDisposable Support"
    ' IDisposable

    Protected Overrides Sub DisposeInternal()
        ' Setting the WithEvents field to Nothing detaches both clock handlers, and a handler
        ' that takes the lock after this sees Nothing and does nothing.
        m_Clock = Nothing
        SyncLock m_Lock
            MyBase.DisposeInternal()

            If m_CompositionRender IsNot Nothing Then
                m_CompositionRender.Dispose()
                m_CompositionRender = Nothing
            End If

            If m_Queue IsNot Nothing Then
                ClearQueue()
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Queued pieces belong to the ticker and are disposed here, not merely dropped.
    ''' </summary>
    Private Sub ClearQueue()
        SyncLock m_Queue
            While m_Queue.Count > 0
                m_Queue.Dequeue.Dispose()
            End While
        End SyncLock
    End Sub
#End Region
End Class
