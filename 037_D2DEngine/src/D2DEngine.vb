''' <summary>
''' Unless a value is given, members of the enums in this file get the values 0, 1, 2 and so on in declaration order.
''' They reach native calls as 32-bit integers, so reordering or inserting a member changes what
''' is sent.
''' </summary>
Public Enum D2D1_FEATURE_LEVEL
    ''' <summary>
    ''' D2D1_FEATURE_LEVEL_DEFAULT takes 0 because it comes first with no value; the next two
    ''' members set their values explicitly instead of counting on from it.
    ''' </summary>
    D2D1_FEATURE_LEVEL_DEFAULT
    D2D1_FEATURE_LEVEL_9 = &H9100
    D2D1_FEATURE_LEVEL_10 = &HA000
    ''' <summary>
    ''' Because this member is -1, a member added after it without a value would get -1 + 1 = 0 and
    ''' share the value of the first member; the same holds for every other enum here that ends in a
    ''' -1 member.
    ''' </summary>
    D2D1_FEATURE_LEVEL_FORCE_DWORD = -1
End Enum

Public Enum D2D1_FIGURE_BEGIN

    D2D1_FIGURE_BEGIN_FILLED
    D2D1_FIGURE_BEGIN_HOLLOW
    D2D1_FIGURE_BEGIN_FORCE_DWORD = -1
End Enum

Public Enum D2D1_FIGURE_END

    D2D1_FIGURE_END_OPEN
    D2D1_FIGURE_END_CLOSED
    D2D1_FIGURE_END_FORCE_DWORD = -1
End Enum

Public Enum D2D1_FILL_MODE

    D2D1_FILL_MODE_ALTERNATE
    D2D1_FILL_MODE_WINDING
    D2D1_FILL_MODE_FORCE_DWORD = -1
End Enum

Public Enum D2D1_GAMMA

    D2D1_GAMMA_2_2
    D2D1_GAMMA_1_0
End Enum

Public Enum D2D1_GAUSSIANBLUR_PROP

    D2D1_GAUSSIANBLUR_PROP_STANDARD_DEVIATION
    D2D1_GAUSSIANBLUR_PROP_OPTIMIZATION
    D2D1_GAUSSIANBLUR_PROP_BORDER_MODE
    D2D1_GAUSSIANBLUR_PROP_FORCE_DWORD = -1
End Enum

Public Enum D2D1_GEOMETRY_SIMPLIFICATION_OPTION

    D2D1_GEOMETRY_SIMPLIFICATION_OPTION_CUBICS_AND_LINES
    D2D1_GEOMETRY_SIMPLIFICATION_OPTION_LINES
    D2D1_GEOMETRY_SIMPLIFICATION_OPTION_FORCE_DWORD = -1
End Enum

''' <summary>
''' Visual Basic structures default to sequential layout, so when one is marshaled its fields go in
''' declaration order; here position comes before color, and swapping them changes what native code
''' reads.
''' </summary>
Public Structure D2D1_GRADIENT_STOP

    Public position As Single
    Public color As D2D1_COLOR_F
End Structure

Public Enum D2D1_INTERPOLATION_MODE

    D2D1_INTERPOLATION_MODE_NEAREST_NEIGHBOR
    D2D1_INTERPOLATION_MODE_LINEAR
    D2D1_INTERPOLATION_MODE_CUBIC
    ''' <summary>
    ''' Counting from 0, MULTI_SAMPLE_LINEAR is 3 and HIGH_QUALITY_CUBIC below it is 5.
    ''' </summary>
    D2D1_INTERPOLATION_MODE_MULTI_SAMPLE_LINEAR
    D2D1_INTERPOLATION_MODE_ANISOTROPIC
    D2D1_INTERPOLATION_MODE_HIGH_QUALITY_CUBIC
End Enum

Public Structure D2D1_LINEAR_GRADIENT_BRUSH_PROPERTIES

    Public startPoint As D2D1_POINT_2F
    Public endPoint As D2D1_POINT_2F
End Structure

Public Enum D2D1_LINE_JOIN

    D2D1_LINE_JOIN_MITER
    D2D1_LINE_JOIN_BEVEL
    D2D1_LINE_JOIN_ROUND
    D2D1_LINE_JOIN_MITER_OR_BEVEL
End Enum

Public Enum D2D1_OPACITY_MASK_CONTENT

    D2D1_OPACITY_MASK_CONTENT_GRAPHICS
    D2D1_OPACITY_MASK_CONTENT_TEXT_NATURAL
    D2D1_OPACITY_MASK_CONTENT_TEXT_GDI_COMPATIBLE
End Enum

Public Enum D2D1_PATH_SEGMENT

    D2D1_PATH_SEGMENT_NONE
    D2D1_PATH_SEGMENT_FORCE_UNSTROKED
    D2D1_PATH_SEGMENT_FORCE_ROUND_LINE_JOIN
    D2D1_PATH_SEGMENT_FORCE_DWORD = -1
End Enum

Public Structure D2D1_PIXEL_FORMAT

    Public format As DXGI_FORMAT
    Public alphaMode As D2D1_ALPHA_MODE
End Structure

Public Structure D2D1_RADIAL_GRADIENT_BRUSH_PROPERTIES

    Public center As D2D1_POINT_2F
    Public gradientOriginOffset As D2D1_POINT_2F
    Public radiusX As Single
    Public radiusY As Single
End Structure

Public Structure D2D1_RECT_F

    Public left As Single
    Public top As Single
    Public right As Single
    Public bottom As Single
End Structure

''' <summary>
''' A structure made with New leaves every field zero, which selects the RENDER_TARGET_TYPE_DEFAULT,
''' RENDER_TARGET_USAGE_NONE and FEATURE_LEVEL_DEFAULT members; pixelFormat is embedded inline, not
''' referenced.
''' </summary>
Public Structure D2D1_RENDER_TARGET_PROPERTIES

    Public type As D2D1_RENDER_TARGET_TYPE
    Public pixelFormat As D2D1_PIXEL_FORMAT
    Public dpiX As Single
    Public dpiY As Single
    Public usage As D2D1_RENDER_TARGET_USAGE
    Public minLevel As D2D1_FEATURE_LEVEL
End Structure

Public Enum D2D1_RENDER_TARGET_TYPE

    D2D1_RENDER_TARGET_TYPE_DEFAULT
    D2D1_RENDER_TARGET_TYPE_SOFTWARE
    D2D1_RENDER_TARGET_TYPE_HARDWARE
    D2D1_RENDER_TARGET_TYPE_FORCE_DWORD = -1
End Enum

Public Enum D2D1_RENDER_TARGET_USAGE

    D2D1_RENDER_TARGET_USAGE_NONE
    D2D1_RENDER_TARGET_USAGE_FORCE_BITMAP_REMOTING
    D2D1_RENDER_TARGET_USAGE_GDI_COMPATIBLE
    D2D1_RENDER_TARGET_USAGE_FORCE_DWORD = -1
End Enum

''' <summary>
''' The embedded D2D1_RECT_F holds four Singles inline, so with the two radii the structure is six
''' 4-byte Singles, 24 bytes in all.
''' </summary>
Public Structure D2D1_ROUNDED_RECT

    Public rect As D2D1_RECT_F
    Public radiusX As Single
    Public radiusY As Single
End Structure

Public Enum D2D1_SHADOW_PROP

    D2D1_SHADOW_PROP_BLUR_STANDARD_DEVIATION
    D2D1_SHADOW_PROP_COLOR
    D2D1_SHADOW_PROP_OPTIMIZATION
    D2D1_SHADOW_PROP_FORCE_DWORD = -1
End Enum

''' <summary>
''' Both fields are unsigned, so converting a negative Integer into them, for example CUInt(-1),
''' raises OverflowException under Visual Basic's default overflow checking.
''' </summary>
Public Structure D2D1_SIZE_U

    Public width As UInt32
    Public height As UInt32
End Structure

Public Enum D2D1_TEXT_ANTIALIAS_MODE

    D2D1_TEXT_ANTIALIAS_MODE_DEFAULT
    D2D1_TEXT_ANTIALIAS_MODE_CLEARTYPE
    D2D1_TEXT_ANTIALIAS_MODE_GRAYSCALE
    D2D1_TEXT_ANTIALIAS_MODE_ALIASED
End Enum

Public Enum D2D1_THREADING_MODE
    D2D1_THREADING_MODE_SINGLE_THREADED
    D2D1_THREADING_MODE_MULTI_THREADED
End Enum

Public Structure D2D1_TRIANGLE
    Public point1 As D2D1_POINT_2F
    Public point2 As D2D1_POINT_2F
    Public point3 As D2D1_POINT_2F
End Structure

Public Enum DWRITE_FACTORY_TYPE

    DWRITE_FACTORY_TYPE_SHARED
    DWRITE_FACTORY_TYPE_ISOLATED
End Enum

Public Enum DWRITE_FLOW_DIRECTION

    DWRITE_FLOW_DIRECTION_TOP_TO_BOTTOM
    DWRITE_FLOW_DIRECTION_BOTTOM_TO_TOP
    DWRITE_FLOW_DIRECTION_LEFT_TO_RIGHT
    DWRITE_FLOW_DIRECTION_RIGHT_TO_LEFT
End Enum

Public Enum DWRITE_FONT_STYLE
    DWRITE_FONT_STYLE_NORMAL
    DWRITE_FONT_STYLE_OBLIQUE
    DWRITE_FONT_STYLE_ITALIC
End Enum

''' <summary>
''' The three IntPtr fields hold raw addresses, so the memory behind them must stay allocated and in
''' place for as long as a native call reads this structure; isSideways is an Int32, not a Boolean,
''' so it carries 0 or nonzero directly.
''' </summary>
Public Structure DWRITE_GLYPH_RUN

    Public fontFace As IDWriteFontFace
    Public fontEmSize As Single
    Public glyphCount As UInt32
    Public glyphIndices As IntPtr
    Public glyphAdvances As IntPtr
    Public glyphOffsets As IntPtr
    Public isSideways As Int32
    Public bidiLevel As UInt32
End Structure

''' <summary>
''' localeName, text and clusterMap are raw addresses; this structure does not own the memory behind
''' them, which must outlive any use of it.
''' </summary>
Public Structure DWRITE_GLYPH_RUN_DESCRIPTION

    Public localeName As IntPtr
    Public [text] As IntPtr
    Public textLength As UInt32
    Public clusterMap As IntPtr
    Public textPosition As UInt32
End Structure

Public Structure DWRITE_LINE_METRICS

    Public length As UInt32
    Public trailingWhitespaceLength As UInt32
    Public newLineLength As UInt32
    Public height As Single
    Public baseline As Single
    ''' <summary>
    ''' A Boolean field in a marshaled structure goes by default as a 4-byte Win32 BOOL, not a
    ''' single byte, so this field occupies 4 bytes.
    ''' </summary>
    Public isTrimmed As Boolean
End Structure

Public Enum DWRITE_LINE_SPACING_METHOD

    ''' <summary>
    ''' Default is a Visual Basic keyword, so this member name needs brackets; code refers to it as
    ''' DWRITE_LINE_SPACING_METHOD.Default.
    ''' </summary>
    [Default]
    Uniform
    Proportional
End Enum

Public Enum DWRITE_MEASURING_MODE

    DWRITE_MEASURING_MODE_NATURAL
    DWRITE_MEASURING_MODE_GDI_CLASSIC
    DWRITE_MEASURING_MODE_GDI_NATURAL
End Enum

Public Structure DWRITE_OVERHANG_METRICS

    Public left As Single
    Public top As Single
    Public right As Single
    Public bottom As Single
End Structure

Public Enum DWRITE_PARAGRAPH_ALIGNMENT

    DWRITE_PARAGRAPH_ALIGNMENT_NEAR
    DWRITE_PARAGRAPH_ALIGNMENT_FAR
    DWRITE_PARAGRAPH_ALIGNMENT_CENTER
End Enum

Public Enum DWRITE_READING_DIRECTION

    DWRITE_READING_DIRECTION_LEFT_TO_RIGHT
    DWRITE_READING_DIRECTION_RIGHT_TO_LEFT
    DWRITE_READING_DIRECTION_TOP_TO_BOTTOM
    DWRITE_READING_DIRECTION_BOTTOM_TO_TOP
End Enum

''' <summary>
''' Because localeName is an IntPtr, the structure's size and the offset of measuringMode differ
''' between 32-bit and 64-bit processes.
''' </summary>
Public Structure DWRITE_STRIKETHROUGH
    Public width As Single
    Public thickness As Single
    Public offset As Single
    Public readingDirection As DWRITE_READING_DIRECTION
    Public flowDirection As DWRITE_FLOW_DIRECTION
    Public localeName As IntPtr
    Public measuringMode As DWRITE_MEASURING_MODE
End Structure

Public Enum DWRITE_TEXT_ALIGNMENT

    DWRITE_TEXT_ALIGNMENT_LEADING
    DWRITE_TEXT_ALIGNMENT_TRAILING
    DWRITE_TEXT_ALIGNMENT_CENTER
    DWRITE_TEXT_ALIGNMENT_JUSTIFIED
End Enum

''' <summary>
''' Unlike the other structures here, this one holds the program's own brush, stroke style and
''' location types rather than only numbers and addresses.
''' </summary>
Public Structure DWRITE_TEXT_DECORATION_FORMAT

    Public enabled As Boolean
    Public location As GraphicsEngine.GraphicsTextDecorationLocation
    Public stroke As D2D1Brush
    Public fill As D2D1Brush
    Public thickness As Single
    Public style As D2D1StrokeStyle
End Structure

''' <summary>
''' As with D2D1_SIZE_U, negative values cannot be stored, and converting one raises
''' OverflowException.
''' </summary>
Public Structure DWRITE_TEXT_RANGE

    Public startPosition As UInt32
    Public length As UInt32
End Structure

''' <summary>
''' As in DWRITE_STRIKETHROUGH, the IntPtr localeName makes the layout depend on whether the process
''' is 32-bit or 64-bit.
''' </summary>
Public Structure DWRITE_UNDERLINE

    Public width As Single
    Public thickness As Single
    Public offset As Single
    Public runHeight As Single
    Public readingDirection As DWRITE_READING_DIRECTION
    Public flowDirection As DWRITE_FLOW_DIRECTION
    Public localeName As IntPtr
    Public measuringMode As DWRITE_MEASURING_MODE
End Structure

Public Enum DWRITE_WORD_WRAPPING

    DWRITE_WORD_WRAPPING_WRAP
    DWRITE_WORD_WRAPPING_NO_WRAP
    DWRITE_WORD_WRAPPING_EMERGENCY_BREAK
    DWRITE_WORD_WRAPPING_WHOLE_WORD
    DWRITE_WORD_WRAPPING_CHARACTER
End Enum
