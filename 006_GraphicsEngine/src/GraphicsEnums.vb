' The engine's enumerations. Where another part names a value differently, that name is an alias
' with the same value, declared before the engine's own name so that the value's name (ToString,
' saved XML) reads as the engine's. Names a part uses for a value of its own get their own value.

''' <summary>
''' Page1 to Page10 are consecutive, so Page1 + i is page i + 1.
''' </summary>
Public Enum GraphicsEventType
    [Stop] = 0
    None = 0
    TransitionIn = 1
    TransitionOut = 2
    Page1 = 3
    Page2 = 4
    Page3 = 5
    Page4 = 6
    Page5 = 7
    Page6 = 8
    Page7 = 9
    Page8 = 10
    Page9 = 11
    Page10 = 12
    Continuous = 13
    DataChangeIn = 14
    DataChangeOut = 15
End Enum

Public Enum GraphicsAnimationBuilderType
    Fixed
    Continuous
End Enum

Public Enum GraphicsAnimationAction
    None
    Hold
End Enum

Public Enum GraphicsInterpolation
    Linear
    BounceIn
    BounceOut
End Enum

Public Enum GraphicsDirection
    Left
    Right
    Top
    Bottom
    TopLeft
    TopRight
    BottomLeft
    BottomRight
    Center
End Enum

Public Enum GraphicsAxis
    X
    Y
    Both
End Enum

Public Enum GraphicsAnchor
    TopLeft
    TopCenter
    TopRight
    MiddleLeft
    MiddleCenter
    MiddleRight
    BottomLeft
    BottomCenter
    BottomRight
End Enum

Public Enum GraphicsAlign
    Left
    Center
    Right
    Top
    Middle
    Bottom
End Enum

Public Enum GraphicsDock
    Fill
    Top
    Left
    Right
    Bottom
End Enum

Public Enum GraphicsAlignmentMode
    None
    Location
    TopLeftSize
    TopSize
    TopRightSize
    LeftSize
    RightSize
    BottomLeftSize
    BottomSize
    BottomRightSize
End Enum

Public Enum GraphicsCommandKey
    Up
    Down
    Left
    Right
    Delete
End Enum

Public Enum GraphicsCursor
    [Default]
    SizeNWSE
    SizeNS
    SizeNESW
    SizeWE
End Enum

Public Enum GraphicsClipboardType
    None
    Text
    Objects
    Properties
End Enum

''' <summary>
''' PropertyValue is 0: a change recorded for a property sets no type.
''' </summary>
Public Enum GraphicsEditorChangeType
    PropertyValue = 0
    AddObject
    NewObject = AddObject
    RemoveObject
    UpdateObject
    MoveObject
    ChangeObject
    RenameObject
End Enum

Public Enum GraphicsEditorChangeStoryboardType
    Add
    Remove
    Update
End Enum

Public Enum GraphicsDataType
    Text
    Image
    Color
End Enum

<Flags()>
Public Enum GraphicsDataFlags
    None = 0
    Hidden = 1
    IgnoreChange = 2
    NoEvents = 4
    IgnoreInterpolateEvents = 4
    Visible = 8
    TextColor = 16
End Enum

''' <summary>
''' Compared against IGraphicsDataItem.Flags, so the bits lie above those of GraphicsDataFlags.
''' </summary>
<Flags()>
Public Enum GraphicsDataItemFlags
    None = 0
    OwnerDraw = 256
    [ReadOnly] = 512
End Enum

Public Enum GraphicsLoggingSeverity
    Info
    Warning
    [Error]
End Enum

''' <summary>
''' GraphicsHelper.GetSizeFromFormat matches these by their names.
''' </summary>
Public Enum GraphicsFormat
    HD720 = 0
    FullHD = 1
    HD1080 = 1
    UHD2160
    UHD8K4320
    VERTICALHD1920
End Enum

Public Enum GraphicsBrushType
    None = 0
    Solid = 1
    Color = 1
    ColorFill = 1
    LinearGradient = 2
    Gradient_Linear = LinearGradient
    RadialGradient = 3
    Gradient_Radial = RadialGradient
    Bitmap = 4
    BitmapFill = Bitmap
    Hidden = 5
    Transparent = Hidden
    Bitmap_Tiled = 6
    Bitmap_Unscaled = 7
End Enum

Public Enum GraphicsSizeMode
    Stretch
End Enum

Public Enum GraphicsBitmapSizeMode
    Normal
    Centered
    TopRight
End Enum

Public Enum GraphicsBitmapPositionMode
    Stretched
    [Loop]
End Enum

Public Enum GraphicsBitmapGeneratorType
    QRCode
End Enum

Public Enum GraphicsCornerStyle
    Rounded
    Square
End Enum

Public Enum GraphicsDashStyle
    Solid
    Dash
    Dot
    DashDot
    DashDotDot
End Enum

Public Enum GraphicsDashCap
    Square
    Flat
    Round
    Triangle
End Enum

Public Enum GraphicsCompositingMode
    Blend
    Replace
    Additive
End Enum

Public Enum GraphicsPerspective
    Offset
    Zoom
End Enum

Public Enum GraphicsMaskMode
    None = 0
    Mask = 1
    Read = 1
    Stencil = 2
    Write = 2
    Crop = 3
End Enum

Public Enum GraphicsGeometryType
    Plane
    Cube
    Triangle
End Enum

Public Enum GraphicsEffectMode
    Replace
    Inner = 1
    Shadow = 1
    Finish
    Custom
    Transform
End Enum

Public Enum GraphicsEffectType
    None
    Composite
    Shadow
    GaussianBlur
    ColorMatrix
    GrayScale
    Crop
    Tile
    Affine2DTransform
    SkewTransform
    TransformSkew = SkewTransform
    CubeReflection
    Reflection = CubeReflection
    FlipHorizontal
    FlipVertical
End Enum

Public Enum GraphicsAlphaType
    Premultiplied
    None
    Ignore
End Enum

Public Enum GraphicsPixelFormat
    B8G8R8A8 = 0
    BGRA = 0
    Undefined = 1
    ARGB = 2
    B8G8R8A8_UNorm_Srgb = 3
    BC3 = 4
    DXT5 = BC3
    R16G16B16A16 = 5
    Rgba64 = R16G16B16A16
    RGB16_Float = 6
End Enum

Public Enum GraphicsQuality
    Low = 0
    LowQuality = Low
    High = 1
    HighestQuality = High
    Anisotropic = 2
    Point = 3
End Enum

<Flags()>
Public Enum GraphicsSurfaceFlags
    None = 0
    Exportable = 1
    [Shared] = 2
End Enum

Public Enum GraphicsAutoSize
    Fixed = 0
    Width = 1
    Height = 2
    WidthAndHeight = 3
    Size = WidthAndHeight
    AutoSizeGrow = WidthAndHeight
    Overflow = 4
End Enum

Public Enum GraphicsReadingDirection
    LTR = 0
    LeftToRight = 0
    RightToLeft = 1
    RTL = RightToLeft
End Enum

''' <summary>
''' DirectWrite's font weight values.
''' </summary>
Public Enum GraphicsFontWeight
    Thin = 100
    ExtraLight = 200
    Light = 300
    Normal = 400
    Regular = Normal
    Medium = 500
    SemiBold = 600
    FontWeightBold = 700
    Bold = 700
    ExtraBold = 800
    Black = 900
End Enum

''' <summary>
''' DirectWrite's font style values.
''' </summary>
Public Enum GraphicsFontStyle
    Regular = 0
    Normal = 0
    Oblique = 1
    Italic = 2
End Enum

''' <summary>
''' DirectWrite's font stretch values; 0 is undefined and reads as Normal.
''' </summary>
Public Enum GraphicsFontStretch
    Undefined = 0
    UltraCondensed = 1
    ExtraCondensed = 2
    Condensed = 3
    SemiCondensed = 4
    Normal = 5
    SemiExpanded = 6
    Expanded = 7
    ExtraExpanded = 8
    UltraExpanded = 9
End Enum

''' <summary>
''' The gradient brush types under the names the designer shows.
''' </summary>
Public Enum GraphicsGradientType
    Linear = GraphicsBrushType.LinearGradient
    Radial = GraphicsBrushType.RadialGradient
End Enum
