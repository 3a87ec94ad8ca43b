Imports AVSDK
Imports DecklinkPlugin.DeckLinkAPI

Partial Public Class DecklinkStream

    ''' <summary>
    ''' The inverse of _GetDisplayMode: the size, frame rate and field format of a display mode, in
    ''' colour space cs. Interlaced modes count frames, so 1080i50 is interlaced 25. An unknown mode
    ''' gives an empty size.
    ''' </summary>
    Private Function _GetAVFormat(ByVal mode As _BMDDisplayMode, ByVal cs As AVColorSpace) As AVVideoFormat
        ' Each case sets width, height, rate and scan explicitly rather than deriving them from
        ' the enum value, so supporting another mode means adding a case here. A mode with no case
        ' skips every Return and reaches the fallback after End Select.
        Select Case mode
            Case _BMDDisplayMode.bmdModeNTSC
                ' Fractional rates carry the F suffix because a bare 29.97 is a Double literal,
                ' and the F makes it a Single to match the rate parameter. Whole numbers such as
                ' 25 widen to Single without it.
                Return _MakeAVFormat(720, 480, 29.97F, AVFieldFormat.Interlaced, cs)
            Case _BMDDisplayMode.bmdModeNTSC2398
                ' NTSC2398 keeps the 720x480 interlaced geometry but reports 23.98 frames a
                ' second, so it differs from plain NTSC only in rate.
                Return _MakeAVFormat(720, 480, 23.98F, AVFieldFormat.Interlaced, cs)
            Case _BMDDisplayMode.bmdModeNTSCp
                ' NTSCp is the only 720x480 mode marked progressive, and its rate of 59.94 is
                ' double the 29.97 of interlaced NTSC.
                Return _MakeAVFormat(720, 480, 59.94F, AVFieldFormat.Progressive, cs)
            Case _BMDDisplayMode.bmdModePAL
                ' PAL is 720x576 interlaced at 25 frames; PALp below keeps the same size at 50
                ' progressive.
                Return _MakeAVFormat(720, 576, 25, AVFieldFormat.Interlaced, cs)
            Case _BMDDisplayMode.bmdModePALp
                Return _MakeAVFormat(720, 576, 50, AVFieldFormat.Progressive, cs)
            Case _BMDDisplayMode.bmdModeHD720p50
                ' All 720p modes are progressive at 1280x720. 59.94 and 60 are separate modes with
                ' distinct rates.
                Return _MakeAVFormat(1280, 720, 50, AVFieldFormat.Progressive, cs)
            Case _BMDDisplayMode.bmdModeHD720p5994
                Return _MakeAVFormat(1280, 720, 59.94F, AVFieldFormat.Progressive, cs)
            Case _BMDDisplayMode.bmdModeHD720p60
                Return _MakeAVFormat(1280, 720, 60, AVFieldFormat.Progressive, cs)
            Case _BMDDisplayMode.bmdModeHD1080p2398
                Return _MakeAVFormat(1920, 1080, 23.98F, AVFieldFormat.Progressive, cs)
            Case _BMDDisplayMode.bmdModeHD1080p24
                Return _MakeAVFormat(1920, 1080, 24, AVFieldFormat.Progressive, cs)
            Case _BMDDisplayMode.bmdModeHD1080p25
                Return _MakeAVFormat(1920, 1080, 25, AVFieldFormat.Progressive, cs)
            Case _BMDDisplayMode.bmdModeHD1080p2997
                Return _MakeAVFormat(1920, 1080, 29.97F, AVFieldFormat.Progressive, cs)
            Case _BMDDisplayMode.bmdModeHD1080p30
                Return _MakeAVFormat(1920, 1080, 30, AVFieldFormat.Progressive, cs)
            Case _BMDDisplayMode.bmdModeHD1080i50
                ' 1080i50, 1080i5994 and 1080i6000 share their rates with 1080p25, 1080p2997 and
                ' 1080p30, so only the field format tells these pairs apart.
                Return _MakeAVFormat(1920, 1080, 25, AVFieldFormat.Interlaced, cs)
            Case _BMDDisplayMode.bmdModeHD1080i5994
                Return _MakeAVFormat(1920, 1080, 29.97F, AVFieldFormat.Interlaced, cs)
            Case _BMDDisplayMode.bmdModeHD1080i6000
                Return _MakeAVFormat(1920, 1080, 30, AVFieldFormat.Interlaced, cs)
            Case _BMDDisplayMode.bmdModeHD1080p50
                Return _MakeAVFormat(1920, 1080, 50, AVFieldFormat.Progressive, cs)
            Case _BMDDisplayMode.bmdModeHD1080p5994
                Return _MakeAVFormat(1920, 1080, 59.94F, AVFieldFormat.Progressive, cs)
            Case _BMDDisplayMode.bmdModeHD1080p6000
                Return _MakeAVFormat(1920, 1080, 60, AVFieldFormat.Progressive, cs)
            Case _BMDDisplayMode.bmdModeHD1080p100
                ' The high frame rate 1080 modes go up to 120, with 119.88 as the fractional
                ' variant of 120.
                Return _MakeAVFormat(1920, 1080, 100, AVFieldFormat.Progressive, cs)
            Case _BMDDisplayMode.bmdModeHD1080p11988
                Return _MakeAVFormat(1920, 1080, 119.88F, AVFieldFormat.Progressive, cs)
            Case _BMDDisplayMode.bmdModeHD1080p120
                Return _MakeAVFormat(1920, 1080, 120, AVFieldFormat.Progressive, cs)
            Case _BMDDisplayMode.bmdMode4K2160p2398
                ' UHD modes use 3840x2160 and, like the 1080 list, run from 23.98 to 120, all
                ' progressive.
                Return _MakeAVFormat(3840, 2160, 23.98F, AVFieldFormat.Progressive, cs)
            Case _BMDDisplayMode.bmdMode4K2160p24
                Return _MakeAVFormat(3840, 2160, 24, AVFieldFormat.Progressive, cs)
            Case _BMDDisplayMode.bmdMode4K2160p25
                Return _MakeAVFormat(3840, 2160, 25, AVFieldFormat.Progressive, cs)
            Case _BMDDisplayMode.bmdMode4K2160p2997
                Return _MakeAVFormat(3840, 2160, 29.97F, AVFieldFormat.Progressive, cs)
            Case _BMDDisplayMode.bmdMode4K2160p30
                Return _MakeAVFormat(3840, 2160, 30, AVFieldFormat.Progressive, cs)
            Case _BMDDisplayMode.bmdMode4K2160p50
                Return _MakeAVFormat(3840, 2160, 50, AVFieldFormat.Progressive, cs)
            Case _BMDDisplayMode.bmdMode4K2160p5994
                Return _MakeAVFormat(3840, 2160, 59.94F, AVFieldFormat.Progressive, cs)
            Case _BMDDisplayMode.bmdMode4K2160p60
                Return _MakeAVFormat(3840, 2160, 60, AVFieldFormat.Progressive, cs)
            Case _BMDDisplayMode.bmdMode4K2160p100
                Return _MakeAVFormat(3840, 2160, 100, AVFieldFormat.Progressive, cs)
            Case _BMDDisplayMode.bmdMode4K2160p11988
                Return _MakeAVFormat(3840, 2160, 119.88F, AVFieldFormat.Progressive, cs)
            Case _BMDDisplayMode.bmdMode4K2160p120
                Return _MakeAVFormat(3840, 2160, 120, AVFieldFormat.Progressive, cs)
            Case _BMDDisplayMode.bmdMode4kDCI2398
                ' DCI modes are 4096 wide. Only these six DCI rates have cases, so any other DCI
                ' mode falls through to the empty-size fallback.
                Return _MakeAVFormat(4096, 2160, 23.98F, AVFieldFormat.Progressive, cs)
            Case _BMDDisplayMode.bmdMode4kDCI24
                Return _MakeAVFormat(4096, 2160, 24, AVFieldFormat.Progressive, cs)
            Case _BMDDisplayMode.bmdMode4kDCI25
                Return _MakeAVFormat(4096, 2160, 25, AVFieldFormat.Progressive, cs)
            Case _BMDDisplayMode.bmdMode4kDCI100
                Return _MakeAVFormat(4096, 2160, 100, AVFieldFormat.Progressive, cs)
            Case _BMDDisplayMode.bmdMode4kDCI11988
                Return _MakeAVFormat(4096, 2160, 119.88F, AVFieldFormat.Progressive, cs)
            Case _BMDDisplayMode.bmdMode4kDCI120
                Return _MakeAVFormat(4096, 2160, 120, AVFieldFormat.Progressive, cs)
            Case _BMDDisplayMode.bmdMode8K4320p2398
                ' 8K modes are 7680x4320 and have cases only up to 60.
                Return _MakeAVFormat(7680, 4320, 23.98F, AVFieldFormat.Progressive, cs)
            Case _BMDDisplayMode.bmdMode8K4320p24
                Return _MakeAVFormat(7680, 4320, 24, AVFieldFormat.Progressive, cs)
            Case _BMDDisplayMode.bmdMode8K4320p25
                Return _MakeAVFormat(7680, 4320, 25, AVFieldFormat.Progressive, cs)
            Case _BMDDisplayMode.bmdMode8K4320p2997
                Return _MakeAVFormat(7680, 4320, 29.97F, AVFieldFormat.Progressive, cs)
            Case _BMDDisplayMode.bmdMode8K4320p30
                Return _MakeAVFormat(7680, 4320, 30, AVFieldFormat.Progressive, cs)
            Case _BMDDisplayMode.bmdMode8K4320p50
                Return _MakeAVFormat(7680, 4320, 50, AVFieldFormat.Progressive, cs)
            Case _BMDDisplayMode.bmdMode8K4320p5994
                Return _MakeAVFormat(7680, 4320, 59.94F, AVFieldFormat.Progressive, cs)
            Case _BMDDisplayMode.bmdMode8K4320p60
                Return _MakeAVFormat(7680, 4320, 60, AVFieldFormat.Progressive, cs)
            Case _BMDDisplayMode.bmdMode1440x900p50
                ' The remaining sizes, from 1440x900 to 2560x1600, come only as 50 and 60
                ' progressive pairs. For example, 1440x900 in YUV gets a stride of 1440 * 2 = 2880
                ' bytes.
                Return _MakeAVFormat(1440, 900, 50, AVFieldFormat.Progressive, cs)
            Case _BMDDisplayMode.bmdMode1440x900p60
                Return _MakeAVFormat(1440, 900, 60, AVFieldFormat.Progressive, cs)
            Case _BMDDisplayMode.bmdMode1440x1080p50
                Return _MakeAVFormat(1440, 1080, 50, AVFieldFormat.Progressive, cs)
            Case _BMDDisplayMode.bmdMode1440x1080p60
                Return _MakeAVFormat(1440, 1080, 60, AVFieldFormat.Progressive, cs)
            Case _BMDDisplayMode.bmdMode1600x1200p50
                Return _MakeAVFormat(1600, 1200, 50, AVFieldFormat.Progressive, cs)
            Case _BMDDisplayMode.bmdMode1600x1200p60
                Return _MakeAVFormat(1600, 1200, 60, AVFieldFormat.Progressive, cs)
            Case _BMDDisplayMode.bmdMode1920x1200p50
                ' 1920x1200 has the same width as the 1080 modes, so its stride matches
                ' thecourtesy of _MakeAVFormat while only the height differs.
                Return _MakeAVFormat(1920, 1200, 50, AVFieldFormat.Progressive, cs)
            Case _BMDDisplayMode.bmdMode1920x1200p60
                Return _MakeAVFormat(1920, 1200, 60, AVFieldFormat.Progressive, cs)
            Case _BMDDisplayMode.bmdMode1920x1440p50
                Return _MakeAVFormat(1920, 1440, 50, AVFieldFormat.Progressive, cs)
            Case _BMDDisplayMode.bmdMode1920x1440p60
                Return _MakeAVFormat(1920, 1440, 60, AVFieldFormat.Progressive, cs)
            Case _BMDDisplayMode.bmdMode2560x1440p50
                Return _MakeAVFormat(2560, 1440, 50, AVFieldFormat.Progressive, cs)
            Case _BMDDisplayMode.bmdMode2560x1440p60
                Return _MakeAVFormat(2560, 1440, 60, AVFieldFormat.Progressive, cs)
            Case _BMDDisplayMode.bmdMode2560x1600p50
                Return _MakeAVFormat(2560, 1600, 50, AVFieldFormat.Progressive, cs)
            Case _BMDDisplayMode.bmdMode2560x1600p60
                Return _MakeAVFormat(2560, 1600, 60, AVFieldFormat.Progressive, cs)
        End Select
        ' This path assigns only ColorSpace. FrameRate, FieldFormat and Stride keep
        ' AVVideoFormat's own defaults, so a caller should check the size before relying on them.
        Return New AVVideoFormat With {.ColorSpace = cs}
    End Function

    ''' <summary>
    ''' Rows are 2 bytes a pixel for YUV and 4 for RGB (BGRA).
    ''' </summary>
    Private Shared Function _MakeAVFormat(ByVal width As Integer, ByVal height As Integer, ByVal rate As Single, ByVal field As AVFieldFormat, ByVal cs As AVColorSpace) As AVVideoFormat
        ' Stride is width times bytes per pixel, with no row padding: 1920 wide gives 7680 bytes
        ' in RGB and 3840 in any other colour space. Only AVColorSpace.RGB selects 4 bytes; every
        ' other value gets 2.
        Return New AVVideoFormat With {.Dimensions = New Drawing.Size(width, height), .FrameRate = rate, .FieldFormat = field, .ColorSpace = cs, .Stride = width * If(cs = AVColorSpace.RGB, 4, 2)}
    End Function

End Class
