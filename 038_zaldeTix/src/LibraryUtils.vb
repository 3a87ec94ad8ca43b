Imports System.Runtime.InteropServices

Public Class LibraryUtils
    <DllImport("kernel32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Shared Function LoadLibraryW(lpFileName As String) As IntPtr
    End Function

    ''' <summary>
    ''' Loads a native library from beside this assembly, so later imports of the same name resolve
    ''' to it. A library that is missing is logged and skipped.
    ''' </summary>
    Public Shared Function LoadLibrary(name As String) As IntPtr
        Dim path = IO.Path.Combine(IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly.Location), name)
        Dim h = LoadLibraryW(path)
        If h = IntPtr.Zero Then
            VCLogging.WriteWarning("LibraryUtils.LoadLibrary: " & name & "," & Marshal.GetLastWin32Error)
        End If
        Return h
    End Function
End Class
