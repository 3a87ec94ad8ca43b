''' <summary>
''' Platform pixel helpers for the capture server. They copy a region of 4-byte source pixels into a
''' destination of DestBytesPerPixel, returning a Boolean the server uses to send either the buffer
''' or a zero pointer. They also clear buffers and give the step that ModRec aligns rectangles to.
''' HAL picks the platform class.
''' </summary>
Public MustInherit Class DesktopUtils

    Public MustOverride ReadOnly Property DestBytesPerPixel As Integer
    Public MustOverride Function CopyRGBA(ByVal src As IntPtr, ByVal prevSrc As IntPtr, ByVal srcStride As Integer,
                                          ByVal dst As IntPtr, ByVal dstStride As Integer,
                                          ByVal sz As Size) As Boolean
    Public MustOverride Sub ClearRGBA(ByVal src As IntPtr, ByVal srcStride As Integer, ByVal sz As Size)
    Public MustOverride Sub ClearDest(ByVal dst As IntPtr, ByVal dstStride As Integer, ByVal sz As Size)
    Public MustOverride ReadOnly Property PixelAlign() As Integer

    Protected Sub New()
    End Sub

    Public Shared Function Create() As DesktopUtils
        Return HAL.CreateUtils()
    End Function

End Class
