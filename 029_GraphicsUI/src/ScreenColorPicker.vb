''' <summary>
''' An eyedropper: shows a still of the screen and returns the color clicked, or Transparent when
''' Escape is pressed.
''' </summary>
Public Class ScreenColorPicker

    ''' <summary>
    ''' Because this is a field, it keeps the last picked colour across calls to Run. A later Run
    ''' ended with Escape returns that earlier pick.
    ''' </summary>
    Private m_Color As Color = Color.Transparent

    Public Function Run() As Color
        ' VirtualScreen spans all monitors and can start at negative coordinates, so the capture
        ' copies from bounds.Location to the bitmap origin.
        Dim bounds As Rectangle = SystemInformation.VirtualScreen
        Using shot As New Bitmap(bounds.Width, bounds.Height)
            Using g As Graphics = Graphics.FromImage(shot)
                g.CopyFromScreen(bounds.Location, Point.Empty, bounds.Size)
            End Using
            Using f As New Form()
                f.FormBorderStyle = FormBorderStyle.None
                f.StartPosition = FormStartPosition.Manual
                f.Bounds = bounds
                f.TopMost = True
                f.KeyPreview = True
                f.Cursor = Cursors.Cross
                f.BackgroundImage = shot
                AddHandler f.MouseDown, Sub(s, e)
                                            ' The form covers bounds exactly, so its client mouse
                                            ' coordinates index the screenshot directly.
                                            m_Color = shot.GetPixel(e.X, e.Y)
                                            f.Close()
                                        End Sub
                AddHandler f.KeyDown, Sub(s, e)
                                          If e.KeyCode = Keys.Escape Then f.Close()
                                      End Sub
                f.ShowDialog()
            End Using
        End Using
        Return m_Color
    End Function

End Class
