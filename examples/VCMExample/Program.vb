Imports System.Runtime.InteropServices
Imports VCMWrapper

' Lists the installed Video for Windows compressors and compresses one UYVY frame with the one named on the command line (MJPG by default).
Module Program
    Function Main(ByVal args() As String) As Integer
        Try
            For Each codec In VCM.GetCodecs()
                Console.WriteLine("{0}  {1}", codec.szName, codec.szDescription)
            Next
            Dim fcc As String = If(args.Length > 0, args(0), "MJPG")
            Dim size As New Drawing.Size(640, 480)
            Using v As New VCM(VCM.UYVY, VCM.StringToFourCC(fcc), size)
                Dim frame As IntPtr = Marshal.AllocHGlobal(size.Width * size.Height * 2)
                Dim result As IntPtr = Marshal.AllocHGlobal(v.GetOutputFormat().bmiHeader.biSizeImage)
                Console.WriteLine("Compressed one frame to {0} bytes", v.Compress(frame, result))
                Marshal.FreeHGlobal(frame)
                Marshal.FreeHGlobal(result)
            End Using
            Return 0
        Catch ex As Exception
            ' Video for Windows (msvfw32.dll) is a Windows system library.
            Console.WriteLine("Stopped: " & ex.Message)
            Return 1
        End Try
    End Function
End Module
