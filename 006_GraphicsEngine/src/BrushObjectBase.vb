''' <summary>
''' Base for shapes painted with a fill brush: it registers a Fill property, keeps it mirrored into
''' the object's data items, and applies incoming data back to the brush. The constructor adds Fill,
''' assigns a new brush and only then calls CreateData with the Hidden flag, so every use of m_Data
''' is checked for Nothing. Changes to Fill go through OnPropertyChanged, which lazily creates a
''' bitmap or colour data item to match the brush type and pushes the current colour out.
''' OnProcessData runs the other way, passing pending items to the bitmap data and then to
''' ProcessColorData.
''' </summary>
Public MustInherit Class BrushObjectBase
    Inherits GraphicsObject
    Implements IGraphicsFill

    Public Const FILL_PROPERTY As String = "Fill"
    Public Const FILL_DATA As String = "Fill.Bitmap"
    Public Const FILL_COLOR_DATA As String = "Fill.Color"

    Private m_FillData As GraphicsDataBitmap
    Private m_ColorData As IGraphicsDataItem

    Public Sub New(ByVal c As GraphicsCompositionBase)
        MyBase.New(c)
        AddProperty(FILL_PROPERTY, GetType(GraphicsBrush))
        Me.Fill = New GraphicsBrush(c)
        CreateData(GraphicsDataFlags.Hidden)
    End Sub

    Private Sub CreateFillData()
        If m_FillData Is Nothing Then
            ' Runs at most once. The bitmap data is bound to the brush's own Bitmap property and
            ' given Nothing as its last argument, where ImageObject passes Me.
            m_FillData = New GraphicsDataBitmap(m_Data, Me.Fill.GetProperty("Bitmap"), FILL_DATA, Nothing)
        End If
    End Sub

    Private Sub CreateColorData()
        ' Text objects never get a colour data item. The item is also skipped until m_Data exists,
        ' so a call before CreateData creates nothing.
        If m_ColorData Is Nothing AndAlso Not m_Data Is Nothing AndAlso Not TypeOf Me Is TextObjectBase Then
            Dim xfill As GraphicsBrush = Me.Fill
            If Not xfill Is Nothing Then
                m_ColorData = m_Data.Add(FILL_COLOR_DATA, GraphicsDataType.Color, Nothing, Nothing, Me, xfill.Color.ToString)
            End If
        End If
    End Sub

    Private Sub ProcessColorData(ByVal i() As IGraphicsDataItem)
        If Not i Is Nothing Then
            For Each xi As IGraphicsDataItem In i
                ' Incoming names carry the object name as a prefix. An object named "Box1" reacts
                ' only to "Box1.Fill.Color", and Exit For stops after the first such item.
                If xi.Name = Me.Name & ".Fill.Color" Then
                    Try
                        Dim c As ColorF = Me.Fill.Color
                        c.FromHTMLRGBA(xi.Value)
                        ' A parsed value equal to the current fill is not assigned again; it is
                        ' logged as invalid or unchanged. A parse that throws is logged
                        ' separately, and neither case stops processing.
                        If c <> Me.Fill.Color Then
                            Me.Fill.Color = c
                        Else
                            GraphicsLogging.WriteWarning("InvalidOrUnchangedColor: " & xi.Value, xi.Name)
                        End If
                    Catch ex As Exception
                        GraphicsLogging.WriteWarning("InvalidColor: " & xi.Value, xi.Name)
                    End Try
                    Exit For
                End If
            Next
        End If
    End Sub

    <System.ComponentModel.Category("Brush")>
    Public Property Fill() As GraphicsBrush
        Get
            Return GetProperty(FILL_PROPERTY).Value
        End Get
        Set(ByVal value As GraphicsBrush)
            GetProperty(FILL_PROPERTY).Value = value
        End Set
    End Property

    Public Property FillType() As GraphicsBrushType Implements IGraphicsFill.FillType
        Get
            ' With no brush the getter reports Color and the setter does nothing, so FillType
            ' never throws on a missing Fill.
            If Not Me.Fill Is Nothing Then
                Return Me.Fill.Type
            Else
                Return GraphicsBrushType.Color
            End If
        End Get
        Set(ByVal value As GraphicsBrushType)
            If Not Me.Fill Is Nothing Then
                Me.Fill.Type = value
            End If
        End Set
    End Property

    Protected Overrides Sub OnPropertyChanged(ByVal e As GraphicsPropertyEventArgs)
        If e.Property.Name = FILL_PROPERTY Then
            ' Only the data item for the current brush type is created. A bitmap item made earlier
            ' stays, and is still updated after the brush is switched back to a colour.
            If Me.Fill.Type = GraphicsBrushType.Bitmap Then
                CreateFillData()
            ElseIf (Me.Fill.Type = GraphicsBrushType.Color) Then
                CreateColorData()
            End If
            If Not m_FillData Is Nothing Then
                m_FillData.Update()
            End If
            If Not m_Data Is Nothing Then
                ' The colour is always written as HTML RGBA, the same format ProcessColorData
                ' reads back.
                m_Data.UpdateValue(FILL_COLOR_DATA, Me.Fill.Color.ToHTMLRGBA)
            End If
            Invalidate(InvalidatedType.Render)
        End If
        MyBase.OnPropertyChanged(e)
    End Sub

    ''' <summary>
    ''' Pending bitmap items are handled before colour items, and both run before the base class
    ''' sees the data.
    ''' </summary>
    Protected Overrides Sub OnProcessData(i() As IGraphicsDataItem)
        If Not m_FillData Is Nothing Then
            m_FillData.ProcessPending(i)
        End If
        ProcessColorData(i)
        MyBase.OnProcessData(i)
    End Sub

    Public Overrides Function GenerateColor() As ColorF
        Return Me.Fill.Color
    End Function
End Class
