Imports System.Runtime.InteropServices

''' <summary>
''' An mfxBitstream with its own data block. Pointer writes the managed fields to the native copy
''' the encoder fills; UpdateFromUnmanaged reads them back.
''' </summary>
Class IntelMediaBuffer
    Implements IDisposable

    ''' <summary>
    ''' Managed copy of the bitstream header: the encoder sees changes to it only after Pointer is
    ''' read, and the encoder's output shows here only after UpdateFromUnmanaged.
    ''' </summary>
    Public Buffer As IntelMediaUnmanaged.mfxBitstream
    Private m_Pointer As IntPtr

    Public Sub New(ByVal length As Integer)
        ' The data block is left uninitialised; DataOffset and DataLength stay 0, so the bitstream
        ' starts empty with length bytes of room.
        Buffer.Data = Marshal.AllocHGlobal(length)
        Buffer.MaxLength = CUInt(length)
        m_Pointer = Marshal.AllocHGlobal(Marshal.SizeOf(GetType(IntelMediaUnmanaged.mfxBitstream)))
        Marshal.StructureToPtr(Buffer, m_Pointer, False)
    End Sub

    Public ReadOnly Property Pointer() As IntPtr
        Get
            ' Rewrites the native copy on each read, so anything the encoder wrote there that
            ' UpdateFromUnmanaged has not yet fetched is overwritten.
            Marshal.StructureToPtr(Buffer, m_Pointer, False)
            Return m_Pointer
        End Get
    End Property

    Public Sub UpdateFromUnmanaged()
        Buffer = CType(Marshal.PtrToStructure(m_Pointer, GetType(IntelMediaUnmanaged.mfxBitstream)), IntelMediaUnmanaged.mfxBitstream)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Each pointer is zeroed after it is freed, so a second Dispose frees nothing.
        If Buffer.Data <> IntPtr.Zero Then
            Marshal.FreeHGlobal(Buffer.Data)
            Buffer.Data = IntPtr.Zero
        End If
        If m_Pointer <> IntPtr.Zero Then
            Marshal.FreeHGlobal(m_Pointer)
            m_Pointer = IntPtr.Zero
        End If
    End Sub
End Class
