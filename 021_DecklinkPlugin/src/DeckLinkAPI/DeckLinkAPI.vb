' Declares managed mirrors of native DeckLink enums and COM interfaces so that .NET code can drive
' a DeckLink device through COM interop. Each enum member carries the exact integer the native
' side expects, so values cross the boundary unchanged. Each interface is IUnknown-based and
' tagged with its interface GUID, and its members are declared in native vtable order. Output
' flows from IDeckLinkOutput: frames are created, scheduled or displayed, and played. Completion
' and preview notifications come back through the callback interfaces, which managed code
' implements and registers through the matching Set…Callback methods.
Imports System.Runtime.InteropServices

Namespace DeckLinkAPI

	''' <summary>
	''' The two members are separate bits, so they can be combined with Or to give 3 for both.
	''' </summary>
	Public Enum _BMDAnalogVideoFlags
		bmdAnalogVideoFlagCompositeSetup75 = 1
		bmdAnalogVideoFlagComponentBetacamLevels = 2
	End Enum

	''' <summary>
	''' Each member is a fixed 32-bit code that must match the native value exactly; renumbering any
	''' member would make results coming back from the driver match the wrong name.
	''' </summary>
	Public Enum _BMDDeckControlError
		bmdDeckControlNoError = &H6E6F6572
		bmdDeckControlModeError = &H6D6F6572
		bmdDeckControlMissedInPointError = &H6D696572
		bmdDeckControlDeckTimeoutError = &H64746572
		bmdDeckControlCommandFailedError = &H63666572
		bmdDeckControlDeviceAlreadyOpenedError = &H64616C6F
		bmdDeckControlFailedToOpenDeviceError = &H66646572
		bmdDeckControlInLocalModeError = &H6C6D6572
		bmdDeckControlEndOfTapeError = &H65746572
		bmdDeckControlUserAbortError = &H75616572
		bmdDeckControlNoTapeInDeckError = &H6E746572
		bmdDeckControlNoVideoFromCardError = &H6E766663
		bmdDeckControlNoCommunicationError = &H6E636F6D
		bmdDeckControlBufferTooSmallError = &H6274736D
		bmdDeckControlBadChecksumError = &H63686B73
		bmdDeckControlUnknownError = &H756E6572
	End Enum
	''' <summary>
	''' Device Control Type
	''' </summary>
	Public Enum _BMDDeckControlMode
		''' <summary>
		''' Reports which mode deck control is in; NotOpened is its own code rather than zero, so a
		''' zero value matches no member.
		''' </summary>
		bmdDeckControlNotOpened = &H6E746F70
		bmdDeckControlVTRControlMode = &H76747263
		bmdDeckControlExportMode = &H6578706D
		bmdDeckControlCaptureMode = &H6361706D
	End Enum

	Public Enum _BMDDeckControlVTRControlState
		bmdDeckControlNotInVTRControlMode = &H6E76636D
		bmdDeckControlVTRControlPlaying = &H76747270
		bmdDeckControlVTRControlRecording = &H76747272
		bmdDeckControlVTRControlStill = &H76747261
		bmdDeckControlVTRControlStopped = &H7674726F
		bmdDeckControlVTRControlShuttleForward = &H76747366
		bmdDeckControlVTRControlShuttleReverse = &H76747372
		bmdDeckControlVTRControlJogForward = &H76746A66
		bmdDeckControlVTRControlJogReverse = &H76746A72
	End Enum

	''' <summary>
	''' Shares the values of its first five members with _BMDDeckControlVTRControlState, so those
	''' convert directly. Seeking exists only here, and the shuttle and jog states exist only in the
	''' newer enum.
	''' </summary>
	Public Enum _BMDDeckControlVTRControlState_v8_1
		bmdDeckControlNotInVTRControlMode_v8_1 = &H6E76636D
		bmdDeckControlVTRControlPlaying_v8_1 = &H76747270
		bmdDeckControlVTRControlRecording_v8_1 = &H76747272
		bmdDeckControlVTRControlStill_v8_1 = &H76747261
		bmdDeckControlVTRControlStopped_v8_1 = &H7674726F
		bmdDeckControlVTRControlSeeking_v8_1 = &H76747273
	End Enum

	''' <summary>
	''' Bits are independent, so a status word of 3 reads as deck connected and in remote mode, with
	''' neither 4 nor 8 set.
	''' </summary>
	Public Enum _BMDDeckControlStatusFlags
		bmdDeckControlStatusDeckConnected = 1
		bmdDeckControlStatusRemoteMode = 2
		bmdDeckControlStatusRecordInhibited = 4
		bmdDeckControlStatusCassetteOut = 8
	End Enum

	''' <summary>
	''' Each value is one bit from 1 up to 65536; export options are built by Or, e.g. InsertVideo
	''' Or InsertAudio1 Or InsertTimeCode = 1 + 2 + 8192 = 8195.
	''' </summary>
	Public Enum _BMDDeckControlExportModeOpsFlags
		bmdDeckControlExportModeInsertVideo = 1
		bmdDeckControlExportModeInsertAudio1 = 2
		bmdDeckControlExportModeInsertAudio2 = 4
		bmdDeckControlExportModeInsertAudio3 = 8
		bmdDeckControlExportModeInsertAudio4 = 16
		bmdDeckControlExportModeInsertAudio5 = 32
		bmdDeckControlExportModeInsertAudio6 = 64
		bmdDeckControlExportModeInsertAudio7 = 128
		bmdDeckControlExportModeInsertAudio8 = 256
		bmdDeckControlExportModeInsertAudio9 = 512
		bmdDeckControlExportModeInsertAudio10 = 1024
		bmdDeckControlExportModeInsertAudio11 = 2048
		bmdDeckControlExportModeInsertAudio12 = 4096
		bmdDeckControlExportModeInsertTimeCode = 8192
		bmdDeckControlExportModeInsertAssemble = 16384
		bmdDeckControlExportModeInsertPreview = 32768
		bmdDeckControlUseManualExport = 65536
	End Enum


	Public Enum _BMDDeckControlEvent
		bmdDeckControlAbortedEvent = &H61627465	'DeckControlAborted = 'abte',
		bmdDeckControlPrepareForExportEvent = &H70666565	'DeckControlPrepareForExport = 'pfee',
		bmdDeckControlExportCompleteEvent = &H65786365	'DeckControlExportComplete = 'exce',
		bmdDeckControlPrepareForCaptureEvent = &H70666365	'DeckControlPrepareForCapture = 'pfce',
		bmdDeckControlCaptureCompleteEvent = &H63636576	'DeckControlCaptureComplete = 'ccev'
	End Enum

	Public Enum _BMD3DPreviewFormat
		bmd3DPreviewFormatDefault = &H64656661
		bmd3DPreviewFormatLeftOnly = &H6C656674
		bmd3DPreviewFormatRightOnly = &H72696768
		bmd3DPreviewFormatSideBySide = &H73696465
		bmd3DPreviewFormatTopBottom = &H746F7062
	End Enum

	''' <summary>
	''' Each value equals the sample width in bits, so 16-bit samples take 2 bytes per channel and
	''' 32-bit samples take 4.
	''' </summary>
	Public Enum _BMDAudioSampleType
		bmdAudioSampleType16bitInteger = 16
		bmdAudioSampleType32bitInteger = 32
	End Enum
	Public Enum _BMDAudioSampleRate
		''' <summary>
		''' &amp;HBB80 is 48000 in decimal, the sample rate in Hz.
		''' </summary>
		bmdAudioSampleRate48kHz = &HBB80
	End Enum

	''' <summary>
	''' Numbered 0 to 2, passed as the streamType argument of IDeckLinkOutput.EnableAudioOutput.
	''' </summary>
	Public Enum _BMDAudioOutputStreamType
		bmdAudioOutputStreamContinuous = 0
		bmdAudioOutputStreamContinuousDontResample = 1	'bmdAudioOutputStreamContinuousDontResample = 1
		bmdAudioOutputStreamTimestamped = 2	'bmdAudioOutputStreamTimestamped = 2
	End Enum

	''' <summary>
	''' AESEBU and Analog share their values with the matching members of
	''' _BMDAudioOutputAnalogAESSwitch, so the two enums can be compared by value.
	''' </summary>
	Public Enum _BMDAudioConnection
		bmdAudioConnectionEmbedded = &H656D6264	'bmdAudioConnectionEmbedded = 'embd'
		bmdAudioConnectionAESEBU = &H61657320	'bmdAudioConnectionAESEBU = 'aes '
		bmdAudioConnectionAnalog = &H616E6C67	'bmdAudioConnectionAnalog = 'anlg'
		bmdAudioConnectionAnalogXLR = &H61786C72	'bmdAudioConnectionAnalogXLR = 'axlr'
		bmdAudioConnectionAnalogRCA = &H61726361	'bmdAudioConnectionAnalogRCA = 'arca'
	End Enum

	Public Enum _BMDAudioOutputAnalogAESSwitch
		bmdAudioOutputSwitchAESEBU = &H61657320	'bmdAudioOutputSwitchAESEBU = 'aes ',
		bmdAudioOutputSwitchAnalog = &H616E6C67	'bmdAudioOutputSwitchAnalog = 'anlg'
	End Enum


	''' <summary>
	''' Each value is a fixed 32-bit key naming one device attribute; keys must match the native
	''' values exactly or a query asks for a different attribute.
	''' </summary>
	Public Enum _BMDDeckLinkAttributeID
		BMDDeckLinkSupportsInternalKeying = &H6B657969	'BMDDeckLinkSupportsInternalKeying = 'keyi',
		BMDDeckLinkSupportsExternalKeying = &H6B657965	'BMDDeckLinkSupportsExternalKeying = 'keye',
		BMDDeckLinkSupportsHDKeying = &H6B657968	'BMDDeckLinkSupportsHDKeying = 'keyh',
		BMDDeckLinkSupportsInputFormatDetection = &H696E6664	'BMDDeckLinkSupportsInputFormatDetection = 'infd',

		BMDDeckLinkHasReferenceInput = &H6872696E	'BMDDeckLinkHasReferenceInput = 'hrin',

		BMDDeckLinkSupportsFullDuplex = &H66647570	'BMDDeckLinkSupportsFullDuplex = 'fdup',


		BMDDeckLinkHasSerialPort = &H68737074	'BMDDeckLinkHasSerialPort = 'hspt',
		BMDDeckLinkSerialPortDeviceName = &H736C706E	'BMDDeckLinkSerialPortDeviceName = 'slpn',

		BMDDeckLinkVideoOutputConnections = &H766F636E	'BMDDeckLinkVideoOutputConnections = 'vocn',
		BMDDeckLinkVideoInputConnections = &H7669636E	'BMDDeckLinkVideoInputConnections = 'vicn',

		BMDDeckLinkDeviceBusyState = &H64627374	'BMDDeckLinkDeviceBusyState = 'dbst',

		BMDDeckLinkNumberOfSubDevices = &H6E736264	'BMDDeckLinkNumberOfSubDevices = 'nsbd',
		BMDDeckLinkSubDeviceIndex = &H73756269	'BMDDeckLinkSubDeviceIndex = 'subi',
		BMDDeckLinkPersistentID = &H70656964	'BMDDeckLinkPersistentID = 'peid',

		BMDDeckLinkSupportsClockTimingAdjustment = &H63746164	'BMDDeckLinkSupportsClockTimingAdjustment = 'ctad',
		BMDDeckLinkSupportsDesktopDisplay = &H65787464	'BMDDeckLinkSupportsDesktopDisplay = 'extd',
		BMDDeckLinkVideoOutputGainMinimum = &H766F676D	'BMDDeckLinkVideoOutputGainMinimum = 'vogm',
		BMDDeckLinkVideoOutputGainMaximum = &H766F6778	'BMDDeckLinkVideoOutputGainMaximum = 'vogx',
		BMDDeckLinkVideoInputGainMaximum = &H76696778	'BMDDeckLinkVideoInputGainMaximum = 'vigx',
		BMDDeckLinkVideoInputGainMinimum = &H7669676D	'BMDDeckLinkVideoInputGainMinimum = 'vigm',
		BMDDeckLinkVideoIOSupport = &H76696F73	'BMDDeckLinkVideoIOSupport = 'vios',
		BMDDeckLinkHasAnalogVideoOutputGain = &H61766F67	'BMDDeckLinkHasAnalogVideoOutputGain = 'avog',
		BMDDeckLinkCanOnlyAdjustOverallVideoOutputGain = &H6F766F67	'BMDDeckLinkCanOnlyAdjustOverallVideoOutputGain = 'ovog',
		BMDDeckLinkMaximumAudioChannels = &H6D616368	'BMDDeckLinkMaximumAudioChannels = 'mach',
		BMDDeckLinkHasBypass = &H62797073	'BMDDeckLinkHasBypass = 'byps',
		BMDDeckLinkHasVideoInputAntiAliasingFilter = &H6161666C	'BMDDeckLinkHasVideoInputAntiAliasingFilter = 'aafl'

	End Enum

	''' <summary>
	''' Single key used to ask for API information.
	''' </summary>
	Public Enum _BMDDeckLinkAPIInformationID
		BMDDeckLinkAPIVersion = &H76657273	'vers
	End Enum



#Region "Interface Files"

	''' <summary>
	''' Because this interface is ComImport and IUnknown-based, the order of its members fixes their
	''' vtable slots; inserting, removing or reordering a line would make calls land on the wrong
	''' native method. Members declared as Sub without PreserveSig have their failing HRESULT turned
	''' into a COMException by the runtime.
	''' </summary>
	<ComImport, Guid("CC5C8A6E-3F2F-4B3A-87EA-FD78AF300564"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
	Public Interface IDeckLinkOutput
		''' <summary>
		''' Both result and resultDisplayMode are written by the callee and come back through ByRef
		''' Out parameters.
		''' </summary>
		Sub DoesSupportVideoMode(<[In]> ByVal displayMode As _BMDDisplayMode, <[In]> ByVal pixelFormat As _BMDPixelFormat, <[In]> ByVal flags As _BMDVideoOutputFlags, <Out()> ByRef result As _BMDDisplayModeSupport, <Out(), MarshalAs(UnmanagedType.Interface)> ByRef resultDisplayMode As IDeckLinkDisplayMode)
		Sub GetDisplayModeIterator(<Out(), MarshalAs(UnmanagedType.Interface)> ByRef iterator As IDeckLinkDisplayModeIterator)
		Sub SetScreenPreviewCallback(<[In](), MarshalAs(UnmanagedType.Interface)> ByVal previewCallback As IDeckLinkScreenPreviewCallback)
		Sub EnableVideoOutput(<[In]> ByVal displayMode As _BMDDisplayMode, <[In]> ByVal flags As _BMDVideoOutputFlags)
		Sub DisableVideoOutput()
		Sub SetVideoOutputFrameMemoryAllocator(<[In](), MarshalAs(UnmanagedType.Interface)> ByVal theAllocator As IDeckLinkMemoryAllocator)
		''' <summary>
		''' rowBytes is the stride in bytes of one line; for a 1920-wide format at 4 bytes per pixel
		''' it is 7680, and the frame buffer then spans 7680 × height bytes.
		''' </summary>
		Sub CreateVideoFrame(<[In]> ByVal width As Integer, <[In]> ByVal height As Integer, <[In]> ByVal rowBytes As Integer, <[In]> ByVal pixelFormat As _BMDPixelFormat, <[In]> ByVal flags As _BMDFrameFlags, <Out(), MarshalAs(UnmanagedType.Interface)> ByRef outFrame As IDeckLinkMutableVideoFrame)
		Sub CreateAncillaryData(<[In]> ByVal pixelFormat As _BMDPixelFormat, <Out(), MarshalAs(UnmanagedType.Interface)> ByRef outBuffer As IDeckLinkVideoFrameAncillary)
		Sub DisplayVideoFrameSync(<[In](), MarshalAs(UnmanagedType.Interface)> ByVal theFrame As IDeckLinkVideoFrame)
		''' <summary>
		''' displayTime and displayDuration are counted in units of timeScale. With timeScale 25000
		''' and duration 1000 each frame lasts 1/25 s, so frame n is scheduled at n × 1000.
		''' </summary>
		Sub ScheduleVideoFrame(<[In](), MarshalAs(UnmanagedType.Interface)> ByVal theFrame As IDeckLinkVideoFrame, <[In]> ByVal displayTime As Int64, <[In]> ByVal displayDuration As Int64, <[In]> ByVal timeScale As Int64)
		Sub SetScheduledFrameCompletionCallback(<[In](), MarshalAs(UnmanagedType.Interface)> ByVal theCallback As IDeckLinkVideoOutputCallback)
		Sub GetBufferedVideoFrameCount(<Out()> ByRef bufferedFrameCount As UInteger)
		Sub EnableAudioOutput(<[In]> ByVal sampleRate As _BMDAudioSampleRate, <[In]> ByVal sampleType As _BMDAudioSampleType, <[In]> ByVal channelCount As UInteger, <[In]> ByVal streamType As _BMDAudioOutputStreamType)
		Sub DisableAudioOutput()
		''' <summary>
		''' buffer is a raw unmanaged pointer, so the memory behind it must stay valid and not move
		''' during the call. sampleFramesWritten reports how many frames were taken.
		''' </summary>
		Sub WriteAudioSamplesSync(<[In]> ByVal buffer As IntPtr, <[In]> ByVal sampleFrameCount As UInteger, <Out()> ByRef sampleFramesWritten As UInteger)
		Sub BeginAudioPreroll()
		Sub EndAudioPreroll()
		''' <summary>
		''' Uses the same time units as ScheduleVideoFrame. With 2 channels of 16-bit samples, one
		''' sample frame is 4 bytes, so 1920 frames need 7680 bytes at buffer.
		''' </summary>
		Sub ScheduleAudioSamples(<[In]> ByVal buffer As IntPtr, <[In]> ByVal sampleFrameCount As UInteger, <[In]> ByVal streamTime As Int64, <[In]> ByVal timeScale As Int64, <Out()> ByRef sampleFramesWritten As UInteger)
		Sub GetBufferedAudioSampleFrameCount(<Out()> ByRef bufferedSampleFrameCount As UInteger)
		Sub FlushBufferedAudioSamples()
		Sub SetAudioCallback(<[In](), MarshalAs(UnmanagedType.Interface)> ByVal theCallback As IDeckLinkAudioOutputCallback)
		''' <summary>
		''' playbackStartTime is expressed in timeScale units, and playbackSpeed is a Double scale
		''' factor.
		''' </summary>
		Sub StartScheduledPlayback(<[In]> ByVal playbackStartTime As Int64, <[In]> ByVal timeScale As Int64, <[In]> ByVal playbackSpeed As Double)
		''' <summary>
		''' The Out argument sits between the two In arguments here; this order follows the native
		''' signature and must be kept.
		''' </summary>
		Sub StopScheduledPlayback(<[In]> ByVal stopPlaybackAtTime As Int64, <Out()> ByRef actualStopTime As Int64, <[In]> ByVal timeScale As Int64)
		''' <summary>
		''' active is a 4-byte integer matching a native BOOL; any nonzero value means playback is
		''' running.
		''' </summary>
		Sub IsScheduledPlaybackRunning(<Out()> ByRef active As Integer)
		Sub GetScheduledStreamTime(<[In]> ByVal desiredTimeScale As Int64, <Out()> ByRef streamTime As Int64, <Out()> ByRef playbackSpeed As Double)
		Sub GetReferenceStatus(<Out()> ByRef referenceStatus As _BMDReferenceStatus)
		Sub GetHardwareReferenceClock(<[In]> ByVal desiredTimeScale As Int64, <Out()> ByRef hardwareTime As Int64, <Out()> ByRef timeInFrame As Int64, <Out()> ByRef ticksPerFrame As Int64)
		Sub GetFrameCompletionReferenceTimestamp(<[In](), MarshalAs(UnmanagedType.Interface)> ByVal theFrame As IDeckLinkVideoFrame, <[In]> ByVal desiredTimeScale As Int64, <Out()> ByRef frameCompletionTimestamp As Int64)
	End Interface

	''' <summary>
	''' Managed code implements this interface and registers it through
	''' IDeckLinkOutput.SetScreenPreviewCallback, after which the native side calls DrawFrame with
	''' frames to preview.
	''' </summary>
	<ComImport, Guid("B1D3F49A-85FE-4C5D-95C8-0B5D5DCCD438"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
	Public Interface IDeckLinkScreenPreviewCallback
		Sub DrawFrame(<[In](), MarshalAs(UnmanagedType.Interface)> ByVal theFrame As IDeckLinkVideoFrame)
	End Interface

	''' <summary>
	''' GetBCD and GetFlags use PreserveSig, so they return their value directly and no HRESULT is
	''' checked for them; the Sub members instead raise an exception on failure.
	''' </summary>
	<ComImport, Guid("BC6CFBD3-8317-4325-AC1C-1216391E9340"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
	Public Interface IDeckLinkTimecode
		<PreserveSig()> Function GetBCD() As UInteger
		Sub GetComponents(<Out()> ByRef hours As Byte, <Out()> ByRef minutes As Byte, <Out()> ByRef seconds As Byte, <Out()> ByRef frames As Byte)
		''' <summary>
		''' The native BSTR is marshalled into a managed String.
		''' </summary>
		Sub GetString(<Out(), MarshalAs(UnmanagedType.BStr)> ByRef timecode As String)
		<PreserveSig()> Function GetFlags() As _BMDTimecodeFlags
		Sub GetTimecodeUserBits(<Out()> ByRef userBits As UInteger)
	End Interface


	<ComImport, Guid("3BBCB8A2-DA2C-42D9-B5D8-88083644E99A"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
	Public Interface IDeckLinkVideoConversion
		Sub ConvertFrame(<[In](), MarshalAs(UnmanagedType.Interface)> ByVal srcFrame As IDeckLinkVideoFrame, <[In](), MarshalAs(UnmanagedType.Interface)> ByVal dstFrame As IDeckLinkVideoFrame)
	End Interface

	''' <summary>
	''' Base frame interface. The PreserveSig getters return plain values; GetBytes yields a pointer
	''' to pixel data whose size is GetRowBytes() × GetHeight(), e.g. 7680 × 1080 bytes.
	''' </summary>
	<ComImport, Guid("3F716FE0-F023-4111-BE5D-EF4414C05B17"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
	Public Interface IDeckLinkVideoFrame
		<PreserveSig()> Function GetWidth() As Integer
		<PreserveSig()> Function GetHeight() As Integer
		<PreserveSig()> Function GetRowBytes() As Integer
		<PreserveSig()> Function GetPixelFormat() As _BMDPixelFormat
		<PreserveSig()> Function GetFlags() As _BMDFrameFlags
		Sub GetBytes(<Out()> ByRef buffer As IntPtr)
		Sub GetTimecode(<[In]> ByVal format As _BMDTimecodeFormat, <Out(), MarshalAs(UnmanagedType.Interface)> ByRef timecode As IDeckLinkTimecode)
		Sub GetAncillaryData(<Out(), MarshalAs(UnmanagedType.Interface)> ByRef ancillary As IDeckLinkVideoFrameAncillary)
	End Interface

	''' <summary>
	''' Gives access to the right-eye frame of a stereo frame through the same IDeckLinkVideoFrame
	''' interface.
	''' </summary>
	<ComImport, Guid("DA0F7E4A-EDC7-48A8-9CDD-2DB51C729CD7"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
	Public Interface IDeckLinkVideoFrame3DExtensions
		<PreserveSig()> Function Get3DPackingFormat() As _BMDVideo3DPackingFormat
		Sub GetFrameForRightEye(<Out(), MarshalAs(UnmanagedType.Interface)> ByRef rightEyeFrame As IDeckLinkVideoFrame)
	End Interface

	<ComImport, Guid("732E723C-D1A4-4E29-9E8E-4A88797A0004"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
	Public Interface IDeckLinkVideoFrameAncillary
		''' <summary>
		''' buffer receives a raw pointer to the data of the given vertical blanking line.
		''' </summary>
		Sub GetBufferForVerticalBlankingLine(<[In]> ByVal lineNumber As UInteger, <Out()> ByRef buffer As IntPtr)
		<PreserveSig()> Function GetPixelFormat() As _BMDPixelFormat
		<PreserveSig()> Function GetDisplayMode() As _BMDDisplayMode
	End Interface

	''' <summary>
	''' COM interop does not carry base-interface slots into a derived interface, so the inherited
	''' members are declared again first, in base order, with Overloads. This places GetStreamTime
	''' and GetHardwareReferenceTimestamp in the vtable slots that follow them; deleting the
	''' repeated members would shift those two onto the wrong native methods.
	''' </summary>
	<ComImport, Guid("05CFE374-537C-4094-9A57-680525118F44"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
	Public Interface IDeckLinkVideoInputFrame
		Inherits IDeckLinkVideoFrame

		<PreserveSig()> Overloads Function GetWidth() As Integer
		<PreserveSig()> Overloads Function GetHeight() As Integer
		<PreserveSig()> Overloads Function GetRowBytes() As Integer
		<PreserveSig()> Overloads Function GetPixelFormat() As _BMDPixelFormat
		<PreserveSig()> Overloads Function GetFlags() As _BMDFrameFlags
		Overloads Sub GetBytes(<Out()> ByRef buffer As IntPtr)
		Overloads Sub GetTimecode(<[In]> ByVal format As _BMDTimecodeFormat, <Out(), MarshalAs(UnmanagedType.Interface)> ByRef timecode As IDeckLinkTimecode)
		Overloads Sub GetAncillaryData(<Out(), MarshalAs(UnmanagedType.Interface)> ByRef ancillary As IDeckLinkVideoFrameAncillary)
		''' <summary>
		''' frameTime and frameDuration come back in units of the supplied timeScale; note that
		''' timeScale is the last argument here but the first in GetHardwareReferenceTimestamp.
		''' </summary>
		Sub GetStreamTime(<Out()> ByRef frameTime As Int64, <Out()> ByRef frameDuration As Int64, <[In]> ByVal timeScale As Int64)
		Sub GetHardwareReferenceTimestamp(<[In]> ByVal timeScale As Int64, <Out()> ByRef frameTime As Int64, <Out()> ByRef frameDuration As Int64)
	End Interface


	''' <summary>
	''' Implemented by managed code and passed to
	''' IDeckLinkOutput.SetScheduledFrameCompletionCallback. The native side then calls
	''' ScheduledFrameCompleted for a finished frame, with a result code, and
	''' ScheduledPlaybackHasStopped when scheduled playback ends.
	''' </summary>
	<ComImport, InterfaceType(ComInterfaceType.InterfaceIsIUnknown), Guid("20AA5225-1958-47CB-820B-80A8D521A6EE")>
	Public Interface IDeckLinkVideoOutputCallback
		Sub ScheduledFrameCompleted(<[In](), MarshalAs(UnmanagedType.Interface)> ByVal completedFrame As IDeckLinkVideoFrame, <[In]> ByVal result As _BMDOutputFrameCompletionResult)
		Sub ScheduledPlaybackHasStopped()
	End Interface
#End Region



End Namespace
