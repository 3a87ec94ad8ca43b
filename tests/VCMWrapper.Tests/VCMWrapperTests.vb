Imports System.Runtime.InteropServices
Imports DirectShowLib
Imports VCMWrapper
Imports Xunit

Public Class VCMWrapperTests
    <Fact>
    Public Sub FourCCHelpersMapCodesAndGuids()
        Dim mjpg As Integer = VCM.StringToFourCC("MJPG")
        ' The first character goes into the low byte: M, J, P and G are &H4D, &H4A, &H50 and &H47,
        ' read from low byte to high.
        Assert.Equal(&H47504A4D, mjpg)
        ' A five-character string is not a FourCC and yields 0.
        Assert.Equal(0, VCM.StringToFourCC("MJPEG"))
        ' Lower-case "mjpg" maps to the same subtype GUID as upper case.
        Assert.Equal(MediaSubType.MJPG, VCM.FourCCToGUID(VCM.StringToFourCC("mjpg")))
        ' A code below &H10000000 keeps its leading zeros.
        Assert.Equal(New Guid("00000020-0000-0010-8000-00AA00389B71"), VCM.FourCCToGUID(VCM.RGB32))
        ' ARGB32 maps back to the RGB32 code, so going from GUID to code can merge subtypes.
        Assert.Equal(VCM.RGB32, VCM.GUIDToFourCC(MediaSubType.ARGB32))
        Assert.Equal(VCM.RGB24, VCM.GUIDToFourCC(MediaSubType.RGB24))
        Assert.Equal(VCM.UYVY, VCM.GUIDToFourCC(MediaSubType.UYVY))
    End Sub

    <Fact>
    Public Sub UYVYBecomesYUY2()
        Dim frame As IntPtr = Marshal.AllocHGlobal(8)
        ' Two UYVY macropixels of 8 bytes in total fill a 2x2 frame at two bytes per pixel. The
        ' conversion swaps each byte pair, U Y V Y becoming Y U Y V.
        Marshal.Copy(New Byte() {&H80, 16, &H81, 17, &H82, 18, &H83, 19}, 0, frame, 8)
        Using c As New UYVY2YUY2Converter(2, 2)
            Dim result(7) As Byte
            Marshal.Copy(c.Convert(frame), result, 0, 8)
            Assert.Equal(New Byte() {16, &H80, 17, &H81, 18, &H82, 19, &H83}, result)
        End Using
        ' Freed only after the result has been copied out and the converter disposed.
        Marshal.FreeHGlobal(frame)
    End Sub
End Class
