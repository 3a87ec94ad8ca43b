Imports System.Runtime.InteropServices

''' <summary>
''' Turns packed UYVY frames into YUY2 by swapping each byte pair, into a buffer of its own.
''' </summary>
Class UYVY2YUY2Converter
    Implements IDisposable

    Private m_Length As Integer
    Private m_Data() As Byte
    Private m_Output As IntPtr

    Public Sub New(ByVal width As Integer, ByVal height As Integer)
        m_Length = width * height * 2
        ReDim m_Data(m_Length - 1)
        m_Output = Marshal.AllocHGlobal(m_Length)
    End Sub

    Public Function Convert(ByVal input As IntPtr) As IntPtr
        Marshal.Copy(input, m_Data, 0, m_Length)
        For i As Integer = 0 To m_Length - 2 Step 2
            Dim b As Byte = m_Data(i)
            m_Data(i) = m_Data(i + 1)
            m_Data(i + 1) = b
        Next
        Marshal.Copy(m_Data, 0, m_Output, m_Length)
        Return m_Output
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If m_Output <> IntPtr.Zero Then
            Marshal.FreeHGlobal(m_Output)
            m_Output = IntPtr.Zero
        End If
    End Sub
End Class
