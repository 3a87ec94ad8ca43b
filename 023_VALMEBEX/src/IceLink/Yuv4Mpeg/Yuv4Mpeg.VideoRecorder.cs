namespace VALMEBEX.IceLink.Yuv4Mpeg
{
    /// <summary>
    /// Represents a recorder of video frames to a YUV4MPEG file.
    /// Each “FRAME” header is followed immediately by the data in the I420 format.
    ///See the format specification below for details on the format.
    /// </summary>
    /// <remarks>
    ///<![CDATA[
    ///http://wiki.multimedia.cx/index.php?title=YUV4MPEG2
    ///
    ///The simplest container format for YUV is the headerless YUV video. This consists of a stream of YUV frames sent one after another,
    ///with the luminance (Y) component as normal in each frame followed by the two chrominance components (U and V).
    ///There is absolutely no metadata for video frames or a video stream.
    ///]]>
    /// </remarks>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class VideoRecorder : VALMEBEX.IceLink.VideoRecorder
    {
        private VideoFormat _InputFormat;
        private int _FrameCount;
        /// <summary>
        /// A value of -1 means no frame has been written yet; the first frame fixes the header
        /// dimensions.
        /// </summary>
        private int _HeaderWidth = -1;
        private int _HeaderHeight = -1;
        /// <summary>
        /// A value of -1 means no frame has been seen yet; DoUpdateHeader uses that to skip the
        /// frame-rate calculation.
        /// </summary>
        private long _FirstPresentationTimestamp = -1;
        private long _LastPresentationTimestamp = -1;
        private static ILog _log = Log.GetLogger(typeof(VideoRecorder));

        public VideoRecorder(string path) : base(path)
        {
            _InputFormat = VideoFormat.I420;
        }

        protected override bool DoWrite(VideoBuffer buffer, long presentationTimestamp)
        {
            //The width and height are written for a frame only when they differ from the header values.

            if (_HeaderWidth == -1)
            {
                _HeaderWidth = buffer.Width;
            }

            if (_HeaderHeight == -1)
            {
                _HeaderHeight = buffer.Height;
            }

            if (_FirstPresentationTimestamp == -1)
            {
                _FirstPresentationTimestamp = presentationTimestamp;
            }
            _LastPresentationTimestamp = presentationTimestamp;
            _FrameCount++;

            var actualBuffer = buffer.DataBuffer;

            if (File != null)
            {
                FileStream.Write8('F');
                FileStream.Write8('R');
                FileStream.Write8('A');
                FileStream.Write8('M');
                FileStream.Write8('E');
                // A frame gets W or H tags only when its size differs from the first frame's size,
                // so frames of the same size carry just the bare "FRAME" line.
                if (buffer.Width != _HeaderWidth)
                {
                    FileStream.Write8(' ');
                    FileStream.Write8('W');
                    var value = buffer.Width;
                    foreach (var c in value.ToString())
                    {
                        FileStream.Write8(c);
                    }
                }
                if (buffer.Height != _HeaderHeight)
                {
                    FileStream.Write8(' ');
                    FileStream.Write8('H');
                    var value = buffer.Height;
                    foreach (var c in value.ToString())
                    {
                        FileStream.Write8(c);
                    }
                }
                FileStream.Write8('\n');

                // The raw I420 data follows the newline directly; nothing in the file records the
                // data length, so readers work it out from the frame size.
                FileStream.Write(actualBuffer.Data, actualBuffer.Index, actualBuffer.Length);
            }

            return true;
        }

        protected override void DoWriteHeader()
        {
            DataBufferStream headerStream = new DataBufferStream(32);
            //YUV4MPEG Header (text), terminated by 0x0A
            //Sample header
            //"YUV4MPEG2 W720 H480 F30000:1001 Ip A8:9 C420jpeg XYSCSS=420JPEG\x0A"

            headerStream.Write8('Y');
            headerStream.Write8('U');
            headerStream.Write8('V');
            headerStream.Write8('4');
            headerStream.Write8('M');
            headerStream.Write8('P');
            headerStream.Write8('E');
            headerStream.Write8('G');
            headerStream.Write8('2');
            headerStream.Write8(' ');
            headerStream.Write8('W');
            // A four-digit placeholder that DoUpdateHeader overwrites in place at offsets 11 to
            // 14. The field width is fixed, so a width above 9999 would not fit.
            headerStream.Write8('0');
            headerStream.Write8('0');
            headerStream.Write8('0');
            headerStream.Write8('0');
            headerStream.Write8(' ');
            headerStream.Write8('H');
            // Height placeholder, overwritten at offsets 17 to 20.
            headerStream.Write8('0');
            headerStream.Write8('0');
            headerStream.Write8('0');
            headerStream.Write8('0');
            headerStream.Write8(' ');
            headerStream.Write8('F');
            // A two-digit frame-rate placeholder at offsets 23 and 24, with a fixed denominator of
            // 1.
            headerStream.Write8('0');
            headerStream.Write8('1');
            headerStream.Write8(':');
            headerStream.Write8('1');
            headerStream.Write8(' ');
            headerStream.Write8('I');
            headerStream.Write8('p');
            headerStream.Write8(' ');
            headerStream.Write8('A');
            headerStream.Write8('1');
            headerStream.Write8(':');
            headerStream.Write8('1');
            headerStream.Write8(' ');
            headerStream.Write8('C');
            headerStream.Write8('4');
            headerStream.Write8('2');
            headerStream.Write8('0');
            headerStream.Write8('\n');
            if (File != null)
            {
                FileStream.Write(headerStream.Buffer.ToArray());
            }
        }

        protected override void DoUpdateHeader()
        {
            //The header placeholders are overwritten in place with the recorded dimensions and frame rate.

            if (File != null)
            {
                //UPDATE WIDTH
                var width = _HeaderWidth;
                if (width != -1)
                {
                    var value = IntToPaddedString(width, 4);
                    // These offsets are only correct while the header layout in DoWriteHeader
                    // stays exactly as written, with "YUV4MPEG2 W" taking bytes 0 to 10.
                    FileStream.Write8To(11, value[0]);
                    FileStream.Write8To(12, value[1]);
                    FileStream.Write8To(13, value[2]);
                    FileStream.Write8To(14, value[3]);
                }

                //UPDATE HEIGHT
                var height = _HeaderHeight;
                if (height != -1)
                {
                    var value = IntToPaddedString(height, 4);
                    FileStream.Write8To(17, value[0]);
                    FileStream.Write8To(18, value[1]);
                    FileStream.Write8To(19, value[2]);
                    FileStream.Write8To(20, value[3]);
                }

                //UPDATE FRAME RATE
                var firstTimestamp = _FirstPresentationTimestamp;
                if (firstTimestamp != -1)
                {
                    var lastTimestamp = _LastPresentationTimestamp;
                    if (lastTimestamp != -1)
                    {
                        var frameCount = _FrameCount;
                        if (frameCount != 0 && lastTimestamp != firstTimestamp)
                        {
                            // Example: 31 frames with timestamps spanning 90000 ticks at a clock
                            // rate of 90000 gives 31 / 1.0, which rounds to 31 fps. With a single
                            // frame the time difference is zero, so the placeholder rate is kept.
                            var timeDifference = (double)(lastTimestamp - firstTimestamp) / (double)_InputFormat.ClockRate;
                            var frameRate = (int)MathAssistant.Round(frameCount / timeDifference);
                            // IntToPaddedString only pads and never truncates, so a rate of 100 or
                            // more produces three digits, and only the first two are written.
                            var value = IntToPaddedString(frameRate, 2);
                            FileStream.Write8To(23, value[0]);
                            FileStream.Write8To(24, value[1]);
                        }
                    }
                }
            }
        }

        private static string IntToPaddedString(int value, int length)
        {
            var valueStr = value.ToString();
            // Example: 64 with a length of 4 becomes "0064".
            while (valueStr.Length < length)
            {
                valueStr = "0" + valueStr;
            }
            return valueStr;
        }
    }
}
