' Stand-in for DirectShowLib (not served): the media types, DMO and compression declarations that 002 and 011 use.
Imports System.Runtime.InteropServices
Imports System.Text

Namespace DirectShowLib

    <StructLayout(LayoutKind.Sequential)>
    Public Class AMMediaType
        Public majorType As Guid
        Public subType As Guid
        <MarshalAs(UnmanagedType.Bool)> Public fixedSizeSamples As Boolean
        <MarshalAs(UnmanagedType.Bool)> Public temporalCompression As Boolean
        Public sampleSize As Integer
        Public formatType As Guid
        Public unkPtr As IntPtr
        Public formatSize As Integer
        Public formatPtr As IntPtr
    End Class

    ''' <summary>
    ''' Only the values listed in these classes exist here. DirectShowLib's MediaType, MediaSubType,
    ''' FormatType and DMOCategory define many more.
    ''' </summary>
    Public NotInheritable Class MediaType
        Public Shared ReadOnly Video As New Guid("73646976-0000-0010-8000-00AA00389B71")
    End Class

    Public NotInheritable Class MediaSubType
        Public Shared ReadOnly YUY2 As New Guid("32595559-0000-0010-8000-00AA00389B71")
        Public Shared ReadOnly UYVY As New Guid("59565955-0000-0010-8000-00AA00389B71")
        Public Shared ReadOnly MJPG As New Guid("47504A4D-0000-0010-8000-00AA00389B71")
        Public Shared ReadOnly RGB24 As New Guid("E436EB7D-524F-11CE-9F53-0020AF0BA770")
        Public Shared ReadOnly RGB32 As New Guid("E436EB7E-524F-11CE-9F53-0020AF0BA770")
        Public Shared ReadOnly ARGB32 As New Guid("773C9AC0-3274-11D0-B724-00AA006C1A01")
    End Class

    Public NotInheritable Class FormatType
        Public Shared ReadOnly None As New Guid("0F6417D6-C318-11D0-A43F-00A0C9223196")
        Public Shared ReadOnly VideoInfo As New Guid("05589F80-C356-11CE-BF01-00AA0055595A")
        Public Shared ReadOnly VideoInfo2 As New Guid("F72A76A0-EB0A-11D0-ACE4-0000C0CC16BA")
    End Class

    <StructLayout(LayoutKind.Sequential)>
    Public Class DsRect
        Public left As Integer
        Public top As Integer
        Public right As Integer
        Public bottom As Integer
    End Class

    <StructLayout(LayoutKind.Sequential, Pack:=2)>
    Public Class BitmapInfoHeader
        Public Size As Integer
        Public Width As Integer
        Public Height As Integer
        Public Planes As Short
        Public BitCount As Short
        Public Compression As Integer
        Public ImageSize As Integer
        Public XPelsPerMeter As Integer
        Public YPelsPerMeter As Integer
        Public ClrUsed As Integer
        Public ClrImportant As Integer
    End Class

    <StructLayout(LayoutKind.Sequential)>
    Public Class VideoInfoHeader
        Public SrcRect As New DsRect
        Public TargetRect As New DsRect
        Public BitRate As Integer
        Public BitErrorRate As Integer
        Public AvgTimePerFrame As Long
        Public BmiHeader As New BitmapInfoHeader
    End Class

    <StructLayout(LayoutKind.Sequential)>
    Public Class VideoInfoHeader2
        Public SrcRect As New DsRect
        Public TargetRect As New DsRect
        Public BitRate As Integer
        Public BitErrorRate As Integer
        Public AvgTimePerFrame As Long
        Public InterlaceFlags As Integer
        Public CopyProtectFlags As Integer
        Public PictAspectRatioX As Integer
        Public PictAspectRatioY As Integer
        Public ControlFlags As Integer
        Public Reserved2 As Integer
        Public BmiHeader As New BitmapInfoHeader
    End Class

    <Flags()>
    Public Enum CompressionCaps
        None = 0
        CanQuality = 1
        CanCrunch = 2
        CanKeyFrame = 4
        CanBFrame = 8
        CanWindow = &H10
    End Enum

    <Flags()>
    Public Enum VfwCompressDialogs
        None = 0
        Config = 1
        About = 2
        QueryConfig = 4
        QueryAbout = 8
    End Enum

    <ComImport(), Guid("C6E13343-30AC-11D0-A18C-00A0C9118956"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Public Interface IAMVideoCompression
        <PreserveSig()> Function put_KeyFrameRate(ByVal KeyFrameRate As Integer) As Integer
        <PreserveSig()> Function get_KeyFrameRate(<Out()> ByRef pKeyFrameRate As Integer) As Integer
        <PreserveSig()> Function put_PFramesPerKeyFrame(ByVal PFramesPerKeyFrame As Integer) As Integer
        <PreserveSig()> Function get_PFramesPerKeyFrame(<Out()> ByRef pPFramesPerKeyFrame As Integer) As Integer
        <PreserveSig()> Function put_Quality(ByVal Quality As Double) As Integer
        <PreserveSig()> Function get_Quality(<Out()> ByRef pQuality As Double) As Integer
        <PreserveSig()> Function put_WindowSize(ByVal WindowSize As Long) As Integer
        <PreserveSig()> Function get_WindowSize(<Out()> ByRef pWindowSize As Long) As Integer
        <PreserveSig()> Function GetInfo(<MarshalAs(UnmanagedType.LPWStr)> ByVal pszVersion As StringBuilder, ByRef pcbVersion As Integer,
                                         <MarshalAs(UnmanagedType.LPWStr)> ByVal pszDescription As StringBuilder, ByRef pcbDescription As Integer,
                                         <Out()> ByRef pDefaultKeyFrameRate As Integer, <Out()> ByRef pDefaultPFramesPerKey As Integer,
                                         <Out()> ByRef pDefaultQuality As Double, <Out()> ByRef pCapabilities As CompressionCaps) As Integer
        <PreserveSig()> Function OverrideKeyFrame(ByVal FrameNumber As Integer) As Integer
        <PreserveSig()> Function OverrideFrameSize(ByVal FrameNumber As Integer, ByVal Size As Integer) As Integer
    End Interface

End Namespace

Namespace DirectShowLib.DMO

    <ComImport(), Guid("59EFF8B9-938C-4A26-82F2-95CB84CDC837"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Public Interface IMediaBuffer
        <PreserveSig()> Function SetLength(ByVal cbLength As Integer) As Integer
        <PreserveSig()> Function GetMaxLength(<Out()> ByRef pcbMaxLength As Integer) As Integer
        <PreserveSig()> Function GetBufferAndLength(<Out()> ByRef ppBuffer As IntPtr, <Out()> ByRef pcbLength As Integer) As Integer
    End Interface

    <Flags()>
    Public Enum DMOInputStreamInfo
        None = 0
        WholeSamples = 1
        SingleSamplePerBuffer = 2
        FixedSampleSize = 4
        HoldsBuffers = 8
    End Enum

    <Flags()>
    Public Enum DMOOutputStreamInfo
        None = 0
        WholeSamples = 1
        SingleSamplePerBuffer = 2
        FixedSampleSize = 4
        Discardable = 8
        [Optional] = &H10
    End Enum

    <Flags()>
    Public Enum DMOInputStatusFlags
        None = 0
        AcceptData = 1
    End Enum

    <Flags()>
    Public Enum DMOInputDataBuffer
        None = 0
        SyncPoint = 1
        Time = 2
        TimeLength = 4
    End Enum

    <Flags()>
    Public Enum DMOOutputDataBufferFlags
        None = 0
        SyncPoint = 1
        Time = 2
        TimeLength = 4
        InComplete = &H1000000
    End Enum

    <Flags()>
    Public Enum DMOProcessOutput
        None = 0
        DiscardWhenNoBuffer = 1
    End Enum

    <Flags()>
    Public Enum DMOSetType
        None = 0
        TestOnly = 1
        Clear = 2
    End Enum

    <Flags()>
    Public Enum DMORegisterFlags
        None = 0
        IsKeyed = 1
    End Enum

    <StructLayout(LayoutKind.Sequential)>
    Public Structure DMOPartialMediatype
        Public type As Guid
        Public subtype As Guid
    End Structure

    Public NotInheritable Class DMOCategory
        Public Shared ReadOnly VideoEncoder As New Guid("33D9A760-90C8-11D0-BD43-00A0C911CE86")
    End Class

    Public NotInheritable Class DMOUtils
        <DllImport("msdmo.dll", CharSet:=CharSet.Unicode, ExactSpelling:=True)>
        Public Shared Function DMORegister(ByVal szName As String, <MarshalAs(UnmanagedType.LPStruct)> ByVal clsidDMO As Guid,
                                           <MarshalAs(UnmanagedType.LPStruct)> ByVal guidCategory As Guid, ByVal dwFlags As DMORegisterFlags,
                                           ByVal cInTypes As Integer, <[In]()> ByVal pInTypes() As DMOPartialMediatype,
                                           ByVal cOutTypes As Integer, <[In]()> ByVal pOutTypes() As DMOPartialMediatype) As Integer
        End Function

        <DllImport("msdmo.dll", ExactSpelling:=True)>
        Public Shared Function DMOUnregister(<MarshalAs(UnmanagedType.LPStruct)> ByVal clsidDMO As Guid,
                                             <MarshalAs(UnmanagedType.LPStruct)> ByVal guidCategory As Guid) As Integer
        End Function
    End Class

End Namespace
