' Plain data holders for video frames. FrameBuffer describes a planar frame whose planes are
' native pointers with strides, as a decoder produces. UYVYBuffer carries packed UYVY input for an
' encoder, either as a managed array or as a native pointer, together with a capture time in
' 100-ns ticks.
Imports System.Drawing
Public Class FrameBuffer
    Public Size As Size
    Public Planes() As FramePlane
    Public Timestamp As Long
    Public Format As FrameFormat

    Public Sub New(ByVal w As Integer, ByVal h As Integer, ByVal p() As FramePlane, ByVal f As FrameFormat)
        Size = New Size(w, h)
        ' The array reference is stored, not copied, so later changes to its elements show
        ' through.
        Planes = p
        Format = f
    End Sub

    Public ReadOnly Property Width As Integer
        Get
            Return Size.Width
        End Get
    End Property

    Public ReadOnly Property Height As Integer
        Get
            Return Size.Height
        End Get
    End Property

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
    Public Buffer() As Byte
    Public NativeBuffer As IntPtr
    Public TimestampTicks As Long
    Public Stride As Integer

    Public Sub New(ByVal w As Integer, ByVal h As Integer, ByVal str As Integer, ByVal b() As Byte, ByVal p As IntPtr)
        Size = New Size(w, h)
        Stride = str
        Buffer = b
        NativeBuffer = p
    End Sub

    ''' <summary>
    ''' Converts 100-ns ticks to 90 kHz units as ticks * 90 / 10000; for example, 10,000,000 ticks
    ''' (1 s) give 90000.
    ''' </summary>
    Public ReadOnly Property TimestampRtp As Long
        Get
            Dim l As Long = TimestampTicks * 90
            l = l / 10000
            Return l
        End Get
    End Property

    Public ReadOnly Property Width As Integer
        Get
            Return Size.Width
        End Get
    End Property

    Public ReadOnly Property Height As Integer
        Get
            Return Size.Height
        End Get
    End Property
End Class
