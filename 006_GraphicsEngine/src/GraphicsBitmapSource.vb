''' <summary>
''' Exposes a bitmap whose frames load on demand from the device's bitmap cache, one frame at a time
''' serving as the resource. CreateResource returns the current frame or starts a single cache
''' request for Source. _BitmapCallback installs the result through SetSource, which also reselects
''' the frame. UpdatePosition maps Position in 0..1 to a frame, either proportionally or by stepping
''' from the previous position. Every instance sits in a shared registry so ResetAll can reload all
''' users of a source, and m_Updating marks internal Source writes that must keep frames.
''' </summary>
<GraphicsXMLAttribute("Bitmap", True)>
Public Class GraphicsBitmapSource
    Inherits GraphicsBitmap
    ''' <summary>
    ''' Filled by the constructor and emptied in DisposeInternal, guarded by m_InstanceLock.
    ''' </summary>
    Private Shared m_Instances As New List(Of GraphicsBitmapSource)
    Private Shared m_InstanceLock As New GraphicsLock

    Public Const SOURCE_PROPERTY As String = "Source"
    Public Const POSITION_PROPERTY As String = "Position"
    Public Const POSITION_MODE_PROPERTY As String = "PositionMode"


    ''' <summary>
    ''' Keeps at most one cache request outstanding; cleared by a successful callback or an outside
    ''' Source change.
    ''' </summary>
    Private m_PendingRequest As Boolean = False
    Private m_Frames As GraphicsBitmapResource()
    Private m_Frame As Integer = 0
    ''' <summary>
    ''' True while this class writes Source itself, telling OnPropertyChanged not to drop frames or
    ''' reset request flags.
    ''' </summary>
    Private m_Updating As Boolean = False
    Private m_FramesSync As New Object
    Public Event SourceChanged(ByVal sender As Object, ByVal e As EventArgs)


#Region "Instances"

    Private Shared Sub AddInstance(ByVal src As GraphicsBitmapSource)
        SyncLock m_InstanceLock
            m_Instances.Add(src)
        End SyncLock

    End Sub
    Private Shared Sub RemoveInstance(ByVal src As GraphicsBitmapSource)
        SyncLock m_InstanceLock
            If m_Instances.Contains(src) Then
                m_Instances.Remove(src)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Matching instances are blanked under the registry lock and reassigned after it is released;
    ''' that outside write clears their request flags, so each asks the cache again on its next
    ''' CreateResource.
    ''' </summary>
    Public Shared Sub ResetAll(ByVal src As String)
        Dim r As New List(Of GraphicsBitmapSource)
        SyncLock m_InstanceLock

            For Each f As GraphicsBitmapSource In m_Instances
                If f.Source = src Then
                    f.ClearSource()
                    r.Add(f)
                End If
            Next
        End SyncLock
        For Each f As GraphicsBitmapSource In r
            f.Source = src
        Next
    End Sub

#End Region

    Protected Sub OnSourceChanged()
        RaiseEvent SourceChanged(Me, EventArgs.Empty)
    End Sub
    ''' <summary>
    ''' The clone registers itself and loads frames through its own request rather than sharing
    ''' these.
    ''' </summary>
    Public Overrides Function Clone() As Object
        Dim f As New GraphicsBitmapSource(m_Composition)
        f.Source = Me.Source
        f.Position = Position
        f.PositionMode = PositionMode
        Return f
    End Function
    Public ReadOnly Property NativeSize() As GraphicsSize
        Get
            If Not m_Frames Is Nothing AndAlso m_Frames.Length > 0 Then
                Return m_Frames(0).Size
            End If
            Return GraphicsSize.Empty
        End Get
    End Property

    Public Property Source() As String
        Get
            Return GetProperty(SOURCE_PROPERTY).Value
        End Get
        Set(ByVal value As String)
            GetProperty(SOURCE_PROPERTY).Value = value

        End Set
    End Property

    Public Property Position() As Single
        Get
            Return GetProperty(POSITION_PROPERTY).Value
        End Get
        Set(ByVal value As Single)
            GetProperty(POSITION_PROPERTY).Value = value


        End Set
    End Property

    Public Property PositionMode() As GraphicsBitmapPositionMode
        Get
            Return GetProperty(POSITION_MODE_PROPERTY).Value
        End Get
        Set(ByVal value As GraphicsBitmapPositionMode)
            GetProperty(POSITION_MODE_PROPERTY).Value = value


        End Set
    End Property
    ''' <summary>
    ''' Until the callback installs frames this returns Nothing. With an empty Source the pending
    ''' flag is still set, so nothing is requested until Source changes.
    ''' </summary>
    Protected Overrides Function CreateResource() As GraphicsResource
        SyncLock m_FramesSync
            Dim f As GraphicsBitmapResource() = m_Frames
            If Not f Is Nothing AndAlso Not f(m_Frame) Is Nothing Then
                Return f(m_Frame)
            End If
        End SyncLock


        If Not m_PendingRequest Then
            m_PendingRequest = True

            Dim s As String = Source
            If Not String.IsNullOrEmpty(s) Then

                m_Composition.Device.BitmapCache.RequestResource( _
                s, AddressOf _BitmapCallback)
            End If

        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Results for a source that is no longer current are dropped. A Nothing result marks failure
    ''' but leaves the request pending, so no retry happens until Source changes.
    ''' </summary>
    Private Sub _BitmapCallback(ByVal source As String, ByVal bitmaps() As GraphicsBitmapResource)
        If source = Me.Source Then
            SetSource(source, bitmaps)
            If Not bitmaps Is Nothing Then
                m_PendingRequest = False
                m_FailedRequest = False
            Else
                m_FailedRequest = True
            End If

        End If
    End Sub
    Private m_FailedRequest As Boolean = False
    Public ReadOnly Property Pending() As Boolean
        Get
            Return m_PendingRequest
        End Get
    End Property

    ''' <summary>
    ''' Polls every 50 ms until frames arrive (True), or the request fails or time runs out (False);
    ''' a timeout of zero or less returns False at once.
    ''' </summary>
    Public Function WaitForImage(ByVal timeoutMilliseconds As Integer) As Boolean
        Dim sw As Stopwatch = Stopwatch.StartNew
        While sw.ElapsedMilliseconds < timeoutMilliseconds
            Dim f As GraphicsBitmapResource() = m_Frames
            If Not f Is Nothing AndAlso f.Length > 0 Then
                Return True
            End If
            If m_FailedRequest Then
                Return False
            End If
            System.Threading.Thread.Sleep(50)

        End While
        Return False

    End Function


    Protected Overrides Sub DisposeInternal()

        ClearFrames()

        RemoveInstance(Me)

        MyBase.DisposeInternal()
    End Sub


    ''' <summary>
    ''' Frames go back to the bitmap cache only when the composition, device and cache all exist; a
    ''' zero-length array is left in place.
    ''' </summary>
    Private Sub ClearFrames()
        SyncLock m_FramesSync
            If Not m_Frames Is Nothing AndAlso m_Frames.Length > 0 Then
                If Not m_Composition Is Nothing AndAlso Not m_Composition.Device Is Nothing AndAlso Not m_Composition.Device.BitmapCache Is Nothing Then
                    m_Composition.Device.BitmapCache.ReturnResources(m_Frames)
                End If

                m_Frame = 0
                m_Frames = Nothing
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Empties Source under m_Updating, so the request flags keep their values.
    ''' </summary>
    Public Sub ClearSource()
        ClearFrames()
        m_Updating = True
        Me.Source = ""
        m_Updating = False
    End Sub

    ''' <summary>
    ''' Source is written under m_Updating so the write keeps the new frames; notification goes
    ''' through the base handler, bypassing this class's override, then SourceChanged.
    ''' </summary>
    Public Sub SetSource(ByVal szSource As String, ByVal bitmaps() As GraphicsBitmapResource)

        ClearFrames()

        m_Updating = True
        Source = szSource
        m_Updating = False
        m_Frames = bitmaps


        UpdatePosition()
        Invalidate()
        MyBase.OnPropertyChanged(New GraphicsPropertyEventArgs(GetProperty(SOURCE_PROPERTY)))
        OnSourceChanged()
    End Sub

    Public Sub New(ByVal c As GraphicsCompositionBase)
        MyBase.New(c)

        AddInstance(Me)
        AddProperty(SOURCE_PROPERTY, "")
        AddProperty(POSITION_PROPERTY, CType(0, Single))
        AddProperty(POSITION_MODE_PROPERTY, GraphicsBitmapPositionMode.Stretched)

        GetProperty(POSITION_PROPERTY).StaticOnly = True

    End Sub

    Private Sub UpdatePosition()
        Dim f As GraphicsBitmapResource() = m_Frames
        If Not f Is Nothing Then
            Dim posMode As GraphicsBitmapPositionMode = PositionMode
            Dim p As GraphicsProperty = GetProperty(POSITION_PROPERTY)
            Dim pos As Single = p.Value
            ' Values above 1 wrap to 0 rather than clamp to 1.
            If pos < 0 Then
                pos = 0
            End If
            If pos > 1 Then
                pos = 0
            End If
            If pos <> p.Value Then
                p.SetValue(pos, p.CurrentChangeSource, False)
            End If

            Dim fi As Integer = 0
            If pos > 0 Then
                If posMode = GraphicsBitmapPositionMode.Stretched Then
                    ' The Single-to-Integer conversion rounds to even: 5 frames at 0.5 give 4 *
                    ' 0.5 = frame 2, and 0.875 gives 3.5, which becomes frame 4.
                    fi = (f.Length - 1) * pos

                Else
                    ' Steps one frame back or forward as Position fell or rose; Loop wraps past
                    ' the last frame to 0, while other modes are capped by the clamp below.
                    Dim pf As Single = p.PreviousValue
                    If pf > pos Then
                        fi = m_Frame - 1
                    ElseIf pf < pos Then
                        fi = m_Frame + 1
                        If posMode = GraphicsBitmapPositionMode.Loop AndAlso fi >= f.Length Then
                            fi = 0
                        End If
                    End If
                End If
                If fi < 0 Then
                    fi = 0
                End If

                If fi >= f.Length Then
                    fi = f.Length - 1
                End If
            End If
            If fi <> m_Frame Then
                m_Frame = fi
                Invalidate()

            End If
        End If


    End Sub

    Public ReadOnly Property FrameCount() As Integer
        Get
            Dim f As GraphicsBitmapResource() = m_Frames
            If Not f Is Nothing Then
                Return f.Length
            End If
            Return 0
        End Get
    End Property
    ''' <summary>
    ''' An outside Source change drops frames and clears both request flags; Position changes
    ''' reselect the frame.
    ''' </summary>
    Protected Overrides Sub OnPropertyChanged(ByVal e As GraphicsPropertyEventArgs)
        Dim p As GraphicsProperty = e.Property
        If p.Name = SOURCE_PROPERTY Then
            If Not m_Updating Then
                ClearFrames()
                m_FailedRequest = False
                m_PendingRequest = False
            End If

        ElseIf p.Name = GraphicsBitmapSource.POSITION_PROPERTY Then
            UpdatePosition()
        End If
        MyBase.OnPropertyChanged(e)
    End Sub
    Public Overrides Function ToString() As String
        Return Source
    End Function
End Class
