Imports System.Runtime.InteropServices
Imports DirectShowLib
Imports VCMWrapper
Imports Xunit

Public Class VCMWrapperTests
    <Fact>
    Public Sub FourCCHelpersMapCodesAndGuids()
        Dim mjpg As Integer = VCM.StringToFourCC("MJPG")
        Assert.Equal(&H47504A4D, mjpg)
        Assert.Equal(0, VCM.StringToFourCC("MJPEG"))
        Assert.Equal(MediaSubType.MJPG, VCM.FourCCToGUID(VCM.StringToFourCC("mjpg")))
        ' A code below &H10000000 keeps its leading zeros.
        Assert.Equal(New Guid("00000020-0000-0010-8000-00AA00389B71"), VCM.FourCCToGUID(VCM.RGB32))
        Assert.Equal(VCM.RGB32, VCM.GUIDToFourCC(MediaSubType.ARGB32))
        Assert.Equal(VCM.RGB24, VCM.GUIDToFourCC(MediaSubType.RGB24))
        Assert.Equal(VCM.UYVY, VCM.GUIDToFourCC(MediaSubType.UYVY))
    End Sub
End Class
