Namespace DeckLinkAPI

	''' <summary>
	''' These are keys, not flags. VideoInputConnection, VideoOutputConnection, Bypass and
	''' ClockTimingAdjustment share their numbers with the matching members of _BMDDeckLinkAttributeID.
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

	''' <summary>
	''' Both members are single bits and can be tested with And.
	''' </summary>
	Public Enum _BMDDetectedVideoInputFormatFlags
	    bmdDetectedVideoInputRGB444 = 2
	    bmdDetectedVideoInputYCbCr422 = 1
	End Enum

End Namespace
