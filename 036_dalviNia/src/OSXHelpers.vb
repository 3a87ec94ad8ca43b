<StructLayout(LayoutKind.Sequential)>
Public Structure CGPoint
    Public X As Double
    Public Y As Double
End Structure

<StructLayout(LayoutKind.Sequential)>
Public Structure CGSize
    Public Width As Double
    Public Height As Double
End Structure

Public Class OSXHelpers

    ''' <summary>
    ''' Symbols read from the system libraries at run time.
    ''' </summary>
    Public Class Dlfcn

        Private Const RTLD_NOW As Integer = 2

        <DllImport("libSystem.dylib")>
        Public Shared Function dlopen(path As String, mode As Integer) As IntPtr
        End Function

        <DllImport("libSystem.dylib")>
        Public Shared Function dlsym(handle As IntPtr, symbol As String) As IntPtr
        End Function

        Public Shared Function GetSymbol(library As String, symbol As String) As IntPtr
            Return dlsym(dlopen(library, RTLD_NOW), symbol)
        End Function

        ''' <summary>
        ''' The kCFBooleanTrue constant of CoreFoundation.
        ''' </summary>
        Public Shared ReadOnly Property CFBooleanTrue As IntPtr
            Get
                Return Marshal.ReadIntPtr(GetSymbol("/System/Library/Frameworks/CoreFoundation.framework/CoreFoundation", "kCFBooleanTrue"))
            End Get
        End Property

    End Class

    ''' <summary>
    ''' An Objective-C block whose invoke function is a managed callback. It is set up as a stack
    ''' block without copy helpers, so the runtime copies it to the heap when it keeps it.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure BlockLiteral
        Public isa As IntPtr
        Public flags As Integer
        Public reserved As Integer
        Public invoke As IntPtr
        Public descriptor As IntPtr

        Private Shared s_Descriptor As IntPtr

        Public Sub SetupBlock(invokeFunction As IntPtr)
            If s_Descriptor = IntPtr.Zero Then
                ' Block descriptor: reserved, then the size of the block literal.
                Dim p As IntPtr = Marshal.AllocHGlobal(IntPtr.Size * 2)
                Marshal.WriteIntPtr(p, 0, IntPtr.Zero)
                Marshal.WriteIntPtr(p, IntPtr.Size, New IntPtr(Marshal.SizeOf(GetType(BlockLiteral))))
                s_Descriptor = p
            End If
            isa = Dlfcn.GetSymbol("/usr/lib/libSystem.dylib", "_NSConcreteStackBlock")
            flags = 0
            reserved = 0
            invoke = invokeFunction
            descriptor = s_Descriptor
        End Sub
    End Structure

End Class
