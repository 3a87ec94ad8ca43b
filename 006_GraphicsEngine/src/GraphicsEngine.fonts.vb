''' <summary>
''' Font descriptors and a cached list of rendered font-name previews. GraphicsFontBase holds a
''' family and stretch and derives a display name from them. GraphicsFont adds name, weight and
''' style, and the sorter orders fonts by display name. GraphicsFontDisplayList takes its fonts from
''' the device. On the first EnsureRender it draws each display name twice, dark on white and light
''' on black, into a one-row render target and copies each result into its own surface. Entry q of
''' each cache therefore matches Fonts(q), and GetSurface and GetSurfaceInverted are only valid
''' after EnsureRender.
''' </summary>
Public Class GraphicsFont
    Inherits GraphicsFontBase
    Private m_Name As String
    Private m_Weight As GraphicsFontWeight
    Private m_Style As GraphicsFontStyle

    Public Sub New(ByVal szFamilyName As String, ByVal szName As String, ByVal iWeight As GraphicsFontWeight, ByVal iStyle As GraphicsFontStyle, ByVal iStretch As GraphicsFontStretch)
        MyBase.New(szFamilyName, iStretch)
        m_Name = szName
        m_Weight = iWeight
        m_Style = iStyle
    End Sub

    Public ReadOnly Property Name() As String
        Get
            Return m_Name
        End Get
    End Property

    ''' <summary>
    ''' Exposes the weight enum as its underlying integer value, unlike Style, which keeps its enum
    ''' type.
    ''' </summary>
    Public ReadOnly Property Weight() As Integer
        Get
            Return CInt(m_Weight)
        End Get
    End Property

    Public ReadOnly Property Style() As GraphicsFontStyle
        Get
            Return m_Style
        End Get
    End Property
End Class

Public Class GraphicsFontBase
    Private m_FamilyName As String
    Private m_Stretch As GraphicsFontStretch
    Private m_DisplayName As String

    Public Sub New(ByVal szFamilyName As String, ByVal sStretch As GraphicsFontStretch)
        m_FamilyName = szFamilyName
        m_Stretch = sStretch
        m_DisplayName = GetDisplayName(m_FamilyName, m_Stretch)
    End Sub

    Public ReadOnly Property FamilyName() As String
        Get
            Return m_FamilyName
        End Get
    End Property

    Public ReadOnly Property Stretch() As GraphicsFontStretch
        Get
            Return m_Stretch
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String
        Get
            Return m_DisplayName
        End Get
    End Property

    ''' <summary>
    ''' Searches linearly for an exact display-name match. When nothing matches it builds a new
    ''' Normal-stretch font whose family name is the display name itself, so a caller always gets a
    ''' usable font.
    ''' </summary>
    Public Shared Function GetFontByDisplayName(ByVal szDisplayName As String, ByVal f() As GraphicsFontBase) As GraphicsFontBase
        For Each ft As GraphicsFontBase In f
            If ft.DisplayName = szDisplayName Then Return ft
        Next
        Return New GraphicsFontBase(szDisplayName, GraphicsFontStretch.Normal)
    End Function

    ''' <summary>
    ''' Appends the stretch's enum member name after a space, except for Normal and Undefined, which
    ''' leave the family name alone. Fonts in one family with different stretches therefore get
    ''' distinct display names.
    ''' </summary>
    Public Shared Function GetDisplayName(ByVal szFamilyName As String, ByVal iStretch As GraphicsFontStretch) As String
        If iStretch <> GraphicsFontStretch.Normal And iStretch <> GraphicsFontStretch.Undefined Then
            Return szFamilyName & " " & iStretch.ToString
        Else
            Return szFamilyName
        End If
    End Function
End Class

Public Class GraphicsFontBaseSorter
    Implements IComparer(Of GraphicsFontBase)

    Public Function Compare(ByVal x As GraphicsFontBase, ByVal y As GraphicsFontBase) As Integer Implements System.Collections.Generic.IComparer(Of GraphicsFontBase).Compare
        ' Uses String.Compare's default culture-sensitive, case-sensitive ordering on display
        ' names.
        Return String.Compare(x.DisplayName, y.DisplayName)
    End Function
End Class

Public Class GraphicsFontDisplayList
    Inherits GraphicsBase

    ''' <summary>
    ''' Starts as an empty array so Count is 0 rather than failing; the constructor then replaces it
    ''' with the device's font list.
    ''' </summary>
    Private m_Fonts() As GraphicsFontBase = New GraphicsFontBase() {}
    Private m_Composition As GraphicsCompositionRenderBase
    Private m_Device As GraphicsDevice
    ''' <summary>
    ''' One preview row is this many units tall, and both the render target height and the text
    ''' layout height use it.
    ''' </summary>
    Public Const ITEM_HEIGHT As Single = 30
    Private Const PADDING As Single = 4
    Private m_RenderTarget As GraphicsSurface
    Private m_Size As GraphicsSize
    ''' <summary>
    ''' Black-on-white previews, appended in font order so index q belongs to m_Fonts(q).
    ''' </summary>
    Private m_Cache As New List(Of GraphicsSurface)
    ''' <summary>
    ''' White-on-black previews, in the same order as m_Cache.
    ''' </summary>
    Private m_CacheInv As New List(Of GraphicsSurface)
    Private m_Rendered As Boolean = False

    Public ReadOnly Property Count() As Integer
        Get
            Return m_Fonts.Count
        End Get
    End Property

    Public ReadOnly Property Fonts() As GraphicsFontBase()
        Get
            Return m_Fonts
        End Get
    End Property

    Public Sub New(ByVal dev As GraphicsDevice, ByVal sz As GraphicsSize)
        m_Device = dev
        m_Size = sz
        m_Fonts = m_Device.GetDisplayFonts
    End Sub

    ''' <summary>
    ''' Indexes the cache directly, so it throws if called before EnsureRender has filled it or with
    ''' a position outside the font list.
    ''' </summary>
    Public Function GetSurface(ByVal position As Integer) As GraphicsSurface
        Return m_Cache(position)
    End Function

    Public Function GetSurfaceInverted(ByVal position As Integer) As GraphicsSurface
        Return m_CacheInv(position)
    End Function

    ''' <summary>
    ''' Runs RenderCache through the graphics dispatcher. The flag stops later calls from rendering
    ''' again and appending a second set of surfaces to the caches.
    ''' </summary>
    Public Sub EnsureRender()
        If Not m_Rendered Then
            GraphicsDispatcher.Current.Invoke(AddressOf RenderCache)
            m_Rendered = True
        End If
    End Sub

    Private Sub RenderCache()
        Initialize()
        ' Initialize must run first, because the render target it creates sets the size of every
        ' cached surface.
        Dim ctx As GraphicsContext = m_Device.GetContext

        Dim propSurface As New GraphicsSurfaceProperties
        propSurface.Size = m_RenderTarget.Size
        ' Each cached surface has the render target's size but is created as a Read surface; it
        ' receives copies and is never drawn into directly.
        propSurface.Type = GraphicsSurfaceType.Read

        Using brushName As New GraphicsBrush(m_Composition), _
        strokeStyleName As New GraphicsStrokeStyle(m_Composition), _
        fillName As New GraphicsBrush(m_Composition)
            fillName.Type = GraphicsBrushType.Color

            ' One text property set serves every font. Only the family, stretch and fill colour
            ' change inside the loop, and the layout box is one row wide by ITEM_HEIGHT.
            Dim propText As New GraphicsTextProperties("Arial", _
                        18, _
                        GraphicsFontWeight.Regular, _
                        GraphicsFontStyle.Normal, _
                        GraphicsFontStretch.Normal, _
                        brushName, _
                        strokeStyleName, _
                        0, _
                        fillName, _
                        m_RenderTarget.Size.Width, _
                        ITEM_HEIGHT)

            propText.IgnoreOverhang = True

            For q As Integer = 0 To m_Fonts.Length - 1
                Dim f As GraphicsFontBase = m_Fonts(q)
                propText.FontFamily = f.FamilyName
                propText.FontStretch = f.Stretch

                ' The fill is reset to black on every pass because the inverted half of the
                ' previous pass left it white.
                fillName.Color = ColorF.Black

                Using txt As GraphicsText = m_Device.CreateText(propText)
                    txt.Text = f.DisplayName

                    Dim srfFont As GraphicsSurface = m_Device.CreateSurface(propSurface)

                    ' The shared render target still holds the previous font's preview, so it is
                    ' cleared before each drawing.
                    ctx.Clear(m_RenderTarget, ColorF.White)

                    ctx.BeginRender(m_RenderTarget)
                    ctx.DrawText(txt, PADDING, PADDING)
                    ctx.EndRender()

                    ' The pixels are copied out because the next font reuses and overwrites the
                    ' render target.
                    ctx.CopySurface(m_RenderTarget, srfFont)

                    m_Cache.Add(srfFont)
                End Using

                ' The same text is drawn again in white on black to produce the inverted preview.
                fillName.Color = ColorF.White

                Using txt As GraphicsText = m_Device.CreateText(propText)
                    txt.Text = f.DisplayName

                    Dim srfFont As GraphicsSurface = m_Device.CreateSurface(propSurface)

                    ctx.Clear(m_RenderTarget, ColorF.Black)

                    ctx.BeginRender(m_RenderTarget)
                    ctx.DrawText(txt, PADDING, PADDING)
                    ctx.EndRender()

                    ctx.CopySurface(m_RenderTarget, srfFont)

                    m_CacheInv.Add(srfFont)
                End Using
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Creates the composition and the one-row render target once, with the list's width and
    ''' ITEM_HEIGHT as height. A later call finds the composition set and does nothing.
    ''' </summary>
    Private Sub Initialize()
        If m_Composition Is Nothing Then
            m_Composition = New GraphicsComposition(m_Device, m_Size)

            Dim pp As New GraphicsSurfaceProperties
            pp.Type = GraphicsSurfaceType.RenderTarget
            pp.Size = New GraphicsSize(m_Size.Width, ITEM_HEIGHT)
            m_RenderTarget = m_Device.CreateSurface(pp)
        End If
    End Sub

    ''' <summary>
    ''' Disposes the render target, every cached surface and the composition, then nulls them so a
    ''' repeated call skips them.
    ''' </summary>
    Protected Overrides Sub DisposeInternal()
        If m_RenderTarget IsNot Nothing Then
            m_RenderTarget.Dispose()
            m_RenderTarget = Nothing
        End If
        If m_Cache IsNot Nothing Then
            For Each s As GraphicsSurface In m_Cache
                s.Dispose()
            Next
            m_Cache = Nothing
        End If
        If m_CacheInv IsNot Nothing Then
            For Each s As GraphicsSurface In m_CacheInv
                s.Dispose()
            Next
            m_CacheInv = Nothing
        End If
        If m_Composition IsNot Nothing Then
            m_Composition.Dispose()
            m_Composition = Nothing
        End If
        m_Device = Nothing
        MyBase.DisposeInternal()
    End Sub
End Class
