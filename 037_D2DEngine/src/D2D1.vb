Imports System.Runtime.InteropServices

''' <summary>
''' Functions of d2d1.dll, and the translation helper the SDK headers define inline.
''' </summary>
Public Module D2D1

    <DllImport("d2d1.dll")>
    Public Function D2D1CreateFactory(ByVal factoryType As D2D1_FACTORY_TYPE, ByRef riid As Guid, ByRef factoryOptions As D2D1_FACTORY_OPTIONS, ByRef factory As ID2D1Factory1) As Integer
    End Function

    ''' <summary>
    ''' Angles are in degrees; the skew is about center.
    ''' </summary>
    <DllImport("d2d1.dll")>
    Public Sub D2D1MakeSkewMatrix(ByVal angleX As Single, ByVal angleY As Single, ByVal center As D2D1_POINT_2F, ByRef matrix As D2D1_MATRIX_3X2_F)
    End Sub

    Public Sub D2D1MakeTranslationMatrix(ByVal x As Single, ByVal y As Single, ByRef matrix As D2D1_MATRIX_3X2_F)
        matrix = D2D1_MATRIX_3X2_F.Identity()
        matrix._31 = x
        matrix._32 = y
    End Sub

End Module
