''' <summary>
''' Captures a display with GDI into two device-independent bitmaps, both sized to the display when
''' the capture is constructed. Capture blits from the screen DC into the first bitmap, either the
''' whole display rectangle or r shifted by the display origin. It returns that bitmap as Data, the
''' second as DataPrev, draws the cursor if enabled, and then swaps the two, so the next frame keeps
''' this one as its previous frame. A failed blit returns Error without swapping. The bitmaps keep
''' their construction size, so a region must fit inside them.
''' </summary>
Public Class GDICapture
    Inherits Win32CaptureBase

    Public Sub New(r As DesktopDisplay, s As DesktopSettingsBase)
        MyBase.New(r, s)


        ReDim m_DIB(1)
        For x As Int32 = 0 To m_DIB.Length - 1
            m_DIB(x) = New GDIDIB(r.GetRectangle().Size)

        Next
        m_Cursor = New GDICursor()

    End Sub

    Public Overrides Function Capture(ByRef d As DesktopCaptureData, r As Rectangle) As DesktopCaptureResult
        Dim rd As Rectangle = m_Display.GetRectangle()

        If r <> Rectangle.Empty Then
            r.X += rd.X
            r.Y += rd.Y
            rd = r
        End If

        Dim dcCaptureBuffer As IntPtr = User32.GetDC(IntPtr.Zero)
        Dim copied As Int32
        Try

            copied = GDI32.BitBlt(m_DIB(0).DC, 0, 0, rd.Width, rd.Height, dcCaptureBuffer, rd.X, rd.Y, GDI32.SourceCopy)
        Finally
            User32.ReleaseDC(IntPtr.Zero, dcCaptureBuffer)
        End Try
        ' A failed copy leaves an old frame in the buffer.
        If copied = 0 Then Return DesktopCaptureResult.Error

        d.Data = m_DIB(0).Data
        d.DataPrev = m_DIB(1).Data
        d.Stride = m_DIB(0).Stride
        d.Size = rd.Size()

        If m_Settings.ShowCursor Then
            m_Cursor.Draw(d.Data, d.Stride, rd)
        End If

        Dim dib2 As GDIDIB = m_DIB(0)
        m_DIB(0) = m_DIB(1)
        m_DIB(1) = dib2
        Return DesktopCaptureResult.Completed
    End Function


    Protected Overrides Sub DisposeInternal()
        If m_DIB IsNot Nothing Then
            For x As Int32 = 0 To m_DIB.Length - 1
                m_DIB(x).Dispose()
            Next
            m_DIB = Nothing
        End If
        If m_Cursor IsNot Nothing Then
            m_Cursor.Dispose()
            m_Cursor = Nothing
        End If
    End Sub


    Private m_DIB() As GDIDIB
    Private m_Cursor As GDICursor

End Class
