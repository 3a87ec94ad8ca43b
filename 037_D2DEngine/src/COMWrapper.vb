Imports System.Runtime.InteropServices

''' <summary>
''' Releases a COM object at the end of a Using block. Nothing is allowed and ignored.
''' </summary>
Public Class COMWrapper
    Implements IDisposable

    Private m_Object As Object

    Public Sub New(ByVal o As Object)
        m_Object = o
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If m_Object IsNot Nothing Then
            Marshal.ReleaseComObject(m_Object)
            m_Object = Nothing
        End If
    End Sub

End Class
