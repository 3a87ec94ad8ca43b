' Imports the GDI BitBlt function used to copy screen pixels between device contexts, together
' with SourceCopy as its raster operation for a plain copy.
Imports System.Runtime.InteropServices
Public Class GDI32
    <DllImport("gdi32.dll", CharSet:=CharSet.Auto, ExactSpelling:=True, SetLastError:=True)>
    Public Shared Function BitBlt(ByVal hDC As IntPtr, ByVal x As Int32, ByVal y As Int32, ByVal nWidth As Int32,
                                  ByVal nHeight As Int32, ByVal hSrcDC As IntPtr, ByVal xSrc As Int32, ByVal ySrc As Int32,
                                  ByVal dwRop As Int32) As Int32
    End Function


    Public Const SourceCopy As Int32 = &HCC0020
End Class
