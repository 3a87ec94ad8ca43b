/*
 * Plays a YUV4MPEG2 file as a looping source of I420 video frames. DoStart opens the file, checks
 * the signature and parses the header parameters into fields. It then remembers where the first
 * frame begins and starts a timer at the header's frame rate. Each tick runs the parameterless
 * RaiseFrame, which reads one FRAME header and its pixel data from the shared read position,
 * stamps the frame and raises it; at end of file it raises OnEnded and seeks back to the first
 * frame. DoStop stops the timer and closes the file on a dispatched thread.
 */
using System;

namespace VALMEBEX.IceLink.Yuv4Mpeg
{
	/// <summary>
	/// Represents a source for video transmitted from a YUV4MPEG file.
	/// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class VideoSource : VALMEBEX.IceLink.VideoSource
    {
        private static ILog _log = Log.GetLogger(typeof(VideoSource));

        /// <summary>
        /// _File holds the open file with its position and length, and _FileStream reads bytes from
        /// it; DoStart creates both and the timer callback shares them.
        /// </summary>
        private FileStream _File;
        private FileAssistant _FileStream;
        private ManagedTimer _Timer;
        /// <summary>
        /// Stays -1 until the first frame, which is stamped 0; each later frame adds
        /// _TimestampStep, and the value keeps growing across loops.
        /// </summary>
        private long _Timestamp = -1;
        /// <summary>
        /// Header width and height are the defaults for frames whose own header gives no W or H.
        /// </summary>
        private int _HeaderWidth, _HeaderHeight, _TimestampStep;
        private double _HeaderFrameRate;
        private double _HeaderPixelAspectRatio;
        private string _HeaderInterlacing, _HeaderColourSpace, _HeaderComment;
        /// <summary>
        /// Offset just past the header's newline, where the first FRAME begins; playback seeks here
        /// to loop.
        /// </summary>
        private long _FileStreamFrameStart;

        /// <summary>
        /// Path to the input file.
        /// </summary>
        public string Path
        {
            get;
            private set;
        }

		/// <summary>
		/// Label attached to the source.
		/// </summary>
        public override string Label
        {
            get
            {
                return string.Format("YUV4MPEG Video Source");
            }
        }

		/// <summary>
		/// Raised when the file stream ends.
		/// </summary>
        public event Action0 OnEnded;

		/// <summary>
		/// Create source.
		/// </summary>
		/// <param name="path">Path to input YUV4MPEG file.</param>
        public VideoSource(string path) : base(VideoFormat.I420)
        {
            Path = path;
        }

        protected override Future<object> DoStart()
        {
            var promise = new Promise<object>();

            try
            {
                _File = new FileStream(Path);
                _File.Open(FileStreamAccess.Read);
                _FileStream = new FileAssistant(_File);
                
                // A mismatch in any of the nine signature bytes aborts start, and the catch below
                // turns the exception into a rejected promise.
                if (_FileStream.Read8() != 'Y' ||
                    _FileStream.Read8() != 'U' ||
                    _FileStream.Read8() != 'V' ||
                    _FileStream.Read8() != '4' ||
                    _FileStream.Read8() != 'M' ||
                    _FileStream.Read8() != 'P' ||
                    _FileStream.Read8() != 'E' ||
                    _FileStream.Read8() != 'G' ||
                    _FileStream.Read8() != '2')
                {
                    throw new Exception("Invalid file signature.");
                }

                // The signature must be followed by a space, when parameters follow, or by a
                // newline, when there are none; anything else is malformed.
                var c = _FileStream.Read8();
                switch (c)
                {
                    case '\x0A':
                    case ' ':
                        break;
                    default:
                        throw new Exception("Malformed file header.");
                }

                // Each pass reads one tag byte, then ReadParameter reads its value and returns the
                // delimiter in c, so the loop ends after a value followed by a newline. Example: "
                // W640 H480 F30:1\n" sets width 640, height 480 and frame rate 30.
                while (c != '\x0A')
                {
                    c = _FileStream.Read8();
                    if (c == 'W')
                    {
                        if (!ParseAssistant.TryParseIntegerValue(ReadParameter(out c), out _HeaderWidth))
                        {
                            throw new Exception("Invalid file header width.");
                        }
                    }
                    else if (c == 'H')
                    {
                        if (!ParseAssistant.TryParseIntegerValue(ReadParameter(out c), out _HeaderHeight))
                        {
                            throw new Exception("Invalid file header height.");
                        }
                    }
                    else if (c == 'F')
                    {
                        var frameRate = ReadParameter(out c).Split(':');
                        if (frameRate.Length != 2)
                        {
                            throw new Exception("Invalid file header frame rate.");
                        }
                        var frameRateNum = 0;
                        var frameRateDen = 0;
                        if (!ParseAssistant.TryParseIntegerValue(frameRate[0], out frameRateNum) ||
                            !ParseAssistant.TryParseIntegerValue(frameRate[1], out frameRateDen))
                        {
                            throw new Exception("Invalid file header frame rate.");
                        }
                        // The frame rate is a ratio; for example, 30000:1001 gives about 29.97.
                        _HeaderFrameRate = (double)frameRateNum / (double)frameRateDen;
                    }
                    else if (c == 'I')
                    {
                        _HeaderInterlacing = ReadParameter(out c);
                    }
                    else if (c == 'A')
                    {
                        var pixelAspectRatio = ReadParameter(out c).Split(':');
                        if (pixelAspectRatio.Length != 2)
                        {
                            throw new Exception("Invalid file header pixel aspect ratio.");
                        }
                        var pixelAspectRatioNum = 0;
                        var pixelAspectRatioDen = 0;
                        if (!ParseAssistant.TryParseIntegerValue(pixelAspectRatio[0], out pixelAspectRatioNum) ||
                            !ParseAssistant.TryParseIntegerValue(pixelAspectRatio[1], out pixelAspectRatioDen))
                        {
                            throw new Exception("Invalid file header pixel aspect ratio.");
                        }
                        _HeaderPixelAspectRatio = (double)pixelAspectRatioNum / (double)pixelAspectRatioDen;
                    }
                    else if (c == 'C')
                    {
                        _HeaderColourSpace = ReadParameter(out c);
                    }
                    else if (c == 'X')
                    {
                        _HeaderComment = ReadParameter(out c);
                    }
                    else
                    {
                        // An unrecognised tag is named by its single byte, and its value is still
                        // read and logged, so parsing stays aligned on the next parameter.
                        var name = Utf8.Decode(new byte[] { (byte)c });
                        var value = ReadParameter(out c);
                        _log.Warn(string.Format("Ignoring file header parameter {0}{1}", name, value));
                    }
                }

                _FileStreamFrameStart = _File.Position;

                var timerInterval = ManagedTimer.PerSecondInterval(_HeaderFrameRate);
                // Converts the timer interval, treated as milliseconds, to clock ticks in integer
                // arithmetic; a clock rate of 90000 and a 33 ms interval give 90000 * 33 / 1000 =
                // 2970 ticks per frame.
                _TimestampStep = OutputFormat.ClockRate * timerInterval / 1000;
                _Timer = new ManagedTimer(timerInterval, RaiseFrame);
                _Timer.Start();

                // Resolves once the timer is running; any failure above, including a bad header,
                // rejects the promise instead.
                promise.Resolve(null);
            }
            catch (Exception ex)
            {
                promise.Reject(ex);
            }

            return promise;
        }

        private void RaiseFrame()
        {
            // Reading continues where the previous tick stopped, so each tick consumes one frame
            // header and its payload in order.
            if (_FileStream.Read8() != 'F' ||
                _FileStream.Read8() != 'R' ||
                _FileStream.Read8() != 'A' ||
                _FileStream.Read8() != 'M' ||
                _FileStream.Read8() != 'E')
            {
                throw new Exception("Invalid frame signature.");
            }

            var c = _FileStream.Read8();
            switch (c)
            {
                case '\x0A':
                case ' ':
                    // A frame header may override width or height for this frame only; otherwise
                    // the file header values apply.
                    var width = _HeaderWidth;
                    var height = _HeaderHeight;

                    // Uses the same tag-and-value loop as the file header, but only W and H are
                    // recognised here.
                    while (c != '\x0A')
                    {
                        c = _FileStream.Read8();
                        if (c == 'W')
                        {
                            if (!ParseAssistant.TryParseIntegerValue(ReadParameter(out c), out width))
                            {
                                throw new Exception("Invalid frame header width.");
                            }
                        }
                        else if (c == 'H')
                        {
                            if (!ParseAssistant.TryParseIntegerValue(ReadParameter(out c), out height))
                            {
                                throw new Exception("Invalid frame header height.");
                            }
                        }
                        else
                        {
                            var name = Utf8.Decode(new byte[] { (byte)c });
                            var value = ReadParameter(out c);
                            _log.Warn(string.Format("Ignoring frame header parameter {0}{1}", name, value));
                        }
                    }

                    if (_Timestamp == -1)
                    {
                        _Timestamp = 0;
                    }
                    else
                    {
                        _Timestamp += _TimestampStep;
                    }

                    // I420 holds a full-size Y plane plus U and V planes a quarter of that size
                    // each, so 1.5 bytes per pixel; 640 x 480 reads 460800 bytes.
                    var buffer = DataBuffer.Wrap(_FileStream.Read((width * height) * 3 / 2));
                    var frame = new VideoFrame(new VideoBuffer(width, height, buffer, OutputFormat))
                    {
                        Timestamp = _Timestamp
                    };
                    // Passes the frame to the overload that takes a frame, distinct from this
                    // parameterless timer callback.
                    RaiseFrame(frame);
                    // Reaching the end right after a frame raises OnEnded; seeking to
                    // _FileStreamFrameStart then makes the next tick read the first frame again.
                    if (_File.Position == _File.Length)
                    {
                        var onEnded = OnEnded;
                        if (onEnded != null)
                        {
                            onEnded();
                        }
                        _File.Position = _FileStreamFrameStart;
                    }

                    break;
                default:
                    throw new Exception("Malformed frame header.");
            }
        }

        protected override Future<object> DoStop()
        {
            var promise = new Promise<object>();

            try
            {
                // Errors thrown while dispatching are caught here; errors during the dispatched
                // work reject the promise inside DoStopAsync.
                DoStopAsync(promise);
            }
            catch (Exception ex)
            {
                promise.Reject(ex);
            }

            return promise;
        }

        private void DoStopAsync(Promise<object> promise)
        {
            ManagedThread.Dispatch(() =>
            {
                try
                {
                    // The timer is stopped before the file it reads from is closed, and both
                    // references are cleared.
                    if (_Timer != null)
                    {
                        _Timer.Stop();
                        _Timer = null;
                    }

                    if (_File != null)
                    {
                        _File.Close();
                        _File = null;
                    }

                    promise.Resolve(null);
                }
                catch (Exception ex)
                {
                    promise.Reject(ex);
                }
            });
        }

        /// <summary>
        /// Collects characters up to the next space or newline, decoding each byte on its own, and
        /// returns the delimiter through c; a tag followed directly by a delimiter yields an empty
        /// string.
        /// </summary>
        private string ReadParameter(out int c)
        {
            var tag = string.Empty;
            c = _FileStream.Read8();
            while (c != '\x0A' && c != ' ')
            {
                tag += Utf8.Decode(new byte[] { (byte)c });
                c = _FileStream.Read8();
            }
            return tag;
        }
    }
}
