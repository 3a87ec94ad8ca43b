Imports System
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.IO

Public Class AJANative
	''' <summary>
	''' Every member is Shared, so an instance holds nothing. The native libraries are loaded by the
	''' shared constructor, not here.
	''' </summary>
	Public Sub New()


	End Sub

#Region "AJA Library Imports"
	''' <summary>
	''' Runs before the first use of any member of this class, including the imported functions
	''' below. Each library is loaded by full path so that later calls naming "AJANative.dll" bind
	''' to the module already in the process, not to whatever the DLL search path finds. classesDLL
	''' is loaded first, so it is already present if AJANative.dll needs it when it loads.
	''' </summary>
	Shared Sub New()
		' IntPtr.Size is 8 in a 64-bit process and 4 in a 32-bit one. A process can only load
		' native libraries of its own bitness, so the folder must match.
		If IntPtr.Size = 8 Then

			' Paths are relative to the folder of this assembly, so the x64 and x86 subfolders
			' must be deployed beside it.
			LoadLibrary(Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location) + "\x64\classesDLL_64.dll")
			LoadLibrary(Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location) + "\x64\AJANative.dll")
		Else
			LoadLibrary(Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location) + "\x86\classesDLL.dll")
			LoadLibrary(Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location) + "\x86\AJANative.dll")
		End If
	End Sub


	''' <summary>
	''' With SetLastError set, a zero return can be explained through Marshal.GetLastWin32Error.
	''' </summary>
	<DllImport("kernel32.dll", SetLastError := True)> _
	Public Shared Function LoadLibrary(ByVal lpFileName As String) As IntPtr
	End Function

	''' <summary>
	''' Must stay the same file name as the library preloaded in the shared constructor. A bare name
	''' lets one declaration serve both the x86 and x64 builds.
	''' </summary>
	Public Const DLL_PATH As String = "AJANative.dll"
	''' <summary>
	''' Cdecl must match how the native exports are declared. In a 32-bit process a mismatch
	''' unbalances the stack. A 64-bit process has a single convention, so the same mismatch would
	''' go unnoticed there.
	''' </summary>
	<DllImport(DLL_PATH, CallingConvention := CallingConvention.Cdecl)> _
	Public Shared Function AJAGetNumDevices() As Integer
	End Function
	''' <summary>
	''' The handle is written through the ByRef argument and is separate from the Integer result.
	''' </summary>
	<DllImport(DLL_PATH, CallingConvention := CallingConvention.Cdecl)> _
	Public Shared Function AJACreateDevice(index As Integer, ByRef device As IntPtr) As Integer
	End Function
	<DllImport(DLL_PATH, CallingConvention := CallingConvention.Cdecl)> _
	Public Shared Sub AJADestroyDevice(device As IntPtr)
	End Sub
	''' <summary>
	''' The I1 attribute reads the native result as one byte. Without it, Boolean is marshalled as a
	''' 4-byte Win32 BOOL, and the three upper bytes would be read as well. Every Boolean argument
	''' and result in these imports uses the same one-byte form.
	''' </summary>
	<DllImport(DLL_PATH, CallingConvention := CallingConvention.Cdecl)> _
	Public Shared Function AJAInitAutoCirculate(device As IntPtr, crosspoint As Integer, startFrameNumber As Integer, endFrameNumber As Integer) As <MarshalAs(UnmanagedType.I1)> Boolean
	End Function

	<DllImport(DLL_PATH, CallingConvention := CallingConvention.Cdecl)> _
	Public Shared Function AJAConfigureBasicRouting(device As IntPtr, channel As Integer, <MarshalAs(UnmanagedType.I1)> output As Boolean, connector As Integer) As <MarshalAs(UnmanagedType.I1)> Boolean
	End Function

	<DllImport(DLL_PATH, CallingConvention := CallingConvention.Cdecl)> _
	Public Shared Function AJAGetCrossPoint(index As Integer, <MarshalAs(UnmanagedType.I1)> output As Boolean) As Integer
	End Function

	<DllImport(DLL_PATH, CallingConvention := CallingConvention.Cdecl)> _
	Public Shared Function AJAClearRouting(device As IntPtr) As <MarshalAs(UnmanagedType.I1)> Boolean
	End Function


	<DllImport(DLL_PATH, CallingConvention := CallingConvention.Cdecl)> _
	Public Shared Function AJAStartAutoCirculate(device As IntPtr, crosspoint As Integer) As <MarshalAs(UnmanagedType.I1)> Boolean
	End Function
	<DllImport(DLL_PATH, CallingConvention := CallingConvention.Cdecl)> _
	Public Shared Function AJAStopAutoCirculate(device As IntPtr, crosspoint As Integer) As <MarshalAs(UnmanagedType.I1)> Boolean
	End Function

	<DllImport(DLL_PATH, CallingConvention := CallingConvention.Cdecl)> _
	Public Shared Function AJAGetInputVideoFormat(device As IntPtr, index As Integer, connector As Integer, <MarshalAs(UnmanagedType.I1)> progressive As Boolean) As AJANative.NTV2VideoFormat
	End Function

	''' <summary>
	''' UShort matches a 16-bit native result. Declaring it wider could read undefined upper bits of
	''' the return register.
	''' </summary>
	<DllImport(DLL_PATH, CallingConvention := CallingConvention.Cdecl)> _
	Public Shared Function AJAGetInputCount(device As IntPtr) As UShort
	End Function

	<DllImport(DLL_PATH, CallingConvention := CallingConvention.Cdecl)> _
	Public Shared Function AJAGetOutputCount(device As IntPtr) As UShort
	End Function

	<DllImport(DLL_PATH, CallingConvention := CallingConvention.Cdecl)> _
	Public Shared Function AJAGetFrameStoreCount(device As IntPtr) As UShort
	End Function

	<DllImport(DLL_PATH, CallingConvention := CallingConvention.Cdecl)> _
	Public Shared Function AJASetVideoFormat(device As IntPtr, fmt As AJANative.NTV2VideoFormat, channel As Integer) As <MarshalAs(UnmanagedType.I1)> Boolean
	End Function

	<DllImport(DLL_PATH, CallingConvention := CallingConvention.Cdecl)> _
	Public Shared Function AJASetSDIInLevelBtoLevelAConversion(device As IntPtr, channel As Integer, <MarshalAs(UnmanagedType.I1)> enabled As Boolean) As <MarshalAs(UnmanagedType.I1)> Boolean
	End Function

	<DllImport(DLL_PATH, CallingConvention := CallingConvention.Cdecl)> _
	Public Shared Function AJACanDoMultiFormat(device As IntPtr) As <MarshalAs(UnmanagedType.I1)> Boolean
	End Function

	<DllImport(DLL_PATH, CallingConvention := CallingConvention.Cdecl)> _
	Public Shared Function AJAGetVideoFormat(device As IntPtr, channel As Integer) As AJANative.NTV2VideoFormat
	End Function

	<DllImport(DLL_PATH, CallingConvention := CallingConvention.Cdecl)> _
	Public Shared Function AJAGetNumberAudioChannels(device As IntPtr) As UShort
	End Function

	''' <summary>
	''' Compare the result against BOARD_ID_NOTFOUND, which is -1 as an Integer.
	''' </summary>
	<DllImport(DLL_PATH, CallingConvention := CallingConvention.Cdecl)> _
	Public Shared Function AJAGetBoardID(device As IntPtr) As AJANative.NTV2BoardID
	End Function

	''' <summary>
	''' The structure is copied to native memory and back. Its field order and sizes must match the
	''' native layout exactly.
	''' </summary>
	<DllImport(DLL_PATH, CallingConvention := CallingConvention.Cdecl)> _
	Public Shared Function AJAGetAutoCirculate(device As IntPtr, crosspoint As Integer, ByRef status As AJANative.AUTOCIRCULATE_STATUS_STRUCT) As <MarshalAs(UnmanagedType.I1)> Boolean
	End Function

	<DllImport(DLL_PATH, CallingConvention := CallingConvention.Cdecl)> _
	Public Shared Function AJATransferWithAutoCirculate(device As IntPtr, crosspoint As Integer, ByRef transfer As AJANative.AUTOCIRCULATE_TRANSFER_STRUCT, ByRef status As AJANative.AUTOCIRCULATE_TRANSFER_STATUS_STRUCT) As <MarshalAs(UnmanagedType.I1)> Boolean
	End Function

	<DllImport(DLL_PATH, CallingConvention := CallingConvention.Cdecl)> _
	Public Shared Function AJAConfigureChannel(device As IntPtr, channel As Integer, <MarshalAs(UnmanagedType.I1)> output As Boolean) As <MarshalAs(UnmanagedType.I1)> Boolean
	End Function

	<DllImport(DLL_PATH, CallingConvention := CallingConvention.Cdecl)> _
	Public Shared Function AJAWaitForInterrupt(device As IntPtr, crosspoint As Integer, <MarshalAs(UnmanagedType.I1)> output As Boolean) As <MarshalAs(UnmanagedType.I1)> Boolean
	End Function

	<DllImport(DLL_PATH, CallingConvention := CallingConvention.Cdecl)> _
	Public Shared Function AJASubscribeInterrupt(device As IntPtr, crosspoint As Integer, <MarshalAs(UnmanagedType.I1)> output As Boolean) As <MarshalAs(UnmanagedType.I1)> Boolean
	End Function

	<DllImport(DLL_PATH, CallingConvention := CallingConvention.Cdecl)> _
	Public Shared Function AJAUnsubscribeInterrupt(device As IntPtr, crosspoint As Integer, <MarshalAs(UnmanagedType.I1)> output As Boolean) As <MarshalAs(UnmanagedType.I1)> Boolean
	End Function
#End Region


	'----------------------------------------------------
	'	The following statuses are reported by the driver in response
	'	to a call to GetAutoCirculate() in the ULWord "state" field
	'	of the AUTOCIRCULATE_STATUS_STRUCT.	
	'	See the ntv2publicinterface.h header file for details.
	'----------------------------------------------------
	Public Structure AUTOCIRCULATE_STATUS_STRUCT
		''' <summary>
		''' A Structure without StructLayout is laid out sequentially, so the declaration order here
		''' is the native order. With default packing rdtscStartTime is aligned to 8. The five
		''' 4-byte fields end at offset 20, so 4 bytes of padding put it at 24.
		''' </summary>
		Public channelSpec As Integer
		Public state As AJANative.NTV2AutoCirculateState
		Public startFrame As Integer
		Public endFrame As Integer
		Public activeFrame As Integer
		Public rdtscStartTime As ULong
		Public audioClockStartTime As ULong
		Public rdtscCurrentTime As ULong
		Public audioClockCurrentTime As ULong
		Public framesProcessed As UInteger
		Public framesDropped As UInteger
		Public bufferLevel As UInteger
		''' <summary>
		''' These Booleans have no MarshalAs, so each crosses as a 4-byte value. The seven of them
		''' take 28 bytes.
		''' </summary>
		Public bWithAudio As Boolean
		Public bWithRP188 As Boolean
		Public bFbfChange As Boolean
		Public bFboChange As Boolean
		Public bWithColorCorrection As Boolean
		Public bWithVidProc As Boolean
		Public bWithCustomAncData As Boolean
	End Structure

	''' <summary>
	''' frameStamp is copied inline, not by pointer. Its size and field order are therefore part of
	''' this structure's layout.
	''' </summary>
	Public Structure AUTOCIRCULATE_TRANSFER_STATUS_STRUCT
		Public channelSpec As Integer
		Public state As AJANative.NTV2AutoCirculateState
		Public transferFrame As Integer
		Public bufferLevel As UInteger
		Public framesProcessed As UInteger
		Public framesDropped As UInteger
		Public frameStamp As AJANative.FRAME_STAMP_STRUCT
		Public audioBufferSize As UInteger
		Public audioStartSample As UInteger
	End Structure

	''' <summary>
	''' The two IntPtr fields are 4 bytes in a 32-bit process and 8 in a 64-bit one. Every later
	''' field offset therefore differs between the two builds.
	''' </summary>
	Public Structure AUTOCIRCULATE_TRANSFER_STRUCT
		Public channelSpec As Integer
		''' <summary>
		''' Only the address is marshalled, not the pixels. The memory must stay allocated and must
		''' not move until the transfer call returns.
		''' </summary>
		Public videoBuffer As IntPtr
		Public videoBufferSize As UInteger
		Public videoDmaOffset As UInteger
		Public audioBuffer As IntPtr
		Public audioBufferSize As UInteger
		Public audioStartSample As UInteger
		Public audioNumChannels As UInteger
		Public frameRepeatCount As UInteger
		Public rp188 As AJANative.RP188_STRUCT
		Public desiredFrame As Integer
		Public hUser As UInteger
		Public transferFlags As UInteger
		''' <summary>
		''' Crosses as 4 bytes, since no MarshalAs is given.
		''' </summary>
		Public bDisableExtraAudioInfo As Boolean
		Public frameBufferFormat As AJANative.NTV2FrameBufferFormat
		Public frameBufferOrientation As AJANative.NTV2VideoFrameBufferOrientation
		Public colorCorrectionInfo As AJANative.NTV2ColorCorrectionInfo
		Public vidProcInfo As AJANative.AutoCircVidProcInfo
		Public customAncInfo As AJANative.CUSTOM_ANC_STRUCT
		Public videoNumSegments As UInteger
		Public videoSegmentHostPitch As UInteger
		Public videoSegmentCardPitch As UInteger
		Public videoQuarterSizeExpand As AJANative.NTV2K2QuarterSizeExpandMode
	End Structure
	Public Structure AutoCircVidProcInfo
		Public mode As AJANative.AutoCircVidProcMode
		' Mode parameters, i.e. key: Background * mixCoefficient + Foreground * (1 - mixCoefficient)
		Public foregroundVideoCrosspoint As Integer
		Public backgroundVideoCrosspoint As Integer
		Public foregroundKeyCrosspoint As Integer
		Public backgroundKeyCrosspoint As Integer
		Public transitionCoefficient As Integer
		Public transitionSoftness As Integer
	End Structure

	Public Enum AutoCircVidProcMode As Integer
		AUTOCIRCVIDPROCMODE_MIX = 0
		AUTOCIRCVIDPROCMODE_HORZWIPE = 1
		AUTOCIRCVIDPROCMODE_VERTWIPE = 2
		AUTOCIRCVIDPROCMODE_KEY = 3
	End Enum

	'	AUTOCIRCULATE - CUSTOM-ANC

	Public Structure CUSTOM_ANC_STRUCT
		Public Group1 As UInteger    ' R0 - R11 : GS1 Full Custom Anc Capture/Playout / Others for 4K device Custom Anc Captureonly
		Public Group2 As UInteger    ' R12 - R23 : GS2 Custom Anc Capture/Playout
		Public Group3 As UInteger    ' R24 - R31, R36 - R44
		Public Group4 As UInteger    ' R32 - R35, R45 - R47
	End Structure


	'	AUTOCIRCULATE

	Public Structure FRAME_STAMP_STRUCT
		''' <summary>
		''' frameTime is 8 bytes and aligned to 8. So 4 bytes of padding follow channelSpec, and
		''' frameTime sits at offset 8.
		''' </summary>
		Public channelSpec As Integer
		Public frameTime As Long
		Public frame As UInteger
		Public audioClockTimeStamp As ULong      ' internal
		Public AudioExpectedAddress As UInteger	' SDK application does not use
		Public audioInStartAddress As UInteger	' SDK application does not use
		Public audioInStopAddress As UInteger	' SDK application does not use
		Public audioOutStopAddress As UInteger	' SDK application does not use
		Public audioOutStartAddress As UInteger	' SDK application does not use
		Public bytesRead As UInteger             	' SDK application reads only. Based on bytesPerCapture setting and actual bytes captured. 
		Public startSample As UInteger             ' SDK application plays only. Information only.
		Public currentTime As Long       	' Microsecond Stamp of this frame capture or playout.
		Public currentFrame As UInteger              ' Count of this frame from AUtoCirculate.  (CirculatingFrame, not the NTV2 framestore).
		Public currentRP188 As AJANative.RP188_STRUCT               ' Last RP188 time code structure read from this frame.
		Public currentFrameTime As Long               ' TBD for FrameStamp
		Public audioClockCurrentTime As ULong      ' Audio Clock Cycle Microsecond Stamp of this frame capture or playout.
		Public currentAudioExpectedAddress As UInteger           ' DMA transfer adddress, if any.
		Public currentAudioStartAddress As UInteger  'Audio repeated for every frame capture when not using AutoCirculate. 
		'SDK captures the start of the audio frame so that the audio data for this frame can be
		'retrieved.
		Public currentFieldCount As UInteger      		' unused
		Public currentLineCount As UInteger      			' unused
		Public currentReps As UInteger                ' unused
		Public currenthUser As UInteger               ' User context data value used for this frame. Provided to TransferWithAutoCirculate.
	End Structure


	' ///// ////// /////// //////////////////////////////////////////////////////
	' AUTOCIRCULATE
	' ///// ////// /////// //////////////////////////////////////////////////////

	Public Enum NTV2AutoCirculateState
		''' <summary>
		''' Values run from 0 to 6 in declaration order and are compared against what the driver
		''' writes into state. Inserting a member would shift every later value.
		''' </summary>
		NTV2_AUTOCIRCULATE_DISABLED = 0
		NTV2_AUTOCIRCULATE_INIT
		NTV2_AUTOCIRCULATE_STARTING
		NTV2_AUTOCIRCULATE_PAUSED
		NTV2_AUTOCIRCULATE_STOPPING
		NTV2_AUTOCIRCULATE_RUNNING
		NTV2_AUTOCIRCULATE_STARTING_AT_TIME
	End Enum

	''' <summary>
	''' Three 4-byte fields make 12 bytes with no padding. It is embedded inline in both the
	''' transfer structure and the frame stamp.
	''' </summary>
	Public Structure RP188_STRUCT
		Public DBB As UInteger
		Public Low As UInteger                       ' Bits 0-31 of register
		Public High As UInteger                      ' Bits 32-64 of register
	End Structure

	Public Enum NTV2ColorCorrectionMode
		NTV2_CCMODE_OFF
		NTV2_CCMODE_RGB
		NTV2_CCMODE_YCbCr
		NTV2_CCMODE_3WAY
	End Enum

	' This enum represents the possible layouts of video frames in host memory
	Public Enum NTV2FrameBufferFormat
		' The following is the original video frame format. Pixels are 16 bits each in YCbCr 4:2:2 picture element order. Effective
		' resolution is 1280x720p or 1920x1080 interlaced for 720x486i and 720x576i YCbCr 4:2:2 pixel format. Host machine must
		' be little-endian. 
		NTV2_FBF_10BIT_YCBCR
		NTV2_FBF_8BIT_YCBCR		' 8-bit component Y'CbCr in 4:2:2 sampling. Only 240i 525 NTSC 720x486 and 250i 625 PAL 720x576
		NTV2_FBF_ARGB				' 4:4:4 GBR 8-bit sample
		NTV2_FBF_RGBA				' 4:4:4 GBR 8-bit sample
		NTV2_FBF_10BIT_RGB			' 4:4:4 R'G'B' 10-bit sample with no alpha channel. Host machine must be little-endian.
		' Constants for NTV2_Standard 525 (NTSC) and 625 (PAL) are different than for other NTV2_Standards.
		NTV2_FBF_8BIT_YCBCR_YUY2	' Interleaved YUY2 8-bit YCrCb
		NTV2_FBF_ABGR				' 4:4:4 GBR 8-bit sample
		''' <summary>
		''' Set explicitly to 6, the same value as NTV2_FBF_ABGR, and the next member continues at
		''' 7. Because two names share 6, ToString on that value may return either name.
		''' </summary>
		NTV2_FBF_LAST_SD_FBF = 6		' placeholder for last NTV2_Standard or R'G'B' nonstandard frame buffer format
		' The following formats are nonstandard and of varying formats.
		NTV2_FBF_10BIT_DPX			' 4:4:4 R'G'B' 10-bit sample with no alpha channel. Host machine must be BIGendian.
		NTV2_FBF_10BIT_YCBCR_DPX	' 4:2:2 Y'CbCr 10-bit sample with no alpha channel. Host machine must be little-endian.
		NTV2_FBF_8BIT_DVCPRO		' Rev Eng
		NTV2_FBF_8BIT_QREZ			' 8-bit component Y'CbCr in 4:2:2 sampling
		NTV2_FBF_8BIT_HDV			' HDV frame format
		NTV2_FBF_24BIT_RGB			' 4:4:4 R'G'B' 8-bit sample with no alpha channel
		NTV2_FBF_24BIT_BGR			' 4:4:4 R'G'B' 8-bit sample with no alpha channel
		NTV2_FBF_10BIT_YCBCRA		' 4:4:4:4 A'Y'CbCr 10-bit sample
		NTV2_FBF_10BIT_DPX_LITTLEENDIAN	' 4:4:4 R'G'B' 10-bit sample with no alpha channel. Host machine must be LITTLE endian.
		NTV2_FBF_48BIT_RGB			' 4:4:4 R'G'B' 16-bit sample with no alpha channel. Host machine must be little-endian.
		NTV2_FBF_PRORES				' Contains a "standard" but compressed ProRes video frame. Frame size varies. Used for video capture and playout.
		NTV2_FBF_PRORES_DVCPRO		' Contains a DVCPro HD video frame embedded in ProRes Atom. Used only by SDK Applications that strip the Atom.
		NTV2_FBF_PRORES_HDV			' Contains an HDV video frame embedded in a ProRes Atom.  Used only by SDK Applications that strip the Atom.
		NTV2_FBF_10BIT_RGB_PACKED		' Custom (Adobe) format. 4:4:4 R'G'B' 10-bit sample with no alpha channel and BLACK at 64
		NTV2_FBF_10BIT_ARGB			' 4:4:4 R'G'B' 10-bit sample with 2-bit alpha channel
		NTV2_FBF_16BIT_ARGB			' 4:4:4:4 A'R'G'B' 16-bit sample
	End Enum

	' This is used to specify whether or not to enable 2K Quarter Size Expansion for 
	' the SetVideoFramBuffer commands.  This needs to be set with the analog QREZ video 
	' input format when a frame is triggered.
	Public Enum NTV2K2QuarterSizeExpandMode
		NTV2K2_QuarterSizeExpandOff
		NTV2K2_QuarterSizeExpandOn
	End Enum

	' This enum represents the possible orientations of video frames in host memory
	Public Enum NTV2VideoFrameBufferOrientation
		NTV2_FRAMEBUFFER_ORIENTATION_TOPDOWN	' Framebuffer origin is at top-left corner. Scanning begins from origin.
		NTV2_FRAMEBUFFER_ORIENTATION_BOTTOMUP	'Framebuffer origin is at bottom-left corner. Scanning begins from origin.
	End Enum

	'        ///////////////////////////////////////////////////////////
	'/// @brief This type represents the possible types of video wave forms
	'/// that could be uploaded to the card.  This specifies what components
	'/// will be transferred in the wave form
	'/// @note	the values assigned to components must match the corresponding
	'/// definition in public.h
	'
	Public Enum NTV2VideoFormat
		' ///////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////
		'	Value	No.	Name	Type	Device	Notes
		'	-----	----            ------------                    ------	-----------------------------------------------------------------------						-------------------------
		'	0		--      UNKNOWN                                         Generic no-video format
		'	1		--      1080i_5000                      Interlaced		Dual link on XenaHD						ALL VIDEO FORMAT ENUMS MUST BE < 128 for NTV2 to work
		'	2		--      1080i_5994                      Interlaced		Dual link on XenaHD						Limited to 127 to maintain backwards
		'	3		--      1080i_6000                      Interlaced		Dual link on XenaHD						compatibility with ASLC card (uses 8 bits)
		'	4		--      720p_5994                       Progressive		Dual link on XenaHD
		'	5		--      720p_6000                       Progressive		Dual link on XenaHD
		'	6		--      1080psf_2398            Progressive Segmented Format
		'	7		--      1080psf_2400            Progressive Segmented Format
		'	8		--      1080p_2997                      Progressive
		'	9		--      1080p_3000                      Progressive
		'	10		--      1080p_2500                      Progressive
		'	11		--      1080p_2398                      Progressive
		'	12		--      1080p_2400                      Progressive				  
		'	13		--      1080p_2K_2398           2K format, WIP
		'	14		--      1080p_2K_2400           2K format, WIP
		'	15		--      1080psf_2K_2398 	2K format, WIP
		'	16		--      1080psf_2K_2400 	2K format, WIP
		'	17		--      720p_5000                       Progressive / 420 cmdTone only
		'	18		--      1080p_5000                      Progressive cinemaTone only
		'	19		--      1080p_5994                      Progressive cinemaTone only
		'	20		--      1080p_6000                      Progressive cinemaTone only
		'	21		--      720p_2398                       Progressive		
		'	22		--      720p_2500                       Progressive
		'	23		--      1080p_5000_A    
		'	24		--      1080p_5994_A    
		'	25		--      1080p_6000_A    
		'	26		--      1080p_2K_2500           2K format
		'	27		--      1080psf_2K_2500 	2K format
		'	28		--      1080psf_2500_2
		'	29		--      1080psf_2997_2
		'	30		--      1080psf_3000_2
		'	31		--      END_HIGH_DEF_FORMATS
		'
		'	32		--      525_5994                        Interlaced				  
		'	33		--      625_5000                        Interlaced
		'	34		--      525_2398                        Interlaced
		'	35		--      525_2400                        Interlaced
		'	36		--      525psf_2997                     PsF
		'	37		--      625psf_2500                     PsF
		'	38		--      END_STANDARD_DEF_FORMATS
		'
		'	64		--      2K_1498                         Progressive
		'	65		--      2K_1500                         Progressive
		'	66		--      2K_2398                         Progressive
		'	67		--      2K_2400                         Progressive
		'	68		--      2K_2500                         Progressive
		'	69		--      END_2K_DEF_FORMATS 
		'
		'	80		--      4x1920x1080psf_2398
		'	81		--      4x1920x1080psf_2400
		'	82		--      4x1920x1080psf_2500
		'	83		--      4x1920x1080p_2398
		'	84		--      4x1920x1080p_2400
		'	85		--      4x1920x1080p_2500
		'	86		--      4x2048x1080psf_2398
		'	87		--      4x2048x1080psf_2400
		'	88		--      4x2048x1080psf_2500
		'	89		--      4x2048x1080p_2398
		'	90		--      4x2048x1080p_2400
		'	91		--      4x2048x1080p_2500
		'	92		--      4x1920x1080p_2997
		'	93		--      4x1920x1080p_3000
		'	94		--      4x1920x1080psf_2997
		'	95		--      4x1920x1080psf_3000
		'	96		--      4x2048x1080p_2997
		'	97		--      4x2048x1080p_3000
		'	98		--      4x2048x1080psf_2997
		'	99		--      4x2048x1080psf_3000
		'	100	--      4x1920x1080p_5000
		'	101	--      4x1920x1080p_5994
		'	102	--      4x1920x1080p_6000
		'	103	--      4x2048x1080p_5000
		'	104	--      4x2048x1080p_5994
		'	105	--      4x2048x1080p_6000
		'	106	--      END_4K_DEF_FORMATS
		'
		'	110	--      1080p_2K_6000 	2K format
		'	111	--      1080p_2K_5994 	2K format
		'	112	--      1080p_2K_2997 	2K format
		'	113	--      1080p_2K_3000 	2K format
		'	114	--      END_HIGH_DEF_FORMATS2
		' ///////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////

		NTV2_FORMAT_UNKNOWN = 0
		''' <summary>
		''' Numbering is implicit from 1 here, and NTV2_FORMAT_1080psf_3000_2 ends at 30.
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
		''' Takes 32 because NTV2_FORMAT_END_HIGH_DEF_FORMATS just above is 31. Adding a member
		''' anywhere above shifts every standard-definition value away from the table.
		''' </summary>
		NTV2_FORMAT_525_5994
		NTV2_FORMAT_625_5000
		NTV2_FORMAT_525_2398
		NTV2_FORMAT_525_2400
		NTV2_FORMAT_525psf_2997
		NTV2_FORMAT_625psf_2500
		''' <summary>
		''' The END members are range bounds, not formats. Standard-definition formats are 32 to 37,
		''' and this marker is 38.
		''' </summary>
		NTV2_FORMAT_END_STANDARD_DEF_FORMATS

		''' <summary>
		''' No member holds 39 to 63. A value in that gap, cast to this enum, prints as a bare
		''' number.
		''' </summary>
		NTV2_FORMAT_2K_1498 = 64
		NTV2_FORMAT_2K_1500
		NTV2_FORMAT_2K_2398
		NTV2_FORMAT_2K_2400
		NTV2_FORMAT_2K_2500
		NTV2_FORMAT_END_2K_DEF_FORMATS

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
		''' <summary>
		''' The 4K formats run from 80 to 105, so this marker is 106.
		''' </summary>
		NTV2_FORMAT_END_4K_DEF_FORMATS

		NTV2_FORMAT_1080p_2K_6000 = 110
		NTV2_FORMAT_1080p_2K_5994
		NTV2_FORMAT_1080p_2K_2997
		NTV2_FORMAT_1080p_2K_3000
		NTV2_FORMAT_END_HIGH_DEF_FORMATS2
	End Enum

	' ///////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////
	' NTV2BoardID
	'
	' Unique board ID for current 3RU Board options. These translate to Product options offered with Brand ID.
	'
	' * IMPORTANT: DO NOT renumber constants - doing so will break all user data in the registry *
	' * Add new constants at the end only if necessary *
	'
	' ///////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////
	Public Enum NTV2BoardID
		BOARD_ID_XENA2 = 270099712
		BOARD_ID_CORVID1 = 270813184
		BOARD_ID_LHI = 270951424
		BOARD_ID_IOEXPRESS = 271057664
		BOARD_ID_CORVID22 = 271134720
		BOARD_ID_KONA3G = 271140608
		BOARD_ID_CORVID3G = 271141120
		BOARD_ID_KONA3GQUAD = 271722832
		BOARD_ID_LHE_PLUS = 271917824
		BOARD_ID_IOXT = 272074752
		BOARD_ID_CORVID24 = 272638208
		''' <summary>
		''' Declared out of numeric order: this and BOARD_ID_LHI_T are BOARD_ID_LHI plus 1 and plus
		''' 2.
		''' </summary>
		BOARD_ID_LHI_DVI = 270951425
		BOARD_ID_LHI_T = 270951426
		BOARD_ID_TTAP = 272719872
		BOARD_ID_IO4K = 273122048
		BOARD_ID_IO4KUFC = 273122128
		BOARD_ID_KONA4 = 273777664
		BOARD_ID_KONA4UFC = 273777744
		BOARD_ID_CORVID88 = 273908224

		''' <summary>
		''' In VB the literal &amp;HFFFFFFFF is an Integer and equals -1. So this member is -1, not
		''' 4294967295, and a board ID held as an unsigned 32-bit value must be converted before
		''' comparing.
		''' </summary>
		BOARD_ID_NOTFOUND = &HFFFFFFFF                 '///< Invalid board

	End Enum

	''' <summary>
	''' Explicit Sequential matches the default for a Structure. The IntPtr makes this 12 bytes in a
	''' 32-bit process and 16 in a 64-bit one (4 + 4 + 8).
	''' </summary>
	<StructLayout(LayoutKind.Sequential)> _
	Public Structure NTV2ColorCorrectionInfo
		Public mode As AJANative.NTV2ColorCorrectionMode
		Public saturationValue As UInteger
		Public ccLookupTables As IntPtr
	End Structure
End Class
