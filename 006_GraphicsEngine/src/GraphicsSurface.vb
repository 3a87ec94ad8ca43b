' Describes a drawing surface. GraphicsSurfaceProperties gathers size, kind, alpha mode, pixel
' format, quality and flags, with Create helpers for common cases. GraphicsSurface wraps one such
' record together with a native handle and a row stride that subclasses fill in. Lock, Unlock and
' ToStream do nothing here, so a surface type that offers pixel access or export must override
' them.
Imports System.IO

Public Structure GraphicsSurfaceProperties
    Public Size As GraphicsSize
    Public Type As GraphicsSurfaceType
    Public AlphaType As GraphicsAlphaType
    Public PixelFormat As GraphicsPixelFormat
    Public Quality As GraphicsQuality
    Public Flags As GraphicsSurfaceFlags

    ''' <summary>
    ''' Fields not given here, including Flags, stay at their default values.
    ''' </summary>
    Public Shared Function Create(ByVal sz As GraphicsSize, ByVal t As GraphicsSurfaceType) As GraphicsSurfaceProperties
        Return New GraphicsSurfaceProperties() With {.Size = sz, .Type = t}
    End Function

    Public Shared Function Create(ByVal sz As GraphicsSize, ByVal t As GraphicsSurfaceType, ByVal fmt As GraphicsPixelFormat) As GraphicsSurfaceProperties
        Return New GraphicsSurfaceProperties() With {.Size = sz, .Type = t, .PixelFormat = fmt}
    End Function

    ''' <summary>
    ''' Type is always RenderTarget, and Flags is left at its default.
    ''' </summary>
    Public Shared Function Create(ByVal props As GraphicsRenderTargetProperties) As GraphicsSurfaceProperties
        Return New GraphicsSurfaceProperties() With {.Type = GraphicsSurfaceType.RenderTarget, .Size = props.Size, .Quality = props.Quality, .PixelFormat = props.PixelFormat, .AlphaType = props.AlphaType}
    End Function


End Structure

Public MustInherit Class GraphicsSurface
    Inherits GraphicsBase

    Protected m_Properties As GraphicsSurfaceProperties
    Protected m_Stride As Integer
    Protected m_Handle As IntPtr

    Public Sub New(ByVal props As GraphicsSurfaceProperties)
        m_Properties = props
    End Sub

    Public Property AlphaType As GraphicsAlphaType
        Get
            Return m_Properties.AlphaType
        End Get
        Set(ByVal value As GraphicsAlphaType)
            ' Because m_Properties is a structure field, this changes the stored record in place.
            ' The Properties getter returns a copy, so changing that copy does not affect the
            ' surface.
            m_Properties.AlphaType = value
        End Set
    End Property

    Public ReadOnly Property Properties As GraphicsSurfaceProperties
        Get
            Return m_Properties
        End Get
    End Property

    Public ReadOnly Property Handle As IntPtr
        Get
            Return m_Handle
        End Get
    End Property

    Public ReadOnly Property Stride As Integer
        Get
            Return m_Stride
        End Get
    End Property

    ''' <summary>
    ''' Without an override this returns IntPtr.Zero.
    ''' </summary>
    Public Overridable Function Lock() As IntPtr

    End Function

    Public Overridable Sub Unlock()

    End Sub

    Public ReadOnly Property Size As GraphicsSize
        Get
            Return m_Properties.Size
        End Get
    End Property

    Public Overridable Sub ToStream(ByVal s As Stream)

    End Sub

End Class
