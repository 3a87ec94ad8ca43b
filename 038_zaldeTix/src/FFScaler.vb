' Wraps a native scaling instance that converts image planes from one size and pixel format to
' another. The constructor creates the instance and configures it with both sizes and formats. If
' either step fails, it releases the instance and throws VCException. Process passes the stored
' handle to the native scale call, so an object is only usable between a successful construction
' and disposal, when DisposeInternal destroys the handle and zeroes it.
Imports zaldeTix.vMixCodecLibrary


Public Class FFScaler
    Inherits VCBase

    Private m_Src As VCSize
    Private m_SrcFmt As Integer
    Private m_Dst As VCSize
    Private m_DstFmt As VCVideoFormat

    Private m_Instance As IntPtr

    Public ReadOnly Property SourceSize() As VCSize
        Get
            Return m_Src
        End Get

    End Property
    Public ReadOnly Property SourceFormat() As Integer
        Get
            Return m_SrcFmt

        End Get
    End Property

    Public Sub New(ByVal src As VCSize, ByVal srcFormat As Integer, ByVal dst As VCSize, ByVal dstFormat As Integer)
        m_Src = src
        m_SrcFmt = srcFormat

        m_Dst = dst
        ' The destination format is stored as a VCVideoFormat, while the original integer is what
        ' gets handed to FF_SetScaler.
        m_DstFmt = CType(dstFormat, VCVideoFormat)

        '' Create a new FF Instance
        m_Instance = FF_CreateInstance()
        If m_Instance = IntPtr.Zero Then
            Throw New VCException("Could not create FF Instance.")
        End If

        '' Try to set the scaler for the instance.
        Dim res As Integer = FF_SetScaler(m_Instance, _
                                  src.Width, src.Height, srcFormat, _
                                  dst.Width, dst.Height, dstFormat)

        '' Check for errors
        If res <> 0 Then
            ' The instance is destroyed before throwing because a constructor that throws leaves
            ' the caller no object to dispose.
            FF_DestroyInstance(m_Instance)
            m_Instance = IntPtr.Zero
            Throw New VCException("Could not create scaler: " & res)

        End If
    End Sub
    ''' <summary>
    ''' srcY and srcH select the horizontal band of the source to scale; any nonzero native result
    ''' becomes a VCException.
    ''' </summary>
    Public Sub Process(ByVal srcSlice() As IntPtr, ByVal srcStride() As Integer, ByVal srcY As Integer, ByVal srcH As Integer, _
                       ByVal dst() As IntPtr, ByVal dstStride() As Integer)
        '' Scale the image
        Dim retVal As Integer = FF_Scale(m_Instance, srcSlice, srcStride, srcY, srcH, dst, dstStride)

        '' Check if everything went OK
        If retVal <> 0 Then
            Throw New VCException("Scale error")
        End If
    End Sub

    Protected Overrides Sub DisposeInternal()
        If m_Instance <> IntPtr.Zero Then
            FF_DestroyInstance(m_Instance)
            m_Instance = IntPtr.Zero
        End If
        MyBase.DisposeInternal()
    End Sub

End Class
