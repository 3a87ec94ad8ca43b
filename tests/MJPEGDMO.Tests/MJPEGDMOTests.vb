Imports System.Runtime.InteropServices
Imports DirectShowLib
Imports DirectShowLib.DMO
Imports Xunit

Public Class MJPEGDMOTests
    ''' <summary>
    ''' HRESULTs returned by the DMO methods; success is 0.
    ''' </summary>
    Private Const DMO_E_NO_MORE_ITEMS As Integer = &H80040206
    Private Const DMO_E_TYPE_NOT_ACCEPTED As Integer = &H80040205

    <Fact>
    Public Sub NegotiatesTypesUpToTheEncoder()
        Dim dmo As IMediaObject = New Global.MJPEGDMO.MJPEGDMO()
        Dim pmt As New AMMediaType
        ' Input types are listed by index: 0 is UYVY, 1 is YUY2, and index 2 is past the end.
        Assert.Equal(0, dmo.GetInputType(0, 0, pmt))
        Assert.Equal(MediaSubType.UYVY, pmt.subType)
        Assert.Equal(0, dmo.GetInputType(0, 1, pmt))
        Assert.Equal(MediaSubType.YUY2, pmt.subType)
        Assert.Equal(DMO_E_NO_MORE_ITEMS, dmo.GetInputType(0, 2, pmt))

        Dim outType As New AMMediaType
        Assert.Equal(0, dmo.GetOutputType(0, 0, outType))
        Assert.Equal(MediaSubType.MJPG, outType.subType)
        ' The output type's format block is a VideoInfoHeader in COM task memory, which the caller
        ' must free.
        Dim v = CType(Marshal.PtrToStructure(outType.formatPtr, GetType(VideoInfoHeader)), VideoInfoHeader)
        Marshal.FreeCoTaskMem(outType.formatPtr)
        ' AvgTimePerFrame is in 100 ns units: 400000 is 40 ms, i.e. 25 fps.
        Assert.Equal(400000L, v.AvgTimePerFrame)
        Assert.Equal(24S, v.BmiHeader.BitCount)
        ' The compression field is the four ASCII bytes of "MJPG" read as one integer.
        Assert.Equal(VCMFourCC("MJPG"), v.BmiHeader.Compression)

        ' A YUY2 VideoInfo type is accepted up to the Intel encoder, which this machine lacks.
        Dim input As New AMMediaType With {.majorType = MediaType.Video, .subType = MediaSubType.YUY2, .formatType = FormatType.VideoInfo}
        Dim vi As New VideoInfoHeader With {.AvgTimePerFrame = 400000}
        vi.BmiHeader.Width = 640
        vi.BmiHeader.Height = 480
        ' The format block is copied into COM task memory as a media type requires, and freed
        ' after both calls.
        input.formatSize = Marshal.SizeOf(vi)
        input.formatPtr = Marshal.AllocCoTaskMem(input.formatSize)
        Marshal.StructureToPtr(vi, input.formatPtr, False)
        Assert.Equal(DMO_E_TYPE_NOT_ACCEPTED, dmo.SetInputType(0, input, DMOSetType.None))
        input.subType = MediaSubType.RGB24
        ' RGB24 is refused as well, since it is not among the listed input types.
        Assert.Equal(DMO_E_TYPE_NOT_ACCEPTED, dmo.SetInputType(0, input, DMOSetType.None))
        Marshal.FreeCoTaskMem(input.formatPtr)
    End Sub

    <Fact>
    Public Sub QualityIsClampedAndKeptForTheNextInstance()
        Dim c As IAMVideoCompression = New Global.MJPEGDMO.MJPEGDMO()
        Dim q As Double
        ' Values above 1 clamp to 1.0, and 0 clamps up to 0.01.
        c.put_Quality(2)
        c.get_Quality(q)
        Assert.Equal(1.0, q)
        c.put_Quality(0)
        c.get_Quality(q)
        Assert.Equal(0.01, q)
        c.put_Quality(0.75)
        ' A new instance reads back 0.75, so the last quality set outlives the object it was set
        ' on. Later tests start from 0.75.
        CType(New Global.MJPEGDMO.MJPEGDMO(), IAMVideoCompression).get_Quality(q)
        Assert.Equal(0.75, q)
    End Sub

    <Fact>
    Public Sub GetInfoFillsTheCallersBuffers()
        Dim c As IAMVideoCompression = New Global.MJPEGDMO.MJPEGDMO()
        ' The version buffer starts as "old" to show GetInfo replaces its contents rather than
        ' appending.
        Dim version As New Text.StringBuilder("old", 16), description As New Text.StringBuilder(16)
        Dim cbVersion, cbDescription, keyRate, pFrames As Integer
        Dim quality As Double
        Dim caps As CompressionCaps
        Assert.Equal(0, c.GetInfo(version, cbVersion, description, cbDescription, keyRate, pFrames, quality, caps))
        Assert.Equal("1.0", version.ToString())
        Assert.Equal("MJPEG", description.ToString())
        ' The counts are bytes at two per character with no terminator: "1.0" gives 6 and "MJPEG"
        ' gives 10.
        Assert.Equal(6, cbVersion)
        Assert.Equal(10, cbDescription)
    End Sub

    Private Shared Function VCMFourCC(ByVal s As String) As Integer
        ' Packs the first four ASCII bytes in the machine's byte order, the way a FourCC is
        ' stored; s needs at least four characters.
        Return BitConverter.ToInt32(Text.Encoding.ASCII.GetBytes(s), 0)
    End Function
End Class
