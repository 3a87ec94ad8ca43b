' Draws the mouse cursor into a 32-bit pixel buffer. Draw takes a GDICursorState from BeginDraw
' and, when it is not Nothing, passes it to EndDraw. EndDraw paints the cursor and then deletes
' the icon bitmaps the state holds. Colour cursors are drawn by GDI through a 128-pixel scratch
' DIB, and monochrome cursors are decoded from the mask bitmap bit by bit.
Imports System.Runtime.InteropServices
Imports System.Text
Partial Public Class GDICursor
    Implements IDisposable

    Public Sub New()
        ' The scratch DIB is CURSORDIMENSION square, so on the colour path DrawSize and
        ' CursorOffset must fit within 128 pixels in each direction.
        m_Buffer = New GDIDIB(New Size(CURSORDIMENSION, CURSORDIMENSION))
    End Sub
    ''' <summary>
    ''' Carries one cursor snapshot into EndDraw: CI and II are the raw cursor and icon info,
    ''' Location the pixel in data where drawing starts, DrawSize the area touched, CursorSize the
    ''' full bitmap size used for bit indexing, and CursorOffset the shift applied within the area.
    ''' </summary>
    Public Class GDICursorState
        Public CI As New CURSORINFO
        Public II As New ICONINFO
        Public Location As Point
        Public DrawSize As Size
        Public CursorSize As Size
        Public CursorOffset As Point

    End Class
    ''' <summary>
    ''' Copies raw bitmap bits into the managed array and returns the number of bytes written.
    ''' </summary>
    <DllImport("gdi32.dll")> Private Shared Function GetBitmapBits(ByVal hbmp As IntPtr, ByVal cbBuffer As Int32, ByVal lpvBits As Byte()) As Int32
    End Function

    <DllImport("user32.dll")>
    Private Shared Function GetCursorInfo(ByRef pci As CURSORINFO) As Boolean
    End Function


    <DllImport("user32.dll", CharSet:=CharSet.Auto, ExactSpelling:=True)>
    Private Shared Function GetSystemMetrics(
            nIndex As Int32) As Int32
    End Function


    ''' <summary>
    ''' GetIconInfo creates hbmMask and hbmColor for the caller, who must delete them; EndDraw does
    ''' this in its Finally.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure ICONINFO
        Public fIcon As Boolean
        Public xHotspot As Int32
        Public yHotspot As Int32
        Public hbmMask As IntPtr
        Public hbmColor As IntPtr
    End Structure

    <DllImport("user32.dll")>
    Private Shared Function GetIconInfo(hIcon As IntPtr,
          ByRef piconinfo As ICONINFO) As Boolean
    End Function

    <System.Runtime.InteropServices.DllImportAttribute("user32.dll", CharSet:=System.Runtime.InteropServices.CharSet.Auto, ExactSpelling:=True)>
    Private Shared Function DrawIcon(hDC As IntPtr, x As Int32, y As Int32, hIcon As IntPtr) As Boolean
    End Function


    <Runtime.InteropServices.DllImport("gdi32.dll", CharSet:=CharSet.Auto, ExactSpelling:=True)>
    Private Shared Function DeleteObject(ByVal h As IntPtr) As Boolean

    End Function


    ''' <summary>
    ''' As Win32 requires, cbSize must hold the structure's size before GetCursorInfo is called.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure CURSORINFO
        Public cbSize As Integer
        Public flags As Int32
        Public hCursor As IntPtr

        Public ptScreenPos As Point
    End Structure


    Public Const CURSORDIMENSION As Int32 = 128

    Public Sub Draw(data As IntPtr, stride As Int32, rgn As Rectangle)

        Dim s As GDICursorState = BeginDraw(rgn)
        If s IsNot Nothing Then
            EndDraw(s, data, stride)
        End If

    End Sub
    ''' <summary>
    ''' Location and DrawSize are in pixels of data, and the caller must keep the area inside the
    ''' buffer; only the monochrome path skips negative positions.
    ''' </summary>
    Public Sub EndDraw(s As GDICursorState, data As IntPtr, stride As Int32)

        Try
            ' Colour path: the target area is copied into the scratch buffer one row at a time,
            ' DrawSize.Width*4 bytes per row, stepping by stride in data and by the buffer's own
            ' stride. DrawIcon then paints over it, so GDI handles the blending, and the result is
            ' copied back the same way.
            If s.II.hbmColor <> IntPtr.Zero Then
                Dim ptr As IntPtr = data.ToInt64() + s.Location.Y * stride + s.Location.X * 4
                Dim ptr2 As IntPtr = m_Buffer.Data
                For y As Int32 = 0 To s.DrawSize.Height - 1
                    Kernel32.CopyMemory(ptr2, ptr, s.DrawSize.Width * 4)
                    ptr = ptr.ToInt64 + stride
                    ptr2 = ptr2.ToInt64 + m_Buffer.Stride
                Next
                DrawIcon(m_Buffer.DC, s.CursorOffset.X, s.CursorOffset.Y, s.CI.hCursor)
                ptr = data.ToInt64() + s.Location.Y * stride + s.Location.X * 4
                ptr2 = m_Buffer.Data
                For y As Int32 = 0 To s.DrawSize.Height - 1
                    Kernel32.CopyMemory(ptr, ptr2, s.DrawSize.Width * 4)
                    ptr = ptr.ToInt64 + stride
                    ptr2 = ptr2.ToInt64 + m_Buffer.Stride
                Next

                ' The Finally still runs, so the bitmaps are deleted on this path too.
                Exit Sub
            End If

            ' The mask bitmap holds two planes of the same size at one bit per pixel, so a 32 by
            ' 32 cursor needs 32*32*2/8 = 256 bytes; / yields a Double that is rounded into the
            ' Int32.
            Dim dibBits As Int32 = s.CursorSize.Width * s.CursorSize.Height * 2 / 8
            Dim cursorBits(dibBits - 1) As Byte

            ' The second plane starts here, at byte 128 for a 32 by 32 cursor; the first plane is
            ' read as drawByte and the second as maskByte.
            Dim dibMaskOffset As Int32 = s.CursorSize.Width * s.CursorSize.Height / 8


            ' A short read leaves the buffer unpainted.
            If GetBitmapBits(s.II.hbmMask, dibBits, cursorBits) <> dibBits Then Exit Sub


            For y As Int32 = 0 To s.DrawSize.Height - 1
                For x As Int32 = 0 To s.DrawSize.Width - 1
                    ' Rows are packed CursorSize.Width bits apart with the highest bit first: x 10
                    ' in row 2 of a 32-wide cursor is byte (2*32+10)\8 = 9, bit 7 - 10 Mod 8 = 5.
                    Dim b As Int32 = (y * s.CursorSize.Width + x) \ 8
                    Dim off As Int32 = 7 - x Mod 8
                    Dim maskByte As Byte = cursorBits(b + dibMaskOffset)
                    Dim drawByte As Byte = cursorBits(b)

                    ' A position above or left of the buffer gives a negative byte offset, and
                    ' that pixel is skipped.
                    Dim r As Int32 = (s.Location.Y + y + s.CursorOffset.Y) * stride
                    If r < 0 Then Continue For
                    Dim c As Int32 = (s.Location.X + x + s.CursorOffset.X) * 4
                    If c < 0 Then Continue For

                    Dim offset As Int32 = r + c


                    ' OR-ing 2^off leaves the byte unchanged only if that bit is already set. Both
                    ' bits set inverts the pixel, drawByte alone leaves it unchanged, maskByte
                    ' alone writes Int32.MaxValue, and neither writes 0.
                    If drawByte = (drawByte Or Math.Pow(2, off)) Then

                        If maskByte = (maskByte Or Math.Pow(2, off)) Then
                            Dim pixel As Int32 = Runtime.InteropServices.Marshal.ReadInt32(data, offset)
                            Dim bytes() As Byte = BitConverter.GetBytes(pixel)

                            ' Inverts the three low bytes, the colour channels of the
                            ' little-endian BGRA pixel, and sets the top byte to 255.
                            bytes(0) = 255 - bytes(0)
                            bytes(1) = 255 - bytes(1)
                            bytes(2) = 255 - bytes(2)
                            bytes(3) = 255

                            pixel = BitConverter.ToInt32(bytes, 0)

                            Runtime.InteropServices.Marshal.WriteInt32(data, offset, pixel)
                        End If

                    Else
                        If maskByte = (maskByte Or Math.Pow(2, off)) Then
                            ' Int32.MaxValue has 255 in each colour byte and 127 in the top byte.
                            Runtime.InteropServices.Marshal.WriteInt32(data, offset, Int32.MaxValue)
                        Else
                            Runtime.InteropServices.Marshal.WriteInt32(data, offset, 0)
                        End If
                    End If
                Next
            Next
        Catch ex As Exception
            ' The exception thrown here carries the drawing geometry along with the original
            ' exception text.
            Dim sb As New StringBuilder
            If s IsNot Nothing Then
                sb.AppendLine("Stride: " & stride.ToString())
                sb.AppendLine("Location: " & s.Location.X.ToString() & "," & s.Location.Y.ToString())
                sb.AppendLine("CursorOffset: " & s.CursorOffset.X.ToString() & "," & s.CursorOffset.Y.ToString())
                sb.AppendLine("DrawSize: " & s.DrawSize.Width.ToString() & "," & s.DrawSize.Height.ToString())
                sb.AppendLine(ex.ToString())
                Throw New Exception(sb.ToString())
            Else
                Throw
            End If
        Finally
            ' The icon bitmaps belong to the state and are deleted on every path, including
            ' errors.
            If s IsNot Nothing Then
                If s.II.hbmColor <> IntPtr.Zero Then
                    DeleteObject(s.II.hbmColor)
                End If
                If s.II.hbmMask <> IntPtr.Zero Then
                    DeleteObject(s.II.hbmMask)
                End If
            End If
        End Try

    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ''' <summary>
    ''' Only m_Buffer is owned; a second call does nothing, because the buffer is set to Nothing and
    ''' disposedValue to True.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If m_Buffer IsNot Nothing Then
                m_Buffer.Dispose()
                m_Buffer = Nothing
            End If
        End If
        Me.disposedValue = True
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region


    Private m_Buffer As GDIDIB
End Class
