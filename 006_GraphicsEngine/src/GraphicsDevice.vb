''' <summary>
''' Abstract factory for every device resource: surfaces, bitmaps, text, brushes, effects, shapes,
''' swap chains and vertex buffers. It also gives access to the context, the fonts and the user
''' interface. The constructor makes a bitmap cache bound to this device, registers it through
''' AddDisp, stores the frame rate and sets quality to High, which subclasses can change through
''' m_Quality. GetDisplayFonts builds its list once and caches it: it keeps only the first font for
''' each DisplayName, makes a GraphicsFontBase from that font's family and stretch, and sorts the
''' list with GraphicsFontBaseSorter. Later calls return the same cached array. NEAR, CENTER and FAR
''' are the depth values 0, 1 and 2.
''' </summary>
Public MustInherit Class GraphicsDevice
   Inherits GraphicsBase

   Public Const NEAR As Single = 0
   Public Const FAR As Single = 2
   Public Const CENTER As Single = 1

   Private m_BitmapCache As GraphicsBitmapCache
   Private m_FPS As GraphicsRational
   Protected m_Quality As GraphicsQuality
   Private m_DisplayFonts() As GraphicsFontBase

   Public MustOverride Function CreateSurface(ByVal props As GraphicsSurfaceProperties) As GraphicsSurface
   Public MustOverride Function CreateVertexBuffer(ByVal v As GraphicsVertexDescription) As GraphicsVertexBufferResource
   Public MustOverride Function CreateTransform(ByVal props As GraphicsTransformProperties) As GraphicsTransformResource
   Public MustOverride Function GetContext() As GraphicsContext
   Public MustOverride Function CreateBitmap(ByVal filename As String) As GraphicsBitmapResource
   Public MustOverride Function CreateBitmap(ByVal filename As String, ByVal s As IO.Stream) As GraphicsBitmapResource
   Public MustOverride Function CreateText(ByVal props As GraphicsTextProperties) As GraphicsText
   Public MustOverride Function CreateBrush(ByVal props As GraphicsBrushProperties) As GraphicsBrushResource
   Public MustOverride Function CreateSwapChain(ByVal w As GraphicsWindow) As GraphicsSwapChain
   Public MustOverride Function CreateStrokeStyle(ByVal props As GraphicsStrokeStyleProperties) As GraphicsStrokeStyleResource
   Public MustOverride Function CreateEffect(ByVal props As GraphicsEffectProperties) As GraphicsEffectResource
   Public MustOverride Function CreateBitmap(ByVal s As GraphicsSurface) As GraphicsBitmapResource
   Public MustOverride Function CreateEffectsSurface(ByVal s As GraphicsSurface) As GraphicsEffectSurface
   Public MustOverride Function GetFontFamilyNames() As String()
   Public MustOverride Function GetFonts() As GraphicsFont()
   Public MustOverride Function CreateTextVertex(ByVal props As GraphicsTextPropertiesBase, ByVal text As String) As GraphicsVertexDescription
   Public MustOverride Function GetUserInterface() As GraphicsUserInterface
   Public MustOverride Function CreateShape(ByVal props As GraphicsShapeProperties) As GraphicsShapeResource
   Public MustOverride Function CreateBitmap(ByVal props As GraphicsBitmapGeneratorProperties) As GraphicsBitmapResource

   Public ReadOnly Property BitmapCache() As GraphicsBitmapCache
      Get
         Return m_BitmapCache
      End Get
   End Property

   Public ReadOnly Property FrameRate() As GraphicsRational
      Get
         Return m_FPS
      End Get
   End Property

   Public ReadOnly Property Quality() As GraphicsQuality
      Get
         Return m_Quality
      End Get
   End Property

   Public Sub New(ByVal fps As GraphicsRational)
      m_BitmapCache = New GraphicsBitmapCache(Me)

      m_FPS = fps
      m_Quality = GraphicsQuality.High

      AddDisp(m_BitmapCache)
   End Sub

   Public Function GetDisplayFonts() As GraphicsFontBase()
      If m_DisplayFonts Is Nothing Then
         Dim l As New List(Of GraphicsFontBase)
         Dim ll As New List(Of String)
         For Each rf In GetFonts()
            If Not ll.Contains(rf.DisplayName) Then
               l.Add(New GraphicsFontBase(rf.FamilyName, rf.Stretch))
               ll.Add(rf.DisplayName)
            End If
         Next

         l.Sort(New GraphicsFontBaseSorter)

         m_DisplayFonts = l.ToArray
      End If

      Return m_DisplayFonts
   End Function
End Class
