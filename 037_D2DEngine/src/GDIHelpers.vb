' Wraps GDI+ objects as engine resources. GDIBitmap holds a System.Drawing.Bitmap that it may own,
' and GDIBrush builds a new System.Drawing brush from its brush properties for a given target
' size.
Imports GraphicsEngine

Public Class GDIBitmap
   Inherits GraphicsBitmapResource

   ''' <summary>
   ''' When bTakeOwnership is False, DisposeInternal leaves the bitmap for the caller to dispose.
   ''' </summary>
   Public Sub New(sz As GraphicsEngine.GraphicsSize, src As String, b As System.Drawing.Bitmap, bTakeOwnership As Boolean)
      MyBase.New(sz, src)
      m_Bitmap = b
      m_TakeOwnership = bTakeOwnership
   End Sub
   Friend ReadOnly Property Bitmap As System.Drawing.Bitmap
      Get
         Return m_Bitmap
      End Get
   End Property
   Protected Overrides Sub DisposeInternal()
      If m_TakeOwnership AndAlso (m_Bitmap IsNot Nothing) Then
         m_Bitmap.Dispose()
         m_Bitmap = Nothing
      End If
      MyBase.DisposeInternal()
   End Sub
   Private m_TakeOwnership As Boolean = False
   Private m_Bitmap As System.Drawing.Bitmap
End Class
Public Class GDIBrush
   Inherits GraphicsBrushResource

   ''' <summary>
   ''' Gradient points are fractions of the target size, so StartPoint X 0.5 with width 200 gives x
   ''' 100. Only the first two stops are used. Fewer than two stops, or a bitmap resource that
   ''' yields no GDIBitmap, returns Nothing, and each other type gives a solid brush.
   ''' </summary>
   Public Function CreateBrush(width As Single, height As Single) As System.Drawing.Brush
      Dim br As System.Drawing.Brush = Nothing
      Select Case m_Properties.Type
         Case GraphicsBrushType.LinearGradient
            Dim start As New System.Drawing.PointF(m_Properties.StartPoint.X * width, m_Properties.StartPoint.Y * height)
            Dim [end] As New System.Drawing.PointF(m_Properties.EndPoint.X * width, m_Properties.EndPoint.Y * height)
            If (m_Properties.Stops IsNot Nothing) AndAlso (m_Properties.Stops.Length >= 2) Then
               br = New System.Drawing.Drawing2D.LinearGradientBrush(start, [end], GDIHelper.ToColor(m_Properties.Stops(0).Color), GDIHelper.ToColor(m_Properties.Stops(1).Color))
            End If
         Case GraphicsBrushType.Bitmap
            Dim bmp As GDIBitmap = m_Properties.Bitmap.GetResource
            If bmp IsNot Nothing Then
               br = New System.Drawing.TextureBrush(bmp.Bitmap)
            End If
         Case Else
            br = New System.Drawing.SolidBrush(GDIHelper.ToColor(m_Properties.Color))
      End Select
      Return br
   End Function
   Public Sub New(p As GraphicsBrushProperties)
      MyBase.New(p)
   End Sub
End Class
