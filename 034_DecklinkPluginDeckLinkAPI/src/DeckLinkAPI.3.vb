' Declares the integer constants exchanged with the native DeckLink COM API. They cover attribute
' and configuration identifiers, deck-control states, events, modes and errors, audio settings,
' and several bit-flag sets. No enum names an underlying type, so each one is Integer, and every
' value here fits in a signed 32-bit range. The native side matches these values by exact number,
' so a member must keep its number even if it is renamed. Several enums reuse a number for a
' related member; each case is noted where it occurs.
Option Explicit On



''' <summary>
''' The five values are not single bits, so combining two of them with Or gives a number that
''' matches no member.
''' </summary>
Public Enum _BMD3DPreviewFormat
    bmd3DPreviewFormatDefault = 1684366945
    bmd3DPreviewFormatLeftOnly = 1818584692
    bmd3DPreviewFormatRightOnly = 1919510376
    bmd3DPreviewFormatSideBySide = 1936286821
    bmd3DPreviewFormatTopBottom = 1953460322
End Enum

''' <summary>
''' Four members share their number with a member of _BMDDeckLinkConfigurationID. They are HasBypass
''' with ConfigBypass, SupportsClockTimingAdjustment with ConfigClockTimingAdjustment,
''' VideoInputConnections with ConfigVideoInputConnection, and VideoOutputConnections with
''' ConfigVideoOutputConnection. A number seen in logs can therefore belong to either enum.
''' </summary>
Public Enum _BMDDeckLinkAttributeID
    BMDDeckLinkCanOnlyAdjustOverallVideoOutputGain = 1870032743
    BMDDeckLinkDeviceBusyState = 1684173684
    BMDDeckLinkHasAnalogVideoOutputGain = 1635151719
    BMDDeckLinkHasBypass = 1652125811
    BMDDeckLinkHasReferenceInput = 1752328558
    BMDDeckLinkHasSerialPort = 1752395892
    BMDDeckLinkHasVideoInputAntiAliasingFilter = 1633773164
    BMDDeckLinkMaximumAudioChannels = 1835098984
    BMDDeckLinkNumberOfSubDevices = 1853055588
    BMDDeckLinkPersistentID = 1885694308
    BMDDeckLinkSerialPortDeviceName = 1936486510
    BMDDeckLinkSubDeviceIndex = 1937072745
    BMDDeckLinkSupportsClockTimingAdjustment = 1668571492
    BMDDeckLinkSupportsDesktopDisplay = 1702392932
    BMDDeckLinkSupportsExternalKeying = 1801812325
    BMDDeckLinkSupportsFullDuplex = 1717859696
    BMDDeckLinkSupportsHDKeying = 1801812328
    BMDDeckLinkSupportsInputFormatDetection = 1768842852
    BMDDeckLinkSupportsInternalKeying = 1801812329
    BMDDeckLinkVideoInputConnections = 1986618222
    BMDDeckLinkVideoInputGainMaximum = 1986619256
    BMDDeckLinkVideoInputGainMinimum = 1986619245
    BMDDeckLinkVideoIOSupport = 1986621299
    BMDDeckLinkVideoOutputConnections = 1987011438
    BMDDeckLinkVideoOutputGainMaximum = 1987012472
    BMDDeckLinkVideoOutputGainMinimum = 1987012461
End Enum

''' <summary>
''' Each value equals the bits per sample, so the byte size of one sample is the value divided by 8.
''' For example, two channels of bmdAudioSampleType16bitInteger take 2 × 16 / 8 = 4 bytes per sample
''' frame.
''' </summary>
Public Enum _BMDAudioSampleType
    bmdAudioSampleType16bitInteger = 16
    bmdAudioSampleType32bitInteger = 32
End Enum

''' <summary>
''' The single member's value is the rate in hertz, so output at 25 frames per second carries 48000
''' / 25 = 1920 samples per video frame.
''' </summary>
Public Enum _BMDAudioSampleRate
    bmdAudioSampleRate48kHz = 48000
End Enum

''' <summary>
''' Sequential values 0 to 2, not flags. Combining 1 and 2 with Or gives 3, which matches no member.
''' </summary>
Public Enum _BMDAudioOutputStreamType
    bmdAudioOutputStreamContinuous = 0
    bmdAudioOutputStreamContinuousDontResample = 1
    bmdAudioOutputStreamTimestamped = 2
End Enum

''' <summary>
''' Single-bit flags that are combined with Or and tested with And. A status of 3 has both
''' DeckConnected (1) and RemoteMode (2) set, and (status And bmdDeckControlStatusCassetteOut)
''' &lt;&gt; 0 tests bit 8.
''' </summary>
Public Enum _BMDDeckControlStatusFlags
    bmdDeckControlStatusCassetteOut = 8
    bmdDeckControlStatusDeckConnected = 1
    bmdDeckControlStatusRecordInhibited = 4
    bmdDeckControlStatusRemoteMode = 2
End Enum

''' <summary>
''' Five of its six members share their numbers with the same-named members of
''' _BMDDeckControlVTRControlState. Seeking has no counterpart there, and the jog and shuttle states
''' have none here. A cast between the two enums is therefore exact only for the five shared values.
''' </summary>
Public Enum _BMDDeckControlVTRControlState_v8_1
    bmdDeckControlNotInVTRControlMode_v8_1 = 1853252461
    bmdDeckControlVTRControlPlaying_v8_1 = 1987342960
    bmdDeckControlVTRControlRecording_v8_1 = 1987342962
    bmdDeckControlVTRControlSeeking_v8_1 = 1987342963
    bmdDeckControlVTRControlStill_v8_1 = 1987342945
    bmdDeckControlVTRControlStopped_v8_1 = 1987342959
End Enum

Public Enum _BMDDeckControlVTRControlState
    bmdDeckControlNotInVTRControlMode = 1853252461
    bmdDeckControlVTRControlJogForward = 1987340902
    bmdDeckControlVTRControlJogReverse = 1987340914
    bmdDeckControlVTRControlPlaying = 1987342960
    bmdDeckControlVTRControlRecording = 1987342962
    bmdDeckControlVTRControlShuttleForward = 1987343206
    bmdDeckControlVTRControlShuttleReverse = 1987343218
    bmdDeckControlVTRControlStill = 1987342945
    bmdDeckControlVTRControlStopped = 1987342959
End Enum

Public Enum _BMDDeckControlEvent
    bmdDeckControlAbortedEvent = 1633842277
    bmdDeckControlCaptureCompleteEvent = 1667458422
    bmdDeckControlExportCompleteEvent = 1702388581
    bmdDeckControlPrepareForCaptureEvent = 1885758309
    bmdDeckControlPrepareForExportEvent = 1885758821
End Enum

''' <summary>
''' None of the modes is zero, so an uninitialised variable of this type (0) does not equal
''' bmdDeckControlNotOpened.
''' </summary>
Public Enum _BMDDeckControlMode
    bmdDeckControlCaptureMode = 1667330157
    bmdDeckControlExportMode = 1702391917
    bmdDeckControlNotOpened = 1853124464
    bmdDeckControlVTRControlMode = 1987342947
End Enum

''' <summary>
''' Each member is one bit. InsertVideo is bit 0, and InsertAudio1 to InsertAudio12 are bits 1 to
''' 12, so InsertAudio n equals 2^n; for example, InsertAudio10 = 1024. TimeCode, Assemble, Preview
''' and UseManualExport take bits 13 to 16. Members are listed alphabetically, not by bit.
''' InsertVideo Or InsertAudio1 Or InsertAudio2 gives 1 + 2 + 4 = 7.
''' </summary>
Public Enum _BMDDeckControlExportModeOpsFlags
    bmdDeckControlExportModeInsertAssemble = 16384
    bmdDeckControlExportModeInsertAudio1 = 2
    bmdDeckControlExportModeInsertAudio10 = 1024
    bmdDeckControlExportModeInsertAudio11 = 2048
    bmdDeckControlExportModeInsertAudio12 = 4096
    bmdDeckControlExportModeInsertAudio2 = 4
    bmdDeckControlExportModeInsertAudio3 = 8
    bmdDeckControlExportModeInsertAudio4 = 16
    bmdDeckControlExportModeInsertAudio5 = 32
    bmdDeckControlExportModeInsertAudio6 = 64
    bmdDeckControlExportModeInsertAudio7 = 128
    bmdDeckControlExportModeInsertAudio8 = 256
    bmdDeckControlExportModeInsertAudio9 = 512
    bmdDeckControlExportModeInsertPreview = 32768
    bmdDeckControlExportModeInsertTimeCode = 8192
    bmdDeckControlExportModeInsertVideo = 1
    bmdDeckControlUseManualExport = 65536
End Enum

''' <summary>
''' bmdDeckControlNoError is nonzero, so a zero or default value of this type matches no member and
''' does not mean success. Compare against bmdDeckControlNoError explicitly.
''' </summary>
Public Enum _BMDDeckControlError
    bmdDeckControlBadChecksumError = 1667787635
    bmdDeckControlBufferTooSmallError = 1651798893
    bmdDeckControlCommandFailedError = 1667655026
    bmdDeckControlDeckTimeoutError = 1685349746
    bmdDeckControlDeviceAlreadyOpenedError = 1684106351
    bmdDeckControlEndOfTapeError = 1702126962
    bmdDeckControlFailedToOpenDeviceError = 1717855602
    bmdDeckControlInLocalModeError = 1819108722
    bmdDeckControlMissedInPointError = 1835623794
    bmdDeckControlModeError = 1836017010
    bmdDeckControlNoCommunicationError = 1852010349
    bmdDeckControlNoError = 1852794226
    bmdDeckControlNoTapeInDeckError = 1853121906
    bmdDeckControlNoVideoFromCardError = 1853253219
    bmdDeckControlUnknownError = 1970169202
    bmdDeckControlUserAbortError = 1969317234
End Enum

''' <summary>
''' Two independent bits, so both can be set together as 3.
''' </summary>
Public Enum _BMDAnalogVideoFlags
    bmdAnalogVideoFlagComponentBetacamLevels = 2
    bmdAnalogVideoFlagCompositeSetup75 = 1
End Enum

''' <summary>
''' Both members carry the same numbers as bmdAudioConnectionAESEBU and bmdAudioConnectionAnalog in
''' _BMDAudioConnection.
''' </summary>
Public Enum _BMDAudioOutputAnalogAESSwitch
    bmdAudioOutputSwitchAESEBU = 1634038560
    bmdAudioOutputSwitchAnalog = 1634626663
End Enum

Public Enum _BMDAudioConnection
    bmdAudioConnectionAESEBU = 1634038560
    bmdAudioConnectionAnalog = 1634626663
    bmdAudioConnectionAnalogRCA = 1634886497
    bmdAudioConnectionAnalogXLR = 1635282034
    bmdAudioConnectionEmbedded = 1701667428
End Enum

''' <summary>
''' Channel-numbered groups run consecutively. The analog input scale IDs are 1634300721 to
''' 1634300724, the analog output scale IDs are 1634693937 to 1634693940, and the VANC mappings are
''' 1987275825 to 1987275827. So channel n's ID is the first ID of its group plus n − 1.
''' </summary>
Public Enum _BMDDeckLinkConfigurationID
    bmdDeckLinkConfig32PulldownSequenceInitialTimecodeFrame = 1885628774
    bmdDeckLinkConfig3GBpsVideoOutput = 862413427
    bmdDeckLinkConfig444SDIVideoOutput = 875836527
    bmdDeckLinkConfigAnalogAudioConsumerLevels = 1633772396
    bmdDeckLinkConfigAnalogAudioInputScaleChannel1 = 1634300721
    bmdDeckLinkConfigAnalogAudioInputScaleChannel2 = 1634300722
    bmdDeckLinkConfigAnalogAudioInputScaleChannel3 = 1634300723
    bmdDeckLinkConfigAnalogAudioInputScaleChannel4 = 1634300724
    bmdDeckLinkConfigAnalogAudioOutputScaleChannel1 = 1634693937
    bmdDeckLinkConfigAnalogAudioOutputScaleChannel2 = 1634693938
    bmdDeckLinkConfigAnalogAudioOutputScaleChannel3 = 1634693939
    bmdDeckLinkConfigAnalogAudioOutputScaleChannel4 = 1634693940
    bmdDeckLinkConfigAnalogVideoInputFlags = 1635150182
    bmdDeckLinkConfigAnalogVideoOutputFlags = 1635151718
    bmdDeckLinkConfigAudioInputConnection = 1634296686
    bmdDeckLinkConfigAudioOutputAESAnalogSwitch = 1634689377
    bmdDeckLinkConfigBlackVideoOutputDuringCapture = 1651928931
    bmdDeckLinkConfigBypass = 1652125811
    bmdDeckLinkConfigClockTimingAdjustment = 1668571492
    bmdDeckLinkConfigDefaultVideoOutputMode = 1685483373
    bmdDeckLinkConfigDefaultVideoOutputModeFlags = 1685483366
    bmdDeckLinkConfigDigitalAudioInputScale = 1684105587
    bmdDeckLinkConfigDigitalAudioOutputScale = 1684107123
    bmdDeckLinkConfigFieldFlickerRemoval = 1717855858
    bmdDeckLinkConfigHD1080p24ToHD1080i5994Conversion = 1953445177
    bmdDeckLinkConfigHDMI3DPackingFormat = 862220390
    bmdDeckLinkConfigLowLatencyVideoOutput = 1819047535
    bmdDeckLinkConfigReferenceInputTimingOffset = 1735159668
    bmdDeckLinkConfigSwapSerialRxTx = 1936945780
    bmdDeckLinkConfigUse1080pNotPsF = 1718645359
    bmdDeckLinkConfigUseDedicatedLTCInput = 1684829283
    bmdDeckLinkConfigVANCSourceLine1Mapping = 1987275825
    bmdDeckLinkConfigVANCSourceLine2Mapping = 1987275826
    bmdDeckLinkConfigVANCSourceLine3Mapping = 1987275827
    bmdDeckLinkConfigVideoInputComponentChromaBlueGain = 1768121186
    bmdDeckLinkConfigVideoInputComponentChromaRedGain = 1768121202
    bmdDeckLinkConfigVideoInputComponentLumaGain = 1768123495
    bmdDeckLinkConfigVideoInputCompositeChromaGain = 1768514407
    bmdDeckLinkConfigVideoInputCompositeLumaGain = 1768516711
    bmdDeckLinkConfigVideoInputConnection = 1986618222
    bmdDeckLinkConfigVideoInputConversionMode = 1986618221
    bmdDeckLinkConfigVideoInputScanning = 1986622307
    bmdDeckLinkConfigVideoInputSVideoChromaGain = 1769169767
    bmdDeckLinkConfigVideoInputSVideoLumaGain = 1769172071
    bmdDeckLinkConfigVideoOutputComponentChromaBlueGain = 1868784482
    bmdDeckLinkConfigVideoOutputComponentChromaRedGain = 1868784498
    bmdDeckLinkConfigVideoOutputComponentLumaGain = 1868786791
    bmdDeckLinkConfigVideoOutputCompositeChromaGain = 1869177703
    bmdDeckLinkConfigVideoOutputCompositeLumaGain = 1869180007
    bmdDeckLinkConfigVideoOutputConnection = 1987011438
    bmdDeckLinkConfigVideoOutputConversionMode = 1987011437
    bmdDeckLinkConfigVideoOutputIdleOperation = 1987012975
    bmdDeckLinkConfigVideoOutputSVideoChromaGain = 1869833063
    bmdDeckLinkConfigVideoOutputSVideoLumaGain = 1869835367
End Enum

Public Enum _BMDDeckLinkAPIInformationID
    BMDDeckLinkAPIVersion = 1986359923
End Enum

''' <summary>
''' Two single-bit flags, tested with And rather than compared with =.
''' </summary>
Public Enum _BMDDetectedVideoInputFormatFlags
    bmdDetectedVideoInputRGB444 = 2
    bmdDetectedVideoInputYCbCr422 = 1
End Enum
