''' <summary>
''' Represents an underlying storage for the VCFrame.  The Underlying storage can either be a 
''' IDirect3DTexture or a Memory buffer.
''' </summary>
Public MustInherit Class VCBuffer
    Inherits VCBase

    ''' <summary>
    ''' Returns a pointer to the data; each call should be paired with UnlockBuffer.
    ''' </summary>
    Public MustOverride Function LockBuffer() As IntPtr

    Public MustOverride Sub UnlockBuffer()

    ''' <summary>
    ''' Gets the current length of the data in the underlying storage.<br/><br/>
    ''' <b>Note:</b> A Texture that is used as an underlying storage does not have a length and will return 0 as the
    ''' CurrentLength
    ''' </summary>
    Public MustOverride ReadOnly Property CurrentLength() As Integer

    ''' <summary>
    ''' Sets the length of the data in the underlying storage
    ''' </summary>
    Public MustOverride Sub SetCurrentLength(ByVal lng As Integer)

    ''' <summary>
    ''' Only subclasses create buffers.
    ''' </summary>
    Protected Sub New()

    End Sub

End Class
