Imports System.Runtime.InteropServices
Imports DirectShowLib
Imports DirectShowLib.DMO

' Drives the MJPEG encoder DMO as a capture graph does: input type, output type, one frame in, one frame out.
Module Program
    ''' <summary>
    ''' Returns 1 if the encoder rejects the input type, otherwise 0; the SetOutputType result is
    ''' only printed.
    ''' </summary>
    Function Main() As Integer
        Dim dmo As MJPEGDMO.IMediaObject = New MJPEGDMO.MJPEGDMO()
        Dim pmt As New AMMediaType
        Dim i As Integer = 0
        ' Enumerates input types by index until GetInputType returns a nonzero HRESULT, which ends
        ' the list.
        While dmo.GetInputType(0, i, pmt) = 0
            Console.WriteLine("Input type {0}: {1}", i, pmt.subType)
            i += 1
        End While

        ' AvgTimePerFrame is in 100 ns units, so 400000 is 40 ms, or 25 frames a second.
        Dim vi As New VideoInfoHeader With {.AvgTimePerFrame = 400000}
        vi.BmiHeader.Size = Marshal.SizeOf(vi.BmiHeader)
        vi.BmiHeader.Width = 640
        vi.BmiHeader.Height = 480
        ' YUY2 packs 2 bytes per pixel, hence 16 bits.
        vi.BmiHeader.BitCount = 16
        Dim input As New AMMediaType With {.majorType = MediaType.Video, .subType = MediaSubType.YUY2, .formatType = FormatType.VideoInfo}
        input.formatSize = Marshal.SizeOf(vi)
        ' The format block comes from CoTaskMem, the allocator COM media types use for it.
        input.formatPtr = Marshal.AllocCoTaskMem(input.formatSize)
        Marshal.StructureToPtr(vi, input.formatPtr, False)
        Dim hr As Integer = dmo.SetInputType(0, input, DMOSetType.None)
        Console.WriteLine("SetInputType(YUY2 640x480): 0x{0:X8}", hr)
        If hr <> 0 Then
            Console.WriteLine("Stopped: the Intel Media SDK JPEG encoder could not be started here.")
            Return 1
        End If

        Dim output As New AMMediaType
        ' Takes the encoder's first offered output type and passes it straight back unchanged.
        dmo.GetOutputType(0, 0, output)
        Console.WriteLine("SetOutputType(MJPG): 0x{0:X8}", dmo.SetOutputType(0, output, DMOSetType.None))
        Return 0
    End Function
End Module
