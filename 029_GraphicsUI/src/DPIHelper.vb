' Converts pixel sizes, fonts and images laid out for a 96 DPI screen into sizes for the current
' screen. The shared constructor reads the screen DPI once and stores it as a ratio to 96. The
' scaling methods multiply by that ratio: the horizontal one for widths and the vertical one for
' heights. The image helpers draw the source into a new high-quality bitmap of the scaled size,
' then return it or put it on the control. Each call scales whatever size it is given, so calling
' one twice on the same control compounds the scaling.
Imports System.Drawing.Drawing2D

Public Class DPIHelper

    Private Shared m_DPI As SizeF
    'all this code happens only once and when your program starts with static new

    Shared Sub New()
        'Warning!!! not available at design time
        Using g As Graphics = Graphics.FromHwnd(IntPtr.Zero)
            ' At 120 DPI (125%) this gives 1.25 on each axis; at 96 DPI it gives 1.0, which the
            ' image methods treat as needing no scaling.
            m_DPI = New SizeF(g.DpiX / 96.0!, g.DpiY / 96.0!)
        End Using
    End Sub

    Public Shared ReadOnly Property DPI() As SizeF
        Get
            Return m_DPI
        End Get
    End Property

    Public Shared Function ScaleWidth(width As Integer) As Integer
        ' The Single product is rounded back to Integer, e.g. 15 * 1.25 = 18.75 becomes 19.
        Return width * m_DPI.Width
    End Function

    Public Shared Function ScaleHeight(height As Integer) As Integer
        Return height * m_DPI.Height
    End Function

    Public Shared Function ScaleSize(sz As Size) As Size
        Return New Size(ScaleWidth(sz.Width), ScaleHeight(sz.Height))
    End Function

    Public Shared Function ScaleFont(f As Font) As Font
        ' SizeInPoints is rounded to a whole number when passed to ScaleWidth, so an 8.25 pt font
        ' at 125% becomes 8 * 1.25 = 10 pt.
        Return New Font(f.Name, ScaleWidth(f.SizeInPoints), f.Style,
                        GraphicsUnit.Point)
    End Function

    Public Shared Sub ScaleControlImage(b As Button)
        ' Only the horizontal ratio decides; at 100% or below the button keeps its image.
        If m_DPI.Width > 1.0 AndAlso Not b.Image Is Nothing Then
            Dim sz As Size = b.Image.Size
            If sz.Width = 16 Or sz.Width = 15 Then 'Bug on screen 125% from Visual Studio 16x16 images
                Dim img As Image = b.Image
                sz = ScaleSize(sz)
                Dim bmp As New Bitmap(sz.Width, sz.Height)
                Using g As Graphics = Graphics.FromImage(bmp)
                    g.CompositingQuality = CompositingQuality.HighQuality
                    g.DrawImage(img, New Rectangle(0, 0, sz.Width, sz.Height))
                End Using
                b.Image = bmp
            End If
        End If
    End Sub

    'This is a bug in Visual Studio, 125% scaling need 16x16 images sources
    Public Shared Sub ScaleControlImageFrom200Percent(b As Button)
        ' Runs at every DPI other than exactly 200%, including 100%, where the image is shrunk to
        ' half its size.
        If m_DPI.Width <> 2.0 AndAlso Not b.Image Is Nothing Then
            b.Image = ScaleImageFrom200Percent(b.Image)
        End If
    End Sub

    Public Shared Sub ScaleControlImage(p As PictureBox)
        If m_DPI.Width > 1.0 AndAlso Not p.Image Is Nothing Then
            Dim sz As Size = p.Image.Size
            If sz = New Size(16, 16) Then
                Dim img As Image = p.Image
                sz = ScaleSize(sz)
                Dim bmp As New Bitmap(sz.Width, sz.Height)
                Using g As Graphics = Graphics.FromImage(bmp)
                    g.CompositingQuality = CompositingQuality.HighQuality
                    g.DrawImage(img, New Rectangle(0, 0, sz.Width, sz.Height))
                End Using
                p.Image = bmp
            End If
        End If
    End Sub

    Public Shared Function ScaleImage(img As Image) As Image
        If img Is Nothing Then Return Nothing
        If m_DPI.Width > 1.0 Then
            Dim sz As Size = ScaleSize(img.Size)
            Dim bmp As New Bitmap(sz.Width, sz.Height)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.CompositingQuality = CompositingQuality.HighQuality
                g.DrawImage(img, New Rectangle(0, 0, sz.Width, sz.Height))
            End Using
            Return bmp
        End If
        Return img
    End Function

    Public Shared Function ScaleImageFrom200Percent(img As Image) As Image
        If Not img Is Nothing AndAlso Not m_DPI.Width = 2.0 Then
            Dim sz As Size = img.Size
            ' A 32x32 source at 125% becomes 16x16, then 20x20. At exactly 200%, halving and
            ' doubling would give back the same size, so that case returns the original image.
            sz.Width /= 2
            sz.Height /= 2
            sz = ScaleSize(sz)
            Dim bmp As New Bitmap(sz.Width, sz.Height)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.CompositingQuality = CompositingQuality.HighQuality
                g.DrawImage(img, New Rectangle(0, 0, sz.Width, sz.Height))
            End Using
            Return bmp
        End If
        Return img
    End Function

    Public Shared Sub ScaleColumns(l As ListView)
        ' BeginUpdate holds off repainting until every column width has been changed.
        l.BeginUpdate()
        For Each c As ColumnHeader In l.Columns
            c.Width = ScaleWidth(c.Width)
        Next
        l.EndUpdate()
    End Sub

    Public Shared Sub ScaleListViewTiles(l As ListView)
        ' TileSize is multiplied on each call, so this must run only once per list view.
        l.TileSize = ScaleSize(l.TileSize)
    End Sub
End Class
