' Engine surface backed by a System.Drawing Bitmap, which the context draws on. Lock exposes the
' bitmap as raw 32-bit ARGB memory until Unlock, and ToStream writes it out as PNG.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports GraphicsEngine

Public Class GDISurface

    Inherits GraphicsSurface

    Private m_Bitmap As Bitmap
    Private m_Data As BitmapData

    Public Sub New(ByVal props As GraphicsSurfaceProperties)
        MyBase.New(props)
        m_Bitmap = New Bitmap(props.Size.Width, props.Size.Height)
        AddDisp(m_Bitmap)
    End Sub

    Friend ReadOnly Property Bitmap As Bitmap
        Get
            Return m_Bitmap
        End Get
    End Property

    Public Overrides Function Lock() As IntPtr
        ' Repeated Lock calls reuse the one BitmapData until Unlock, so they return the same
        ' pointer; the stride is stored for callers such as GDIHelper.ToBitmap.
        If m_Data Is Nothing Then m_Data = m_Bitmap.LockBits(New Rectangle(0, 0, m_Bitmap.Width, m_Bitmap.Height), ImageLockMode.ReadWrite, PixelFormat.Format32bppArgb)
        m_Stride = m_Data.Stride
        Return m_Data.Scan0
    End Function

    Public Overrides Sub Unlock()
        If m_Data IsNot Nothing Then
            m_Bitmap.UnlockBits(m_Data)
            m_Data = Nothing
        End If
    End Sub

    Public Overrides Sub ToStream(ByVal s As IO.Stream)
        m_Bitmap.Save(s, Imaging.ImageFormat.Png)
    End Sub

End Class
