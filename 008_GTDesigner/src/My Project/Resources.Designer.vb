' Strongly typed access to the designer's images (blank placeholders in My Project/Resources.resx).
Option Strict On
Option Explicit On

Namespace My.Resources

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(),
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("GTDesigner.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Friend ReadOnly Property InOut32() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("InOut32", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Play32() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Play32", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Stroke32() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Stroke32", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property _1black16() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("_1black16", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property _2black16() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("_2black16", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property _3black16() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("_3black16", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property color16b() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("color16b", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property dash16() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("dash16", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property dashdot16() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("dashdot16", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property dashdotdot16() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("dashdotdot16", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property dot16() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("dot16", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ellipse32() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ellipse32", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property gradient16() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("gradient16", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property image16() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("image16", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property image32() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("image32", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property minus() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("minus", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property plus() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("plus", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property qrcode32() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("qrcode32", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property rectangle32() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("rectangle32", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property reflection32() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("reflection32", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property righttriangle32() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("righttriangle32", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property rtl16() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("rtl16", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property solid16() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("solid16", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property text32() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("text32", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property text3d32_new() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("text3d32_new", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ticker32() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ticker32", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property toolarrow32() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("toolarrow32", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property transparent16() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("transparent16", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property triangle32() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("triangle32", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

    End Module
End Namespace
