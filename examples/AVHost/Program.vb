Imports System.Reflection
Imports AVSDK

''' <summary>
''' Does the host's part for a capture plug-in: loads the assembly named on the command line,
''' creates its AVDevices, lists devices and channels, and captures frames from input channel 0.
''' Usage: AVHost plugin.dll [frames]
''' </summary>
Module Program

    ''' <summary>
    ''' Returns 2 for bad usage, 1 when any exception reaches the Catch, and 0 otherwise, including
    ''' when the plug-in reports no devices.
    ''' </summary>
    Function Main(args As String()) As Integer
        If args.Length < 1 Then
            Console.WriteLine("Usage: AVHost <plug-in assembly> [frames]")
            Return 2
        End If
        ' frames defaults to 50 when no count is given; for example, "AVHost p.dll 10" receives 10
        ' times.
        Dim frames As Integer = If(args.Length > 1, CInt(args(1)), 50)
        Try
            ' GetFullPath resolves a relative argument against the current directory before
            ' LoadFrom.
            Dim asm As Assembly = Assembly.LoadFrom(IO.Path.GetFullPath(args(0)))
            ' Takes the first exported concrete subclass of AVDevices; First throws
            ' InvalidOperationException when there is none, and the Catch reports it.
            Dim t As Type = asm.GetExportedTypes().First(Function(x) GetType(AVDevices).IsAssignableFrom(x) AndAlso Not x.IsAbstract)
            Using devices As AVDevices = DirectCast(Activator.CreateInstance(t), AVDevices)
                Dim count As Integer = devices.GetDeviceCount()
                Console.WriteLine(t.FullName & ": " & count & " device(s)")
                For i As Integer = 0 To count - 1
                    Dim dev As AVDevice = devices.GetDevice(i)
                    Console.WriteLine("  " & dev.Name & ": " & dev.GetChannelCount(AVChannelType.Input) & " input(s), " & dev.GetChannelCount(AVChannelType.Output) & " output(s)")
                Next
                ' With no devices there is nothing to capture; Return inside Using still disposes
                ' devices.
                If count = 0 Then Return 0
                ' Captures only from device 0, fetching it again rather than keeping a reference
                ' from the listing loop.
                Capture(devices.GetDevice(0), frames)
            End Using
            Return 0
        Catch ex As Exception
            ' Reports what stops the plug-in here, such as a Windows-only library it loads.
            Do While ex IsNot Nothing
                ' Walks the InnerException chain, so an exception wrapped by reflection, such as
                ' one from the plug-in's constructor inside CreateInstance, also shows its cause.
                Console.WriteLine(ex.GetType().Name & ": " & ex.Message)
                ex = ex.InnerException
            Loop
            Return 1
        End Try
    End Function

    ''' <summary>
    ''' Configures connector and format on input channel 0 before creating the stream, then calls
    ''' Receive once per requested frame.
    ''' </summary>
    Private Sub Capture(dev As AVDevice, frames As Integer)
        Using channel As AVChannel = dev.GetChannel(0, AVChannelType.Input)
            Dim connectors As AVVideoConnector() = channel.GetSupportedVideoConnectors()
            Console.WriteLine(channel.Name & ": video connectors " & String.Join(", ", connectors) & "; audio connectors " & String.Join(", ", channel.GetSupportedAudioConnectors()))
            ' Picks the first supported connector; an empty list leaves the plug-in's own choice.
            If connectors.Length > 0 Then channel.SetVideoConnector(connectors(0))
            ' 1080p25 UYVY: Stride 3840 is 1920 pixels times 2 bytes, per AVVideoFormat's rule for
            ' YUV.
            channel.SetVideoFormat(New AVVideoFormat With {.Dimensions = New Size(1920, 1080), .FrameRate = 25, .FieldFormat = AVFieldFormat.Progressive, .ColorSpace = AVColorSpace.YUV, .Stride = 3840})
            Dim audioFormat As AVAudioFormat = channel.GetAudioFormat()
            Console.WriteLine("Audio: " & audioFormat.Channels & " channels, " & audioFormat.BitRate & " bit, " & audioFormat.SampleRate & " Hz")
            Using stream As AVStream = channel.CreateStream()
                stream.StartStream()
                For i As Integer = 1 To frames
                    ' The explicit Nothing resets both on every pass: Receive leaves them as
                    ' passed when no frame is ready, and a VB Dim in a loop without an initializer
                    ' would keep the previous pass's buffer.
                    Dim video As AVBuffer = Nothing
                    Dim audio As AVBuffer = Nothing
                    stream.Receive(video, audio)
                    If video IsNot Nothing Then
                        Dim fmt As AVVideoFormat = video.VideoFormat
                        ' The plug-in owns and reuses this buffer, so everything is read from it
                        ' here, before the next Receive.
                        Console.Write("Frame " & i & ": " & fmt.Dimensions.Width & "x" & fmt.Dimensions.Height & " stride " & fmt.Stride & ", " & video.ValidMemorySize & " bytes, time " & video.Timestamp)
                        If audio IsNot Nothing Then Console.Write("; audio " & audio.Samples & " samples, time " & audio.Timestamp)
                        Console.WriteLine()
                    Else
                        Console.WriteLine("Frame " & i & ": none")
                    End If
                    ' changed stays a default AVVideoFormat unless HasFormatChanged fills it, and
                    ' it is read only when that call returns True.
                    Dim changed As AVVideoFormat
                    ' AndAlso skips HasFormatChanged on channels that do not offer change
                    ' detection.
                    If channel.ChangeDetection AndAlso channel.HasFormatChanged(changed) Then
                        Console.WriteLine("Format changed: " & changed.Dimensions.Width & "x" & changed.Dimensions.Height & " " & changed.FrameRate & " " & changed.FieldFormat.ToString())
                    End If
                Next
                ' Reached only when the loop ends normally; on an exception, Using still disposes
                ' the stream and channel.
                stream.StopStream()
            End Using
        End Using
    End Sub

End Module
