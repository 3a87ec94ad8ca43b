Imports System.Runtime.InteropServices

Namespace DeckLinkAPI

	' The DeckLink SDK (10.x) interop types that the plug-in uses and the other interop files do not
	' declare. Member order is the native vtable order.

	<ComImport, Guid("C418FBDD-0587-48ED-8FE5-640F0A14AF91"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
	Public Interface IDeckLink
		Sub GetModelName(<Out(), MarshalAs(UnmanagedType.BStr)> ByRef modelName As String)
		Sub GetDisplayName(<Out(), MarshalAs(UnmanagedType.BStr)> ByRef displayName As String)
	End Interface

	<ComImport, Guid("ABC11843-D966-44CB-96E2-A1CB5D3135C4"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
	Public Interface IDeckLinkAttributes
		Sub GetFlag(<[In]> ByVal cfgID As _BMDDeckLinkAttributeID, <Out()> ByRef value As Integer)
		Sub GetInt(<[In]> ByVal cfgID As _BMDDeckLinkAttributeID, <Out()> ByRef value As Long)
		Sub GetFloat(<[In]> ByVal cfgID As _BMDDeckLinkAttributeID, <Out()> ByRef value As Double)
		Sub GetString(<[In]> ByVal cfgID As _BMDDeckLinkAttributeID, <Out(), MarshalAs(UnmanagedType.BStr)> ByRef value As String)
	End Interface

	<ComImport, Guid("EF90380B-4AE5-4346-9077-E288E149F129"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
	Public Interface IDeckLinkConfiguration
		Sub SetFlag(<[In]> ByVal cfgID As _BMDDeckLinkConfigurationID, <[In]> ByVal value As Integer)
		Sub GetFlag(<[In]> ByVal cfgID As _BMDDeckLinkConfigurationID, <Out()> ByRef value As Integer)
		Sub SetInt(<[In]> ByVal cfgID As _BMDDeckLinkConfigurationID, <[In]> ByVal value As Long)
		Sub GetInt(<[In]> ByVal cfgID As _BMDDeckLinkConfigurationID, <Out()> ByRef value As Long)
	End Interface

	<ComImport, Guid("E43D5870-2894-11DE-8C30-0800200C9A66"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
	Public Interface IDeckLinkAudioInputPacket
		<PreserveSig()> Function GetSampleFrameCount() As Integer
		Sub GetBytes(<Out()> ByRef buffer As IntPtr)
		Sub GetPacketTime(<Out()> ByRef packetTime As Long, <[In]> ByVal timeScale As Long)
	End Interface

	<ComImport, Guid("403C681B-7F46-4A12-B993-2BB127084EE6"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
	Public Interface IDeckLinkAudioOutputCallback
		Sub RenderAudioSamples(<[In]> ByVal preroll As Integer)
	End Interface

	''' <summary>
	''' Creating one activates the driver's iterator through COM.
	''' </summary>
	<ComImport, Guid("50FB36CD-3063-4B73-BDBB-958087F2D8BA"), CoClass(GetType(CDeckLinkIteratorClass))>
	Public Interface CDeckLinkIterator
		Inherits IDeckLinkIterator
	End Interface

	<ComImport, Guid("87D2693F-8D4A-45C7-B43F-10ACBA25E68F"), ClassInterface(ClassInterfaceType.None)>
	Public Class CDeckLinkIteratorClass
	End Class

	<ComImport, Guid("3BBCB8A2-DA2C-42D9-B5D8-88083644E99A"), CoClass(GetType(CDeckLinkVideoConversionClass))>
	Public Interface CDeckLinkVideoConversion
		Inherits IDeckLinkVideoConversion
	End Interface

	<ComImport, Guid("7DBBBB11-5B7B-467D-AEA4-CEA468FD368C"), ClassInterface(ClassInterfaceType.None)>
	Public Class CDeckLinkVideoConversionClass
	End Class

	Public Enum _BMDDisplayMode
		bmdModeNTSC = &H6E747363
		bmdModeNTSC2398 = &H6E743233
		bmdModeNTSCp = &H6E747370
		bmdModePAL = &H70616C20
		bmdModePALp = &H70616C70
		bmdModeHD720p50 = &H68703530
		bmdModeHD720p5994 = &H68703539
		bmdModeHD720p60 = &H68703630
		bmdModeHD1080p2398 = &H32337073
		bmdModeHD1080p24 = &H32347073
		bmdModeHD1080p25 = &H48703235
		bmdModeHD1080p2997 = &H48703239
		bmdModeHD1080p30 = &H48703330
		bmdModeHD1080i50 = &H48693530
		bmdModeHD1080i5994 = &H48693539
		bmdModeHD1080i6000 = &H48693630
		bmdModeHD1080p50 = &H48703530
		bmdModeHD1080p5994 = &H48703539
		bmdModeHD1080p6000 = &H48703630
		bmdModeHD1080p100 = &H48703130
		bmdModeHD1080p11988 = &H48703131
		bmdModeHD1080p120 = &H48703132
		bmdMode4K2160p2398 = &H346B3233
		bmdMode4K2160p24 = &H346B3234
		bmdMode4K2160p25 = &H346B3235
		bmdMode4K2160p2997 = &H346B3239
		bmdMode4K2160p30 = &H346B3330
		bmdMode4K2160p50 = &H346B3530
		bmdMode4K2160p5994 = &H346B3539
		bmdMode4K2160p60 = &H346B3630
		bmdMode4K2160p100 = &H346B3130
		bmdMode4K2160p11988 = &H346B3131
		bmdMode4K2160p120 = &H346B3132
		bmdMode4kDCI2398 = &H34643233
		bmdMode4kDCI24 = &H34643234
		bmdMode4kDCI25 = &H34643235
		bmdMode4kDCI100 = &H34643130
		bmdMode4kDCI11988 = &H34643131
		bmdMode4kDCI120 = &H34643132
		bmdMode8K4320p2398 = &H386B3233
		bmdMode8K4320p24 = &H386B3234
		bmdMode8K4320p25 = &H386B3235
		bmdMode8K4320p2997 = &H386B3239
		bmdMode8K4320p30 = &H386B3330
		bmdMode8K4320p50 = &H386B3530
		bmdMode8K4320p5994 = &H386B3539
		bmdMode8K4320p60 = &H386B3630
		bmdMode1440x900p50 = &H77786735
		bmdMode1440x900p60 = &H77786736
		bmdMode1440x1080p50 = &H73786735
		bmdMode1440x1080p60 = &H73786736
		bmdMode1600x1200p50 = &H75786735
		bmdMode1600x1200p60 = &H75786736
		bmdMode1920x1200p50 = &H77757835
		bmdMode1920x1200p60 = &H77757836
		bmdMode1920x1440p50 = &H31393435
		bmdMode1920x1440p60 = &H31393436
		bmdMode2560x1440p50 = &H77716835
		bmdMode2560x1440p60 = &H77716836
		bmdMode2560x1600p50 = &H77717835
		bmdMode2560x1600p60 = &H77717836
		bmdModeUnknown = &H69756E6B
	End Enum

	Public Enum _BMDPixelFormat
		bmdFormat8BitYUV = &H32767579
		bmdFormat10BitYUV = &H76323130
		bmdFormat10BitYUVA = &H41793130
		bmdFormat8BitBGRA = &H42475241
	End Enum

	Public Enum _BMDVideoConnection
		bmdVideoConnectionSDI = &H1
		bmdVideoConnectionHDMI = &H2
		bmdVideoConnectionComponent = &H8
		bmdVideoConnectionComposite = &H10
		bmdVideoConnectionSVideo = &H20
	End Enum

	Public Enum _BMDVideoInputFlags
		bmdVideoInputFlagDefault = 0
		bmdVideoInputEnableFormatDetection = 1
	End Enum

	Public Enum _BMDVideoOutputFlags
		bmdVideoOutputFlagDefault = 0
	End Enum

	Public Enum _BMDFrameFlags
		bmdFrameFlagDefault = 0
		bmdFrameHasNoInputSource = &H80000000
	End Enum

	Public Enum _BMDVideoInputFormatChangedEvents
		bmdVideoInputDisplayModeChanged = 1
		bmdVideoInputFieldDominanceChanged = 2
		bmdVideoInputColorspaceChanged = 4
	End Enum

	Public Enum _BMDOutputFrameCompletionResult
		bmdOutputFrameCompleted = 0
		bmdOutputFrameDisplayedLate = 1
		bmdOutputFrameDropped = 2
		bmdOutputFrameFlushed = 3
	End Enum

	Public Enum _BMDDisplayModeSupport
		bmdDisplayModeNotSupported = 0
		bmdDisplayModeSupported = 1
		bmdDisplayModeSupportedWithConversion = 2
	End Enum

	Public Enum _BMDReferenceStatus
		bmdReferenceNotSupportedByHardware = 1
		bmdReferenceLocked = 2
	End Enum

	Public Enum _BMDTimecodeFormat
		bmdTimecodeRP188VITC1 = &H72707631
		bmdTimecodeRP188VITC2 = &H72703132
		bmdTimecodeRP188LTC = &H72706C74
		bmdTimecodeRP188Any = &H72703138
		bmdTimecodeVITC = &H76697463
		bmdTimecodeVITCField2 = &H76697432
		bmdTimecodeSerial = &H73657269
	End Enum

	Public Enum _BMDTimecodeFlags
		bmdTimecodeFlagDefault = 0
		bmdTimecodeIsDropFrame = 1
	End Enum

	Public Enum _BMDVideo3DPackingFormat
		bmdVideo3DPackingSidebySideHalf = &H73627368
		bmdVideo3DPackingLinebyLine = &H6C62796C
		bmdVideo3DPackingTopAndBottom = &H7461626F
		bmdVideo3DPackingFramePacking = &H6672706B
		bmdVideo3DPackingLeftOnly = &H6C656674
		bmdVideo3DPackingRightOnly = &H72696768
	End Enum

	Public Enum _BMDFieldDominance
		bmdUnknownFieldDominance = 0
		bmdLowerFieldFirst = &H6C6F7772
		bmdUpperFieldFirst = &H75707072
		bmdProgressiveFrame = &H70726F67
		bmdProgressiveSegmentedFrame = &H70736620
	End Enum

	Public Enum _BMDDisplayModeFlags
		bmdDisplayModeSupports3D = 1
		bmdDisplayModeColorspaceRec601 = 2
		bmdDisplayModeColorspaceRec709 = 4
	End Enum

	Public Enum _BMDNotifications
		bmdPreferencesChanged = &H70726566
	End Enum

End Namespace
