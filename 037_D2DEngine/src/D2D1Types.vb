Imports System.Runtime.InteropServices

' Direct2D, DirectWrite and DXGI structures and enums used by the D2D path, laid out as in the
' Windows SDK headers (d2d1.h, d2d1_1.h, dwrite.h, dxgiformat.h).

Public Structure D2D1_POINT_2F
    ''' <summary>
    ''' These structures carry no StructLayout attribute, and VB structures are sequential by
    ''' default, so fields marshal in declaration order and must keep the header order.
    ''' </summary>
    Public x As Single
    Public y As Single
End Structure

Public Structure D2D1_ELLIPSE
    ''' <summary>
    ''' point is the centre and the radii are half the width and height. For example, a 100 by 40
    ''' ellipse centred at (50, 20) has radiusX 50 and radiusY 20.
    ''' </summary>
    Public point As D2D1_POINT_2F
    Public radiusX As Single
    Public radiusY As Single
End Structure

Public Structure D2D1_BEZIER_SEGMENT
    ''' <summary>
    ''' point1 and point2 are control points and point3 is where the segment ends; the segment
    ''' starts from the figure's current point.
    ''' </summary>
    Public point1 As D2D1_POINT_2F
    Public point2 As D2D1_POINT_2F
    Public point3 As D2D1_POINT_2F
End Structure

Public Structure D2D1_BITMAP_PROPERTIES1
    Public pixelFormat As D2D1_PIXEL_FORMAT
    Public dpiX As Single
    Public dpiY As Single
    Public bitmapOptions As D2D1_BITMAP_OPTIONS
    ''' <summary>
    ''' colorContext is a raw pointer, so IntPtr.Zero can be passed when there is no colour context.
    ''' </summary>
    Public colorContext As IntPtr
End Structure

Public Structure D2D1_BITMAP_BRUSH_PROPERTIES
    Public extendModeX As D2D1_EXTEND_MODE
    Public extendModeY As D2D1_EXTEND_MODE
    Public interpolationMode As D2D1_INTERPOLATION_MODE
End Structure

Public Structure D2D1_STROKE_STYLE_PROPERTIES
    Public startCap As D2D1_CAP_STYLE
    Public endCap As D2D1_CAP_STYLE
    Public dashCap As D2D1_CAP_STYLE
    Public lineJoin As D2D1_LINE_JOIN
    Public miterLimit As Single
    Public dashStyle As D2D1_DASH_STYLE
    Public dashOffset As Single
End Structure

Public Structure D2D1_FACTORY_OPTIONS
    ''' <summary>
    ''' debugLevel is an Integer so that it has the native four-byte size.
    ''' </summary>
    Public debugLevel As Integer
End Structure

''' <summary>
''' Row-vector 4x4 matrix as Direct2D's 3D transform effects take it. The helpers mirror the SDK's
''' Matrix4x4F: angles are in degrees.
''' </summary>
<StructLayout(LayoutKind.Sequential)>
Public Class D2D1_MATRIX_4X4_F
    ''' <summary>
    ''' This is a class rather than a structure, so instances are shared by reference and Multiply
    ''' changes the one it is called on. The sequential layout keeps the sixteen fields in row-major
    ''' order for marshalling.
    ''' </summary>
    Public _11, _12, _13, _14, _21, _22, _23, _24, _31, _32, _33, _34, _41, _42, _43, _44 As Single

    ''' <summary>
    ''' The constructor builds the identity. Each factory below starts from it through a With
    ''' initializer, so any field it does not set keeps its identity value.
    ''' </summary>
    Public Sub New()
        _11 = 1 : _22 = 1 : _33 = 1 : _44 = 1
    End Sub

    ''' <summary>
    ''' Row vectors put the translation in the fourth row. For example, (1, 2, 3, 1) times
    ''' Translation(5, 0, 0) gives (6, 2, 3, 1).
    ''' </summary>
    Public Shared Function Translation(ByVal x As Single, ByVal y As Single, ByVal z As Single) As D2D1_MATRIX_4X4_F
        Return New D2D1_MATRIX_4X4_F With {._41 = x, ._42 = y, ._43 = z}
    End Function

    Public Shared Function RotationX(ByVal degrees As Single) As D2D1_MATRIX_4X4_F
        ' Degrees become radians in Double, and the cosine and sine are rounded to Single. For
        ' RotationX(90), c is about 0 and s is 1, so (0, 1, 0, 1) maps to (0, 0, 1, 1).
        Dim a As Double = degrees * Math.PI / 180
        Dim c As Single = CSng(Math.Cos(a)), s As Single = CSng(Math.Sin(a))
        Return New D2D1_MATRIX_4X4_F With {._22 = c, ._23 = s, ._32 = -s, ._33 = c}
    End Function

    Public Shared Function RotationY(ByVal degrees As Single) As D2D1_MATRIX_4X4_F
        ' The sine lands in the opposite corners from RotationX. RotationY(90) maps (1, 0, 0, 1)
        ' to about (0, 0, -1, 1).
        Dim a As Double = degrees * Math.PI / 180
        Dim c As Single = CSng(Math.Cos(a)), s As Single = CSng(Math.Sin(a))
        Return New D2D1_MATRIX_4X4_F With {._11 = c, ._13 = -s, ._31 = s, ._33 = c}
    End Function

    Private Function ToArray() As Single()
        ' The array is flattened row by row, so index i*4+j is row i, column j; Multiply relies on
        ' this order.
        Return {_11, _12, _13, _14, _21, _22, _23, _24, _31, _32, _33, _34, _41, _42, _43, _44}
    End Function

    ''' <summary>
    ''' Sets this matrix to a * b, so a is applied first.
    ''' </summary>
    Public Sub Multiply(ByVal a As D2D1_MATRIX_4X4_F, ByVal b As D2D1_MATRIX_4X4_F)
        ' Each entry is row i of a dotted with column j of b. The result builds in r and is copied
        ' back only at the end, so Me may be passed as a or b. For example, Translation(5, 0, 0)
        ' times RotationY(90) takes (1, 0, 0, 1) to (6, 0, 0, 1) and then to (0, 0, -6, 1).
        Dim x() As Single = a.ToArray, y() As Single = b.ToArray, r(15) As Single
        For i As Integer = 0 To 3
            For j As Integer = 0 To 3
                r(i * 4 + j) = x(i * 4) * y(j) + x(i * 4 + 1) * y(4 + j) + x(i * 4 + 2) * y(8 + j) + x(i * 4 + 3) * y(12 + j)
            Next
        Next
        _11 = r(0) : _12 = r(1) : _13 = r(2) : _14 = r(3)
        _21 = r(4) : _22 = r(5) : _23 = r(6) : _24 = r(7)
        _31 = r(8) : _32 = r(9) : _33 = r(10) : _34 = r(11)
        _41 = r(12) : _42 = r(13) : _43 = r(14) : _44 = r(15)
    End Sub
End Class

Public Enum D2D1_ALPHA_MODE
    ''' <summary>
    ''' Members without explicit values are numbered from 0 in declaration order. That number is
    ''' what the native side receives, so these enums must keep the header order.
    ''' </summary>
    D2D1_ALPHA_MODE_UNKNOWN
    D2D1_ALPHA_MODE_PREMULTIPLIED
    D2D1_ALPHA_MODE_STRAIGHT
    D2D1_ALPHA_MODE_IGNORE
End Enum

Public Enum D2D1_ANTIALIAS_MODE
    D2D1_ANTIALIAS_MODE_PER_PRIMITIVE
    D2D1_ANTIALIAS_MODE_ALIASED
End Enum

<Flags()> Public Enum D2D1_BITMAP_OPTIONS
    ''' <summary>
    ''' Flags combine with Or; for example, TARGET Or CANNOT_DRAW is 3.
    ''' </summary>
    D2D1_BITMAP_OPTIONS_NONE = 0
    D2D1_BITMAP_OPTIONS_TARGET = 1
    D2D1_BITMAP_OPTIONS_CANNOT_DRAW = 2
    D2D1_BITMAP_OPTIONS_CPU_READ = 4
    D2D1_BITMAP_OPTIONS_GDI_COMPATIBLE = 8
End Enum

Public Enum D2D1_BUFFER_PRECISION
    D2D1_BUFFER_PRECISION_UNKNOWN
    D2D1_BUFFER_PRECISION_8BPC_UNORM
    D2D1_BUFFER_PRECISION_8BPC_UNORM_SRGB
    D2D1_BUFFER_PRECISION_16BPC_UNORM
    D2D1_BUFFER_PRECISION_16BPC_FLOAT
    D2D1_BUFFER_PRECISION_32BPC_FLOAT
End Enum

Public Enum D2D1_CAP_STYLE
    D2D1_CAP_STYLE_FLAT
    D2D1_CAP_STYLE_SQUARE
    D2D1_CAP_STYLE_ROUND
    D2D1_CAP_STYLE_TRIANGLE
End Enum

Public Enum D2D1_COLOR_INTERPOLATION_MODE
    D2D1_COLOR_INTERPOLATION_MODE_STRAIGHT
    D2D1_COLOR_INTERPOLATION_MODE_PREMULTIPLIED
End Enum

Public Enum D2D1_COLOR_SPACE
    D2D1_COLOR_SPACE_CUSTOM
    D2D1_COLOR_SPACE_SRGB
    D2D1_COLOR_SPACE_SCRGB
End Enum

Public Enum D2D1_COMPOSITE_MODE
    D2D1_COMPOSITE_MODE_SOURCE_OVER
    D2D1_COMPOSITE_MODE_DESTINATION_OVER
    D2D1_COMPOSITE_MODE_SOURCE_IN
    D2D1_COMPOSITE_MODE_DESTINATION_IN
    D2D1_COMPOSITE_MODE_SOURCE_OUT
    D2D1_COMPOSITE_MODE_DESTINATION_OUT
    D2D1_COMPOSITE_MODE_SOURCE_ATOP
    D2D1_COMPOSITE_MODE_DESTINATION_ATOP
    D2D1_COMPOSITE_MODE_XOR
    D2D1_COMPOSITE_MODE_PLUS
    D2D1_COMPOSITE_MODE_SOURCE_COPY
    D2D1_COMPOSITE_MODE_BOUNDED_SOURCE_COPY
    D2D1_COMPOSITE_MODE_MASK_INVERT
End Enum

Public Enum D2D1_DASH_STYLE
    D2D1_DASH_STYLE_SOLID
    D2D1_DASH_STYLE_DASH
    D2D1_DASH_STYLE_DOT
    D2D1_DASH_STYLE_DASH_DOT
    D2D1_DASH_STYLE_DASH_DOT_DOT
    D2D1_DASH_STYLE_CUSTOM
End Enum

Public Enum D2D1_DEVICE_CONTEXT_OPTIONS
    D2D1_DEVICE_CONTEXT_OPTIONS_NONE
    D2D1_DEVICE_CONTEXT_OPTIONS_ENABLE_MULTITHREADED_OPTIMIZATIONS
End Enum

<Flags()> Public Enum D2D1_DRAW_TEXT_OPTIONS
    D2D1_DRAW_TEXT_OPTIONS_NONE = 0
    ''' <summary>
    ''' NO_SNAP Or CLIP gives 3.
    ''' </summary>
    D2D1_DRAW_TEXT_OPTIONS_NO_SNAP = 1
    D2D1_DRAW_TEXT_OPTIONS_CLIP = 2
    D2D1_DRAW_TEXT_OPTIONS_ENABLE_COLOR_FONT = 4
End Enum

Public Enum D2D1_EXTEND_MODE
    D2D1_EXTEND_MODE_CLAMP
    D2D1_EXTEND_MODE_WRAP
    D2D1_EXTEND_MODE_MIRROR
End Enum

Public Enum D2D1_FACTORY_TYPE
    D2D1_FACTORY_TYPE_SINGLE_THREADED
    D2D1_FACTORY_TYPE_MULTI_THREADED
End Enum

Public Enum D2D1_PROPERTY_TYPE
    D2D1_PROPERTY_TYPE_UNKNOWN
    D2D1_PROPERTY_TYPE_STRING
    D2D1_PROPERTY_TYPE_BOOL
    D2D1_PROPERTY_TYPE_UINT32
    D2D1_PROPERTY_TYPE_INT32
    D2D1_PROPERTY_TYPE_FLOAT
    D2D1_PROPERTY_TYPE_VECTOR2
    D2D1_PROPERTY_TYPE_VECTOR3
    D2D1_PROPERTY_TYPE_VECTOR4
    D2D1_PROPERTY_TYPE_BLOB
    D2D1_PROPERTY_TYPE_IUNKNOWN
    D2D1_PROPERTY_TYPE_ENUM
    D2D1_PROPERTY_TYPE_ARRAY
    D2D1_PROPERTY_TYPE_CLSID
    D2D1_PROPERTY_TYPE_MATRIX_3X2
    D2D1_PROPERTY_TYPE_MATRIX_4X3
    D2D1_PROPERTY_TYPE_MATRIX_4X4
End Enum

Public Enum DXGI_FORMAT
    ''' <summary>
    ''' Values are explicit because the listed formats are not consecutive. Any other format number
    ''' can still be passed by casting it to this type.
    ''' </summary>
    DXGI_FORMAT_UNKNOWN = 0
    DXGI_FORMAT_R16G16B16A16_UNORM = 11
    DXGI_FORMAT_BC3_UNORM = 77
    DXGI_FORMAT_B8G8R8A8_UNORM = 87
End Enum

Public Enum DWRITE_FONT_WEIGHT
    ''' <summary>
    ''' Weights are written on a numeric scale, so an intermediate weight can be cast from an
    ''' Integer.
    ''' </summary>
    DWRITE_FONT_WEIGHT_THIN = 100
    DWRITE_FONT_WEIGHT_EXTRA_LIGHT = 200
    DWRITE_FONT_WEIGHT_LIGHT = 300
    DWRITE_FONT_WEIGHT_SEMI_LIGHT = 350
    DWRITE_FONT_WEIGHT_NORMAL = 400
    DWRITE_FONT_WEIGHT_MEDIUM = 500
    DWRITE_FONT_WEIGHT_SEMI_BOLD = 600
    DWRITE_FONT_WEIGHT_BOLD = 700
    DWRITE_FONT_WEIGHT_EXTRA_BOLD = 800
    DWRITE_FONT_WEIGHT_BLACK = 900
    DWRITE_FONT_WEIGHT_EXTRA_BLACK = 950
End Enum

Public Enum DWRITE_FONT_STRETCH
    ''' <summary>
    ''' Stretch runs from 0 for undefined up to 9, in declaration order.
    ''' </summary>
    DWRITE_FONT_STRETCH_UNDEFINED
    DWRITE_FONT_STRETCH_ULTRA_CONDENSED
    DWRITE_FONT_STRETCH_EXTRA_CONDENSED
    DWRITE_FONT_STRETCH_CONDENSED
    DWRITE_FONT_STRETCH_SEMI_CONDENSED
    DWRITE_FONT_STRETCH_NORMAL
    DWRITE_FONT_STRETCH_SEMI_EXPANDED
    DWRITE_FONT_STRETCH_EXPANDED
    DWRITE_FONT_STRETCH_EXTRA_EXPANDED
    DWRITE_FONT_STRETCH_ULTRA_EXPANDED
End Enum

Public Structure DWRITE_HIT_TEST_METRICS
    Public textPosition As UInt32
    Public length As UInt32
    Public left As Single
    Public top As Single
    Public width As Single
    Public height As Single
    Public bidiLevel As UInt32
    ''' <summary>
    ''' A Boolean field in a structure marshals as a four-byte value by default, which keeps these
    ''' flags at the header's size.
    ''' </summary>
    Public isText As Boolean
    Public isTrimmed As Boolean
End Structure

Public Structure DWRITE_TEXT_METRICS
    Public left As Single
    Public top As Single
    Public width As Single
    ''' <summary>
    ''' width leaves out trailing whitespace and widthIncludingTrailingWhitespace counts it, so for
    ''' a line ending in spaces the second value is larger.
    ''' </summary>
    Public widthIncludingTrailingWhitespace As Single
    Public height As Single
    Public layoutWidth As Single
    Public layoutHeight As Single
    Public maxBidiReorderingDepth As UInt32
    Public lineCount As UInt32
End Structure
