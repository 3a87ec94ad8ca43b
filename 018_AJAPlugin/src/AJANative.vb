' Declares the managed bindings for a native library that drives AJA video capture and playback
' devices. The shared constructor first loads the 64-bit or 32-bit copy of AJANative.dll from a
' subfolder next to this assembly, so the DllImport declarations, which name only the bare file,
' bind to that already-loaded module. AJACreateDevice hands back an opaque device pointer that
' every other native call takes as its first argument, until AJADestroyDevice releases it. The
' structures and enums carry data and integer codes across the native boundary, so their field
' order and member values must stay as they are.
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Reflection

Public Class AJANative
    ''' <summary>
    ''' A bare file name with no folder: the loader resolves it to the module the shared constructor
    ''' already loaded under the same name, and otherwise falls back to its normal search path.
    ''' </summary>
    Public Const DLL_PATH As String = "AJANative.dll"
    ''' <summary>
    ''' Passed by reference to AJATransferWithAutoCirculate, so the field order and sequential
    ''' layout must match the native structure. The two IntPtr fields are 4 bytes in a 32-bit
    ''' process and 8 bytes in a 64-bit one, so the field offsets differ between the two builds and
    ''' must match the DLL of the same bitness. The buffers are unmanaged addresses and must stay
    ''' valid, or pinned, for the whole call.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> Public Structure CIRCULATE_IO
        Public VideoBuffer As IntPtr
        Public VideoBufferLength As Integer
        Public AudioBuffer As IntPtr
        Public AudioBufferLength As Integer
        Public Timestamp As Long
    End Structure

    ''' <summary>
    ''' Filled by AJAGetAutoCirculate through its ByRef argument. State is a plain Integer so that
    ''' it can be compared with both NTV2AutoCirculateState and AutoCirculateState values.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> Public Structure CIRCULATE_STATUS
        Public BufferLevel As Integer
        Public StartFrame As Integer
        Public EndFrame As Integer
        Public State As Integer ' See NTV2AutoCirculateState
    End Structure

    ''' <summary>
    ''' Members without an explicit value count up from 0 and continue from the previous member.
    ''' NTV2_FBF_LAST_SD_FBF is an alias: ABGR is 6, LAST_SD_FBF is also 6, and NTV2_FBF_10BIT_DPX
    ''' continues at 7. Inserting or reordering members would shift every later code.
    ''' </summary>
    Public Enum NTV2FrameBufferFormat
        NTV2_FBF_10BIT_YCBCR
        NTV2_FBF_8BIT_YCBCR
        NTV2_FBF_ARGB
        NTV2_FBF_RGBA
        NTV2_FBF_10BIT_RGB
        NTV2_FBF_8BIT_YCBCR_YUY2
        NTV2_FBF_ABGR
        NTV2_FBF_LAST_SD_FBF = NTV2_FBF_ABGR
        NTV2_FBF_10BIT_DPX
        NTV2_FBF_10BIT_YCBCR_DPX
        NTV2_FBF_8BIT_DVCPRO
        NTV2_FBF_8BIT_QREZ
        NTV2_FBF_8BIT_HDV
        NTV2_FBF_24BIT_RGB
        NTV2_FBF_24BIT_BGR
        NTV2_FBF_10BIT_YCBCRA
        NTV2_FBF_10BIT_DPX_LITTLEENDIAN
        NTV2_FBF_48BIT_RGB
        NTV2_FBF_PRORES
        NTV2_FBF_PRORES_DVCPRO
        NTV2_FBF_PRORES_HDV
        NTV2_FBF_10BIT_RGB_PACKED
        NTV2_FBF_10BIT_ARGB
        NTV2_FBF_16BIT_ARGB
    End Enum

    ''' <summary>
    ''' Returned by AJAGetInputVideoFormat and AJAGetVideoFormat and passed to AJASetVideoFormat as
    ''' its integer value. Each group starts at an explicit number, and its END marker takes the
    ''' next free value after the group's last member.
    ''' </summary>
    Public Enum NTV2VideoFormat
        NTV2_FORMAT_UNKNOWN

        ''' <summary>
        ''' UNKNOWN is 0, so these 30 members run from 1 to 30 and NTV2_FORMAT_END_HIGH_DEF_FORMATS
        ''' is 31. The group fills exactly the space below the explicit 32 that follows, so adding a
        ''' member here would collide with the standard-definition group.
        ''' </summary>
        NTV2_FORMAT_1080i_5000
        NTV2_FORMAT_1080i_5994
        NTV2_FORMAT_1080i_6000
        NTV2_FORMAT_720p_5994
        NTV2_FORMAT_720p_6000
        NTV2_FORMAT_1080psf_2398
        NTV2_FORMAT_1080psf_2400
        NTV2_FORMAT_1080p_2997
        NTV2_FORMAT_1080p_3000
        NTV2_FORMAT_1080p_2500
        NTV2_FORMAT_1080p_2398
        NTV2_FORMAT_1080p_2400
        NTV2_FORMAT_1080p_2K_2398
        NTV2_FORMAT_1080p_2K_2400
        NTV2_FORMAT_1080psf_2K_2398
        NTV2_FORMAT_1080psf_2K_2400
        NTV2_FORMAT_720p_5000
        NTV2_FORMAT_1080p_5000
        NTV2_FORMAT_1080p_5994
        NTV2_FORMAT_1080p_6000
        NTV2_FORMAT_720p_2398
        NTV2_FORMAT_720p_2500
        NTV2_FORMAT_1080p_5000_A
        NTV2_FORMAT_1080p_5994_A
        NTV2_FORMAT_1080p_6000_A
        NTV2_FORMAT_1080p_2K_2500
        NTV2_FORMAT_1080psf_2K_2500
        NTV2_FORMAT_1080psf_2500_2
        NTV2_FORMAT_1080psf_2997_2
        NTV2_FORMAT_1080psf_3000_2
        NTV2_FORMAT_END_HIGH_DEF_FORMATS

        ''' <summary>
        ''' Runs from 32 to 37, so NTV2_FORMAT_END_STANDARD_DEF_FORMATS is 38.
        ''' </summary>
        NTV2_FORMAT_525_5994 = 32
        NTV2_FORMAT_625_5000
        NTV2_FORMAT_525_2398
        NTV2_FORMAT_525_2400
        NTV2_FORMAT_525psf_2997
        NTV2_FORMAT_625psf_2500
        NTV2_FORMAT_END_STANDARD_DEF_FORMATS

        ''' <summary>
        ''' Runs from 64 to 68, so NTV2_FORMAT_END_2K_DEF_FORMATS is 69.
        ''' </summary>
        NTV2_FORMAT_2K_1498 = 64
        NTV2_FORMAT_2K_1500
        NTV2_FORMAT_2K_2398
        NTV2_FORMAT_2K_2400
        NTV2_FORMAT_2K_2500
        NTV2_FORMAT_END_2K_DEF_FORMATS

        ''' <summary>
        ''' The twelve members from here to the blank line take 80 to 91. The next fourteen take 92
        ''' to 105, which makes NTV2_FORMAT_END_4K_DEF_FORMATS 106, below the explicit 110 of the
        ''' next group.
        ''' </summary>
        NTV2_FORMAT_4x1920x1080psf_2398 = 80
        NTV2_FORMAT_4x1920x1080psf_2400
        NTV2_FORMAT_4x1920x1080psf_2500
        NTV2_FORMAT_4x1920x1080p_2398
        NTV2_FORMAT_4x1920x1080p_2400
        NTV2_FORMAT_4x1920x1080p_2500
        NTV2_FORMAT_4x2048x1080psf_2398
        NTV2_FORMAT_4x2048x1080psf_2400
        NTV2_FORMAT_4x2048x1080psf_2500
        NTV2_FORMAT_4x2048x1080p_2398
        NTV2_FORMAT_4x2048x1080p_2400
        NTV2_FORMAT_4x2048x1080p_2500

        NTV2_FORMAT_4x1920x1080p_2997
        NTV2_FORMAT_4x1920x1080p_3000
        NTV2_FORMAT_4x1920x1080psf_2997
        NTV2_FORMAT_4x1920x1080psf_3000
        NTV2_FORMAT_4x2048x1080p_2997
        NTV2_FORMAT_4x2048x1080p_3000
        NTV2_FORMAT_4x2048x1080psf_2997
        NTV2_FORMAT_4x2048x1080psf_3000
        NTV2_FORMAT_4x1920x1080p_5000
        NTV2_FORMAT_4x1920x1080p_5994
        NTV2_FORMAT_4x1920x1080p_6000
        NTV2_FORMAT_4x2048x1080p_5000
        NTV2_FORMAT_4x2048x1080p_5994
        NTV2_FORMAT_4x2048x1080p_6000
        NTV2_FORMAT_END_4K_DEF_FORMATS


        ''' <summary>
        ''' Runs from 110 to 113, so NTV2_FORMAT_END_HIGH_DEF_FORMATS2 is 114.
        ''' </summary>
        NTV2_FORMAT_1080p_2K_6000 = 110
        NTV2_FORMAT_1080p_2K_5994
        NTV2_FORMAT_1080p_2K_2997
        NTV2_FORMAT_1080p_2K_3000

        NTV2_FORMAT_END_HIGH_DEF_FORMATS2

        ''' <summary>
        ''' These FIRST markers reuse the starting values of the groups declared below them (200,
        ''' 250, 300, 350 and 400). A value returned by the native side can therefore match two
        ''' names, and Enum.ToString may report either one.
        ''' </summary>
        NTV2_FORMAT_FIRST_UHD_TSI_DEF_FORMAT = 200
        NTV2_FORMAT_FIRST_4K_TSI_DEF_FORMAT = 250

        NTV2_FORMAT_FIRST_4K_DEF_FORMAT2 = 300
        NTV2_FORMAT_FIRST_UHD2_DEF_FORMAT = 350
        NTV2_FORMAT_FIRST_UHD2_FULL_DEF_FORMAT = 400

        ''' <summary>
        ''' Thirteen members from 200 to 212, which stays below the 4096-wide group that starts at
        ''' 250.
        ''' </summary>
        NTV2_FORMAT_3840x2160psf_2398 = 200
        NTV2_FORMAT_3840x2160psf_2400
        NTV2_FORMAT_3840x2160psf_2500
        NTV2_FORMAT_3840x2160p_2398
        NTV2_FORMAT_3840x2160p_2400
        NTV2_FORMAT_3840x2160p_2500
        NTV2_FORMAT_3840x2160p_2997
        NTV2_FORMAT_3840x2160p_3000
        NTV2_FORMAT_3840x2160psf_2997
        NTV2_FORMAT_3840x2160psf_3000
        NTV2_FORMAT_3840x2160p_5000
        NTV2_FORMAT_3840x2160p_5994
        NTV2_FORMAT_3840x2160p_6000

        ''' <summary>
        ''' Seventeen members from 250 to 266, so NTV2_FORMAT_END_4K_TSI_DEF_FORMATS is 267.
        ''' </summary>
        NTV2_FORMAT_4096x2160psf_2398 = 250
        NTV2_FORMAT_4096x2160psf_2400
        NTV2_FORMAT_4096x2160psf_2500
        NTV2_FORMAT_4096x2160p_2398
        NTV2_FORMAT_4096x2160p_2400
        NTV2_FORMAT_4096x2160p_2500
        NTV2_FORMAT_4096x2160p_2997
        NTV2_FORMAT_4096x2160p_3000
        NTV2_FORMAT_4096x2160psf_2997
        NTV2_FORMAT_4096x2160psf_3000
        NTV2_FORMAT_4096x2160p_4795
        NTV2_FORMAT_4096x2160p_4800
        NTV2_FORMAT_4096x2160p_5000
        NTV2_FORMAT_4096x2160p_5994
        NTV2_FORMAT_4096x2160p_6000
        NTV2_FORMAT_4096x2160p_11988
        NTV2_FORMAT_4096x2160p_12000
        NTV2_FORMAT_END_4K_TSI_DEF_FORMATS

        ''' <summary>
        ''' Runs from 300 to 307, so NTV2_FORMAT_END_4K_DEF_FORMATS2 is 308.
        ''' </summary>
        NTV2_FORMAT_4x1920x1080p_5000_B = 300
        NTV2_FORMAT_4x1920x1080p_5994_B
        NTV2_FORMAT_4x1920x1080p_6000_B
        NTV2_FORMAT_4x2048x1080p_5000_B
        NTV2_FORMAT_4x2048x1080p_5994_B
        NTV2_FORMAT_4x2048x1080p_6000_B
        NTV2_FORMAT_4x2048x1080p_4795_B
        NTV2_FORMAT_4x2048x1080p_4800_B
        NTV2_FORMAT_END_4K_DEF_FORMATS2

        ''' <summary>
        ''' Runs from 350 to 360, so NTV2_FORMAT_END_UHD2_DEF_FORMATS is 361.
        ''' </summary>
        NTV2_FORMAT_4x3840x2160p_2398 = 350
        NTV2_FORMAT_4x3840x2160p_2400
        NTV2_FORMAT_4x3840x2160p_2500
        NTV2_FORMAT_4x3840x2160p_2997
        NTV2_FORMAT_4x3840x2160p_3000
        NTV2_FORMAT_4x3840x2160p_5000
        NTV2_FORMAT_4x3840x2160p_5994
        NTV2_FORMAT_4x3840x2160p_6000
        NTV2_FORMAT_4x3840x2160p_5000_B
        NTV2_FORMAT_4x3840x2160p_5994_B
        NTV2_FORMAT_4x3840x2160p_6000_B
        NTV2_FORMAT_END_UHD2_DEF_FORMATS

        ''' <summary>
        ''' Runs from 400 to 414, with no END marker after the group.
        ''' </summary>
        NTV2_FORMAT_4x4096x2160p_2398 = 400
        NTV2_FORMAT_4x4096x2160p_2400
        NTV2_FORMAT_4x4096x2160p_2500
        NTV2_FORMAT_4x4096x2160p_2997
        NTV2_FORMAT_4x4096x2160p_3000
        NTV2_FORMAT_4x4096x2160p_4795
        NTV2_FORMAT_4x4096x2160p_4800
        NTV2_FORMAT_4x4096x2160p_5000
        NTV2_FORMAT_4x4096x2160p_5994
        NTV2_FORMAT_4x4096x2160p_6000
        NTV2_FORMAT_4x4096x2160p_4795_B
        NTV2_FORMAT_4x4096x2160p_4800_B
        NTV2_FORMAT_4x4096x2160p_5000_B
        NTV2_FORMAT_4x4096x2160p_5994_B
        NTV2_FORMAT_4x4096x2160p_6000_B
    End Enum

    ''' <summary>
    ''' Returned by AJAGetDeviceID. The enum is Integer-based, so a code that is not listed still
    ''' converts without error, and ToString then shows the number instead of a name.
    ''' </summary>
    Public Enum NTV2DeviceID
        DEVICE_ID_CORVID1 = &H10244800 ' Corvid-1
        DEVICE_ID_CORVID22 = &H10293000 ' Corvid-22
        DEVICE_ID_CORVID24 = &H10402100 ' Corvid-24
        DEVICE_ID_CORVID3G = &H10294900 ' Corvid-3G
        DEVICE_ID_CORVID44 = &H10565400 ' Corvid-44
        DEVICE_ID_CORVID44_8KMK = &H10832400 ' Corvid-44-8K
        DEVICE_ID_CORVID44_GEN3 = &H11059700 ' Corvid-44-Gen3
        DEVICE_ID_CORVID44_8K = &H10832401 ' Corvid-44-8K-mini
        DEVICE_ID_CORVID44_2X4K = &H10832402 ' Corvid-44-12G-2x4K-mini
        DEVICE_ID_CORVID44_PLNR = &H10832403 ' Corvid-44-12G-2x4K-mini-planar
        DEVICE_ID_CORVID88 = &H10538200 ' Corvid-88
        DEVICE_ID_CORVID88_GEN3 = &H11056500 ' Corvid-88-Gen3
        DEVICE_ID_CORVIDHBR = &H10668200 ' Corvid-HBR
        DEVICE_ID_CORVIDHEVC = &H10634500 ' Corvid-HEVC
        DEVICE_ID_IO4K = &H10478300 ' Io4K
        DEVICE_ID_IO4KPLUS = &H10710800 ' Io4K Plus
        DEVICE_ID_IO4KUFC = &H10478350 ' Io4K UFC (Up/Down/Cross Converter)
        DEVICE_ID_IOEXPRESS = &H10280300 ' Io Express
        DEVICE_ID_IOIP_2022 = &H10710850 ' Io IP supporting SMPTE 2022-6/7
        DEVICE_ID_IOIP_2110 = &H10710851 ' Io IP supporting SMPTE 2110
        DEVICE_ID_IOIP_2110_RGB12 = &H10710852 ' Io IP supporting SMPTE 2110 w/12-bit RGB
        DEVICE_ID_IOX3 = &H10920600 ' Io Thunderbolt-3
        DEVICE_ID_IOXT = &H10378800 ' Io XT
        DEVICE_ID_KONA1 = &H10756600 ' Kona-1
        DEVICE_ID_KONA3G = &H10294700 ' Kona-3G
        DEVICE_ID_KONA3GQUAD = &H10322950 ' Kona-3G-Quad
        DEVICE_ID_KONA4 = &H10518400 ' Kona-4
        DEVICE_ID_KONA4UFC = &H10518450 ' Kona-4 Up/Down/X-Conv
        DEVICE_ID_KONA5 = &H10798400 ' Kona-5
        DEVICE_ID_KONA5_8KMK = &H10798401 ' Kona-5-8K-Mac
        DEVICE_ID_KONA5_8K = &H10798402 ' Kona-5-8K-mini
        DEVICE_ID_KONA5_2X4K = &H10798403 ' Kona-5-12G-2x4K-mini
        DEVICE_ID_KONA5_3DLUT = &H10798404 ' Kona-5-3DLUT
        DEVICE_ID_KONA5_OE1 = &H10798405 ' Kona-5 OEM1
        DEVICE_ID_KONA5_OE2 = &H10798406 ' Kona-5 OEM2
        DEVICE_ID_KONA5_OE3 = &H10798407 ' Kona-5 OEM3
        DEVICE_ID_KONA5_OE4 = &H10798408 ' Kona-5 OEM4
        DEVICE_ID_KONA5_OE5 = &H10798409 ' Kona-5 OEM5
        DEVICE_ID_KONA5_OE6 = &H1079840A ' Kona-5 OEM6
        DEVICE_ID_KONA5_OE7 = &H1079840B ' Kona-5 OEM7
        DEVICE_ID_KONA5_OE8 = &H1079840C ' Kona-5 OEM8
        DEVICE_ID_KONA5_OE9 = &H1079840D ' Kona-5 OEM9
        DEVICE_ID_KONA5_OE10 = &H1079840E ' Kona-5 OEM10
        DEVICE_ID_KONA5_OE11 = &H1079840F ' Kona-5 OEM11
        DEVICE_ID_KONA5_OE12 = &H10798410 ' Kona-5 OEM12
        DEVICE_ID_KONAHDMI = &H10767400 ' Kona HDMI
        DEVICE_ID_KONAIP_1RX_1TX_1SFP_J2K = &H10646702 ' Kona IP 1SFP
        DEVICE_ID_KONAIP_1RX_1TX_2110 = &H10646705 ' Kona IP supporting SMPTE 2110
        DEVICE_ID_KONAIP_2022 = &H10646700 ' Kona IP supporting SMPTE 2022-6/7
        DEVICE_ID_KONAIP_2110 = &H10646706 ' Kona IP supporting SMPTE 2110
        DEVICE_ID_KONAIP_2110_RGB12 = &H10646707 ' Kona IP supporting SMPTE 2110 w/12-bit RGB
        DEVICE_ID_KONAIP_2TX_1SFP_J2K = &H10646703 ' Kona IP 2 SDI, 1 SFP
        DEVICE_ID_KONAIP_4CH_2SFP = &H10646701 ' Kona IP, 4 Channels
        DEVICE_ID_KONALHEPLUS = &H10352300 ' LHe Plus
        DEVICE_ID_KONALHI = &H10266400 ' LHi
        DEVICE_ID_KONALHIDVI = &H10266401 ' LHi w/dual-link DVI support
        DEVICE_ID_TTAP = &H10416000 ' T-Tap
        DEVICE_ID_TTAP_PRO = &H10879000 ' T-Tap Pro
        DEVICE_ID_KONAX = &H10958501 ' KonaX
        DEVICE_ID_KONAXM = &H10958500 ' KonaXM
        DEVICE_ID_KONAX_4CH = &H10958511 ' Corvid X 4ch
        DEVICE_ID_IP25_R = &H11033300 ' IP25 Rx
        DEVICE_ID_IP25_T = &H11033310 ' IP25 Tx
    End Enum

    ''' <summary>
    ''' No explicit values, so DISABLED is 0, STARTING is 2, RUNNING is 5 and INVALID is 7.
    ''' </summary>
    Public Enum NTV2AutoCirculateState
        NTV2_AUTOCIRCULATE_DISABLED ' Transfers have stopped
        NTV2_AUTOCIRCULATE_INIT ' Transfers are in the initialized state
        NTV2_AUTOCIRCULATE_STARTING ' Transfers are starting to process
        NTV2_AUTOCIRCULATE_PAUSED
        NTV2_AUTOCIRCULATE_STOPPING
        NTV2_AUTOCIRCULATE_RUNNING
        NTV2_AUTOCIRCULATE_STARTING_AT_TIME
        NTV2_AUTOCIRCULATE_INVALID
    End Enum

    ''' <summary>
    ''' The running driver states that CIRCULATE_STATUS.State reports, by their
    ''' NTV2AutoCirculateState values; the diagnostic and media-clock pause states follow
    ''' NTV2_AUTOCIRCULATE_INVALID.
    ''' </summary>
    Public Enum AutoCirculateState
        ''' <summary>
        ''' Taking the numbers from NTV2AutoCirculateState keeps the two enums in step. eStarting is
        ''' 2, eRunning is 5, eDiagnostic is 7 + 1 = 8, and ePauseMediaClock continues at 9.
        ''' </summary>
        eStarting = NTV2AutoCirculateState.NTV2_AUTOCIRCULATE_STARTING
        eRunning = NTV2AutoCirculateState.NTV2_AUTOCIRCULATE_RUNNING
        eDiagnostic = NTV2AutoCirculateState.NTV2_AUTOCIRCULATE_INVALID + 1
        ePauseMediaClock
    End Enum

    ''' <summary>
    ''' A shared constructor runs once, before any shared member of AJANative is first used. Every
    ''' native call therefore happens after this preload, and because each DllImport binds on its
    ''' first call, it finds the module already loaded.
    ''' </summary>
    Shared Sub New()
        ' IntPtr.Size is 8 only in a 64-bit process. A DLL of the other bitness cannot be loaded
        ' into the process, so the subfolder must match the running process.
        If IntPtr.Size = 8 Then
            ' The path is built from the folder of this assembly's file, not from the working
            ' directory, so the x64 and x86 subfolders must be deployed beside the assembly.
            LoadLibrary(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location) & "\x64\AJANative.dll")
        Else
            LoadLibrary(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location) & "\x86\AJANative.dll")
        End If

    End Sub

    ''' <summary>
    ''' The returned module handle is discarded and only the side effect of loading is used.
    ''' SetLastError lets a caller read the failure code with Marshal.GetLastWin32Error right after
    ''' a call that returned IntPtr.Zero.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("kernel32.dll", SetLastError:=True)>
    Public Shared Function LoadLibrary(lpFileName As String) As IntPtr
    End Function

    ''' <summary>
    ''' Every native entry point uses Cdecl, so the caller cleans the stack. This must match how the
    ''' DLL exports its functions, or the stack is corrupted after each call.
    ''' </summary>
    <DllImport(DLL_PATH, CallingConvention:=CallingConvention.Cdecl)> Public Shared Function AJAGetNumDevices() As Integer
    End Function

    ''' <summary>
    ''' The Integer result is the call's status, and the device pointer is written back through the
    ''' ByRef argument. Each pointer obtained here must eventually be passed to AJADestroyDevice.
    ''' </summary>
    <DllImport(DLL_PATH, CallingConvention:=CallingConvention.Cdecl)> Public Shared Function AJACreateDevice(ByVal index As Integer, ByRef device As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' After this call the pointer must not be passed to any other function in this class.
    ''' </summary>
    <DllImport(DLL_PATH, CallingConvention:=CallingConvention.Cdecl)> Public Shared Sub AJADestroyDevice(ByVal device As IntPtr)
    End Sub

    ''' <summary>
    ''' The I1 marshalling on each Boolean argument and return value makes it a one-byte value. The
    ''' default four-byte Boolean conversion would read three extra bytes of the return register and
    ''' could report True when the native function returned false.
    ''' </summary>
    <DllImport(DLL_PATH, CallingConvention:=CallingConvention.Cdecl)> Public Shared Function AJAInitAutoCirculate(ByVal device As IntPtr, ByVal channel As Integer, ByVal startFrameNumber As Integer, ByVal endFrameNumber As Integer, <MarshalAs(UnmanagedType.I1)> ByVal output As Boolean) As <MarshalAs(UnmanagedType.I1)> Boolean
    End Function

    ''' <summary>
    ''' The output flag selects the direction of the route, just as it does in AJAInitAutoCirculate
    ''' and AJAConfigureChannel, so the same value should be used for one channel throughout.
    ''' </summary>
    <DllImport(DLL_PATH, CallingConvention:=CallingConvention.Cdecl)> Public Shared Function AJAConfigureBasicRouting(ByVal device As IntPtr, ByVal channel As Integer, <MarshalAs(UnmanagedType.I1)> ByVal output As Boolean, ByVal connector As Integer, ByVal audioSource As Integer) As <MarshalAs(UnmanagedType.I1)> Boolean
    End Function

    <DllImport(DLL_PATH, CallingConvention:=CallingConvention.Cdecl)> Public Shared Function AJAGetNative4K(ByVal device As IntPtr) As <MarshalAs(UnmanagedType.I1)> Boolean
    End Function

    <DllImport(DLL_PATH, CallingConvention:=CallingConvention.Cdecl)> Public Shared Function AJAGetSingleFrameBuffer4K(ByVal device As IntPtr) As <MarshalAs(UnmanagedType.I1)> Boolean
    End Function

    ''' <summary>
    ''' Returned as a 16-bit unsigned count, like AJAGetInputCount, AJAGetOutputCount,
    ''' AJAGetFrameStoreCount and AJAGetNumberAudioChannels.
    ''' </summary>
    <DllImport(DLL_PATH, CallingConvention:=CallingConvention.Cdecl)> Public Shared Function AJAGetHDMIInputs(ByVal device As IntPtr) As UInt16
    End Function

    <DllImport(DLL_PATH, CallingConvention:=CallingConvention.Cdecl)> Public Shared Function AJAClearRouting(ByVal device As IntPtr) As <MarshalAs(UnmanagedType.I1)> Boolean
    End Function

    ''' <summary>
    ''' Start and stop take the same channel index that was passed to AJAInitAutoCirculate.
    ''' </summary>
    <DllImport(DLL_PATH, CallingConvention:=CallingConvention.Cdecl)> Public Shared Function AJAStartAutoCirculate(ByVal device As IntPtr, ByVal channel As Integer) As <MarshalAs(UnmanagedType.I1)> Boolean
    End Function

    <DllImport(DLL_PATH, CallingConvention:=CallingConvention.Cdecl)> Public Shared Function AJAStopAutoCirculate(ByVal device As IntPtr, ByVal channel As Integer) As <MarshalAs(UnmanagedType.I1)> Boolean
    End Function

    ''' <summary>
    ''' The native integer result is converted straight to NTV2VideoFormat. A code missing from the
    ''' enum still comes through as its number instead of failing.
    ''' </summary>
    <DllImport(DLL_PATH, CallingConvention:=CallingConvention.Cdecl)> Public Shared Function AJAGetInputVideoFormat(ByVal device As IntPtr, ByVal index As Integer, ByVal connector As Integer, <MarshalAs(UnmanagedType.I1)> ByVal progressive As Boolean) As NTV2VideoFormat
    End Function

    <DllImport(DLL_PATH, CallingConvention:=CallingConvention.Cdecl)> Public Shared Function AJAGetInputCount(ByVal device As IntPtr) As UInt16
    End Function

    <DllImport(DLL_PATH, CallingConvention:=CallingConvention.Cdecl)> Public Shared Function AJAGetOutputCount(ByVal device As IntPtr) As UInt16
    End Function

    <DllImport(DLL_PATH, CallingConvention:=CallingConvention.Cdecl)> Public Shared Function AJAGetFrameStoreCount(ByVal device As IntPtr) As UInt16
    End Function

    ''' <summary>
    ''' The format travels as its Integer value, so the member values above decide exactly which
    ''' code the device receives.
    ''' </summary>
    <DllImport(DLL_PATH, CallingConvention:=CallingConvention.Cdecl)> Public Shared Function AJASetVideoFormat(ByVal device As IntPtr, ByVal fmt As NTV2VideoFormat, ByVal channel As Integer) As <MarshalAs(UnmanagedType.I1)> Boolean
    End Function

    <DllImport(DLL_PATH, CallingConvention:=CallingConvention.Cdecl)> Public Shared Function AJASetSDIInLevelBtoLevelAConversion(ByVal device As IntPtr, ByVal channel As Integer, <MarshalAs(UnmanagedType.I1)> ByVal enabled As Boolean) As <MarshalAs(UnmanagedType.I1)> Boolean
    End Function

    <DllImport(DLL_PATH, CallingConvention:=CallingConvention.Cdecl)> Public Shared Function AJACanDoMultiFormat(ByVal device As IntPtr) As <MarshalAs(UnmanagedType.I1)> Boolean
    End Function

    <DllImport(DLL_PATH, CallingConvention:=CallingConvention.Cdecl)> Public Shared Function AJAGetVideoFormat(ByVal device As IntPtr, ByVal channel As Integer) As NTV2VideoFormat
    End Function

    <DllImport(DLL_PATH, CallingConvention:=CallingConvention.Cdecl)> Public Shared Function AJAGetNumberAudioChannels(ByVal device As IntPtr) As UInt16
    End Function

    <DllImport(DLL_PATH, CallingConvention:=CallingConvention.Cdecl)> Public Shared Function AJAGetDeviceID(ByVal device As IntPtr) As NTV2DeviceID
    End Function

    ''' <summary>
    ''' Fills the CIRCULATE_STATUS passed by reference. Its State field can be compared with the
    ''' NTV2AutoCirculateState and AutoCirculateState values.
    ''' </summary>
    <DllImport(DLL_PATH, CallingConvention:=CallingConvention.Cdecl)> Public Shared Function AJAGetAutoCirculate(ByVal device As IntPtr, ByVal crosspoint As Integer, ByRef status As CIRCULATE_STATUS) As <MarshalAs(UnmanagedType.I1)> Boolean
    End Function

    ''' <summary>
    ''' The structure is passed by reference, so the native side receives its address and any field
    ''' it writes, such as Timestamp, is copied back into the caller's variable. The buffer pointers
    ''' it holds must stay valid until the call returns.
    ''' </summary>
    <DllImport(DLL_PATH, CallingConvention:=CallingConvention.Cdecl)> Public Shared Function AJATransferWithAutoCirculate(ByVal device As IntPtr, ByVal channel As Integer, ByRef transfer As CIRCULATE_IO, <MarshalAs(UnmanagedType.I1)> ByVal output As Boolean) As <MarshalAs(UnmanagedType.I1)> Boolean
    End Function

    <DllImport(DLL_PATH, CallingConvention:=CallingConvention.Cdecl)> Public Shared Function AJAConfigureChannel(ByVal device As IntPtr, ByVal channel As Integer, <MarshalAs(UnmanagedType.I1)> ByVal output As Boolean) As <MarshalAs(UnmanagedType.I1)> Boolean
    End Function

    <DllImport(DLL_PATH, CallingConvention:=CallingConvention.Cdecl)> Public Shared Function AJAWaitForInterrupt(ByVal device As IntPtr, ByVal crosspoint As Integer, <MarshalAs(UnmanagedType.I1)> ByVal output As Boolean) As <MarshalAs(UnmanagedType.I1)> Boolean
    End Function

    ''' <summary>
    ''' Subscribe and unsubscribe take the same crosspoint and direction arguments as
    ''' AJAWaitForInterrupt, so a wait should use the values from a matching subscription.
    ''' </summary>
    <DllImport(DLL_PATH, CallingConvention:=CallingConvention.Cdecl)> Public Shared Function AJASubscribeInterrupt(ByVal device As IntPtr, ByVal crosspoint As Integer, <MarshalAs(UnmanagedType.I1)> ByVal output As Boolean) As <MarshalAs(UnmanagedType.I1)> Boolean
    End Function

    <DllImport(DLL_PATH, CallingConvention:=CallingConvention.Cdecl)> Public Shared Function AJAUnsubscribeInterrupt(ByVal device As IntPtr, ByVal crosspoint As Integer, <MarshalAs(UnmanagedType.I1)> ByVal output As Boolean) As <MarshalAs(UnmanagedType.I1)> Boolean
    End Function

    ''' <summary>
    ''' bufferLen is an IntPtr so that it is pointer-sized: 4 bytes in a 32-bit process and 8 in a
    ''' 64-bit one. AJADMABufferUnlock takes the same pointer and length as the lock it releases.
    ''' </summary>
    <DllImport(DLL_PATH, CallingConvention:=CallingConvention.Cdecl)> Public Shared Function AJADMABufferLock(ByVal device As IntPtr, ByVal buffer As IntPtr, ByVal bufferLen As IntPtr) As <MarshalAs(UnmanagedType.I1)> Boolean
    End Function

    <DllImport(DLL_PATH, CallingConvention:=CallingConvention.Cdecl)> Public Shared Function AJADMABufferUnlock(ByVal device As IntPtr, ByVal buffer As IntPtr, ByVal bufferLen As IntPtr) As <MarshalAs(UnmanagedType.I1)> Boolean
    End Function

End Class
