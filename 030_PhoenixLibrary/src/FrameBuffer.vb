' Describes video frames passed between the codecs and surfaces. FrameBuffer is a planar picture
' made of FramePlane entries, each an unmanaged address with its row stride. UYVYBuffer is a
' packed input frame, held either as a managed byte array or as a native pointer. In both, Width
' and Height are read from Size.
Imports System.Drawing

Public Class FrameBuffer

    Public Size As Size
    Public Planes() As FramePlane
    Public Timestamp As Long
    Public ReadOnly Property Width() As Integer
        Get
            Return Size.Width
        End Get
    End Property
    Public ReadOnly Property Height() As Integer
        Get
            Return Size.Height
        End Get
    End Property
    Public Format As FrameFormat

End Class


Public Class FramePlane
    Public Stride As Integer
    Public Data As IntPtr
    Public Sub New(ByVal p As IntPtr, ByVal str As Integer)
        Data = p
        Stride = str
    End Sub
End Class

Public Class UYVYBuffer
    Public Size As Size
    Public Buffer As Byte()
    Public NativeBuffer As IntPtr
    Public Timestamp As Long
    Public Stride As Integer
    Public ReadOnly Property Width() As Integer
        Get
            Return Size.Width
        End Get
    End Property
    Public ReadOnly Property Height() As Integer
        Get
            Return Size.Height
        End Get
    End Property
End Class
