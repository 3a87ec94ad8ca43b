/*
 * Streams one audio track of a Matroska or WebM file as a live source. The constructor reads the
 * whole file into memory and parses it into segment, track and cluster elements. Starting the
 * source picks an audio track, builds a decoder for its codec and routes decoded frames to
 * RaiseFrame, through a converter when their format differs from the output format. A capture
 * thread then replays the clusters in real time, looping over the file and raising OnEnded after
 * each pass. The thread and DoStop coordinate through the volatile active, exited and thread-id
 * fields, and the timestamp fields carry values from one pass to the next.
 */
using System;
using System.Collections.Generic;

namespace VALMEBEX.IceLink.Matroska
{
    /// <summary>
    /// An audio source that streams audio from a WebM (Matroska) file.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public abstract class AudioSource : VALMEBEX.IceLink.AudioSource
    {
        /// <summary>
        /// Holds every byte of the file. ReadFile fills it and ParseFile hands it to the element
        /// parser, so the file must fit in one array.
        /// </summary>
        private byte[] _Data;

        private File _File;

        private Segment _Segment;

        private SegmentInfo _SegmentInfo;

        private Track[] _Tracks;

        private Cluster[] _Clusters;

        /// <summary>
        /// Set by DoStart from the chosen track entry. ProcessBlock skips any block whose track
        /// number differs.
        /// </summary>
        private long _TrackNumber;

        /// <summary>
        /// The scale from the segment info, or the default when the segment has none. ProcessBlock
        /// multiplies block timecodes by it and divides by 100 to compare them with stopwatch
        /// ticks.
        /// </summary>
        private long _TimecodeScale;

        private TrackEntry _TrackEntry;

        private AudioDecoder _Decoder;

        private SoundConverter _SoundConverter;

        private int _ClockRate;

        private int _ChannelCount;

        private ManagedThread _Thread;

        private volatile bool _ThreadActive;

        private volatile bool _ThreadExited;

        private volatile int _CaptureThreadId;

        /// <summary>
        /// -1 means no frame has been sent yet. Otherwise it holds the timestamp of the last frame
        /// passed to the decoder, base included.
        /// </summary>
        private long _LastTimestamp = -1;

        /// <summary>
        /// The step between the last two frame timestamps. It stays -1 until a second frame has
        /// been sent.
        /// </summary>
        private long _LastTimestampChange = -1;

        /// <summary>
        /// The offset added to every timestamp in the current pass, so timestamps keep rising when
        /// the file loops. For example, if the last pass ended at 96,000 with a step of 960, the
        /// next pass starts at 96,960.
        /// </summary>
        private long __BaseTimestamp;

        /// <summary>
        /// Raised when the end of the file is reached.
        /// </summary>
        public event Action0 OnEnded;

        /// <summary>
        /// Gets the path of the file file that defines the source of media.
        /// </summary>
        public string Path
        {
            get;
            private set;
        }

        /// <summary>
        /// Gets the label of this source.
        /// </summary>
        public override string Label
        {
            get
            {
                return $"Matroska Audio Source";
            }
        }

        /// <summary>
        /// Creates a new instance of AudioSource.
        /// </summary>
        /// <param name="path">
        /// The path of the file that defines the source of media.
        /// </param>
        public AudioSource(string path)
            : base(new VALMEBEX.IceLink.Pcm.Format(48000, 2))
        {
            // Path must be set first because ReadFile opens it, and ParseFile needs _Data. A
            // missing file or a file without a segment, tracks or clusters makes the constructor
            // throw.
            Path = path;
            OutputSynchronizable = true;
            ReadFile();
            ParseFile();
        }

        /// <summary>
        /// Creates an Opus decoder. This method is intended to be overridden for the purposes of changing the decoder strategy.
        /// </summary>
        /// <param name="config">The audio configuration to use.</param>
        protected abstract AudioDecoder CreateOpusDecoder(AudioConfig config);

        /// <summary>
        /// Creates a PCMU decoder. This method is intended to be overridden for the purposes of changing the decoder strategy.
        /// </summary>
        /// <param name="config">The audio configuration to use.</param>
        protected virtual AudioDecoder CreatePcmuDecoder(AudioConfig config)
        {
            return new VALMEBEX.IceLink.Pcmu.Decoder(config);
        }

        /// <summary>
        /// Creates a PCMA decoder. This method is intended to be overridden for the purposes of changing the decoder strategy.
        /// </summary>
        /// <param name="config">The audio configuration to use.</param>
        protected virtual AudioDecoder CreatePcmaDecoder(AudioConfig config)
        {
            return new VALMEBEX.IceLink.Pcma.Decoder(config);
        }

        private void ReadFile()
        {
            // Reads in chunks of at most 8192 bytes until the array is full. The stream length is
            // cast to int.
            FileStream stream = new FileStream(Path);
            stream.Open(FileStreamAccess.Read);
            _Data = new byte[(int)stream.Length];
            int index = 0;
            while (index < _Data.Length)
                index += stream.Read(_Data, index, MathAssistant.Min(_Data.Length - index, 8192));
            stream.Close();
        }

        private void ParseFile()
        {
            _File = new File(_Data);

            _Segment = _File.Segment;
            // File leaves Segment null when no top-level segment element was parsed.
            if (_Segment == null)
                throw new Exception("Matroska file has no segment.");

            _SegmentInfo = _Segment.SegmentInfo;
            if (_SegmentInfo == null)
                _TimecodeScale = SegmentInfo.DefaultTimecodeScale;
            else
                _TimecodeScale = _SegmentInfo.TimecodeScale;

            _Tracks = _Segment.Tracks;
            if (_Tracks == null)
                throw new Exception("Matroska file has no tracks.");

            _Clusters = _Segment.Clusters;
            if (_Clusters == null)
                throw new Exception("Matroska file has no clusters.");
        }

        /// <summary>
        /// Collects the audio entries of all track elements in file order and returns an empty
        /// array when there are none. GetInputs and DoStart both use it, so input ids and start-up
        /// matching see the same list.
        /// </summary>
        private static TrackEntry[] GetTrackEntries(Track[] tracks)
        {
            var entries = new List<TrackEntry>();
            foreach (var track in tracks)
            {
                var trackEntries = track.TrackEntries;
                if (trackEntries != null)
                {
                    foreach (var trackEntry in trackEntries)
                    {
                        if (trackEntry.TrackType == TrackType.Audio)
                            entries.Add(trackEntry);
                    }
                }
            }
            return entries.ToArray();
        }

        /// <summary>
        /// Gets available inputs.
        /// </summary>
        public override Future<SourceInput[]> GetInputs()
        {
            // Each input's id is the track UID as a string, which DoStart compares with Input.Id.
            // Any exception becomes a rejected promise instead of a throw.
            var result = new Promise<SourceInput[]>();
            try
            {
                var inputs = new List<SourceInput>();

                foreach (var entry in GetTrackEntries(_Tracks))
                    inputs.Add(new SourceInput(entry.TrackUid.ToString(), entry.Name));

                result.Resolve(inputs.ToArray());
            }
            catch (Exception ex)
            {
                result.Reject(ex);
            }
            return result;
        }

        /// <summary>
        /// Performs the actual start operation.
        /// </summary>
        protected override Future<object> DoStart()
        {
            var result = new Promise<object>();
            try
            {

                // Cleared so that a restart chooses its track again instead of reusing the one
                // from the previous start.
                _TrackEntry = null;

                var input = Input;

                var trackEntries = GetTrackEntries(_Tracks);
                if (trackEntries.Length == 0)
                    throw new Exception("Matroska file has no matching audio tracks.");

                if (input != null)
                {
                    // The loop does not break, so if two entries share a UID, the last one wins.
                    foreach (var trackEntry in trackEntries)
                    {
                        if (trackEntry.TrackUid.ToString() == input.Id)
                            _TrackEntry = trackEntry;
                    }
                }

                // With no input, or an input id that matches no entry, the first audio track is
                // used.
                if (_TrackEntry == null)
                    _TrackEntry = trackEntries[0];

                _TrackNumber = _TrackEntry.TrackNumber;

                var codecId = _TrackEntry.CodecId;
                if (codecId == null)
                    throw new Exception("Matroska audio track has no codec ID.");

                // Defaults apply only when the track has no audio element. Otherwise the track's
                // sampling frequency and channels replace them.
                _ClockRate = (int)VALMEBEX.IceLink.Matroska.Audio.DefaultSamplingFrequency;
                _ChannelCount = (int)VALMEBEX.IceLink.Matroska.Audio.DefaultChannels;

                var audio = _TrackEntry.Audio;
                if (audio != null)
                {
                    _ClockRate = (int)audio.SamplingFrequency;
                    _ChannelCount = (int)audio.Channels;
                }

                if (codecId == TrackEntry.OpusCodecId)
                {
                    var codecPrivate = _TrackEntry.CodecPrivate;
                    if (codecPrivate == null)
                        throw new Exception("Matroska audio track has no codec-private data.");

                    // The channel count here overrides the track's audio field only for mapping
                    // family 1 (byte 8); the rate at offset 12 is the original input rate, so the
                    // decoder itself is always run at the Opus decode rate of 48 kHz.
                    if (codecPrivate.Length >= 9 && codecPrivate[8] == 0x01)
                    {
                        if (codecPrivate.Length >= 10)
                            _ChannelCount = codecPrivate[9];
                    }
                    _ClockRate = 48000;

                    _Decoder = CreateOpusDecoder(new AudioConfig(_ClockRate, _ChannelCount));
                }
                else if (codecId == TrackEntry.PcmCodecId)
                {
                    // Offset 0 holds the format tag, offset 2 the channel count and offset 4 the
                    // rate, each read as 16 bits. The length checks keep the defaults when the
                    // data is too short.
                    var codecPrivate = _TrackEntry.CodecPrivate;
                    if (codecPrivate == null)
                        throw new Exception("Matroska audio track has no codec-private data.");

                    // Override default values.
                    if (codecPrivate.Length >= 4)
                        _ChannelCount = Binary.FromBytes16(codecPrivate, 2, true);
                    if (codecPrivate.Length >= 8)
                        _ClockRate = Binary.FromBytes16(codecPrivate, 4, true);

                    // Only the two recognised format tags produce a decoder. Any other tag, or
                    // data shorter than two bytes, rejects the start.
                    if (codecPrivate.Length >= 2)
                    {
                        int formatTag = Binary.FromBytes16(codecPrivate, 0, true);
                        if (formatTag == TrackEntry.PcmuFormatTag)
                            _Decoder = CreatePcmuDecoder(new AudioConfig(_ClockRate, _ChannelCount));
                        else if (formatTag == TrackEntry.PcmaFormatTag)
                            _Decoder = CreatePcmaDecoder(new AudioConfig(_ClockRate, _ChannelCount));
                        else
                            throw new Exception("Matroska audio track has unrecognized PCM codec.");
                    }
                    else
                    {
                        throw new Exception("Matroska audio track has unrecognized PCM codec.");
                    }
                }
                else
                {
                    // Every throw inside this try rejects the returned promise, and the capture
                    // thread is not started.
                    throw new Exception($"Matroska audio track has unrecognized codec ({codecId}).");
                }

                // The converter is created on the first frame whose format is not compatible with
                // OutputFormat. After that, every frame goes through it, including compatible
                // ones. The converter field is not reset, so a later start reuses it.
                _Decoder.OnRaiseFrame += new Action1<AudioFrame>((frame) =>
                {
                    if (!frame.LastBuffer.Format.IsCompatible(OutputFormat) && _SoundConverter == null)
                    {
                        _SoundConverter = new SoundConverter(OutputFormat.Config);
                        _SoundConverter.OnProcessFrame += (convertedFrame) =>
                        {
                            RaiseFrame(convertedFrame);
                        };
                    }

                    if (_SoundConverter == null)
                        RaiseFrame(frame);
                    else
                        _SoundConverter.ProcessFrame(frame);
                });

                // Both flags are set before the thread starts, so the loop's first check sees it
                // as active and DoStop will wait for it to exit.
                _ThreadActive = true;
                _ThreadExited = false;
                _Thread = new ManagedThread(CaptureLoop);
                _Thread.Start();

                result.Resolve(null);
            }
            catch (Exception ex)
            {
                result.Reject(ex);
            }
            return result;
        }

        /// <summary>
        /// Performs the actual stop operation if asynchronous operation is supported.
        /// </summary>
        protected override Future<object> DoStop()
        {
            var result = new Promise<object>();
            try
            {
                // Clearing the flag makes CaptureLoop and ProcessBlock stop handing blocks to the
                // decoder at their next check.
                _ThreadActive = false;
                // Stop blocks until the capture loop sees the flag cleared, which can take as long
                // as the current sleep before the next block. On the capture thread itself it
                // does not wait.
                while (!_ThreadExited && System.Threading.Thread.CurrentThread.ManagedThreadId != _CaptureThreadId)
                    ManagedThread.Sleep(10);
                result.Resolve(null);
            }
            catch (Exception ex)
            {
                result.Reject(ex);
            }
            return result;
        }

        private void CaptureLoop(ManagedThread thread)
        {
            // Recorded so that DoStop, when called from an OnEnded or frame handler running on
            // this thread, does not wait for a loop that cannot exit while it waits.
            _CaptureThreadId = System.Threading.Thread.CurrentThread.ManagedThreadId;
            try
            {
            while (_ThreadActive)
            {
                // A new stopwatch for each pass measures block times from the start of that pass.
                var stopwatch = new ManagedStopwatch();
                stopwatch.Start();

                // The first pass, and any pass that followed a single frame, starts at 0.
                if (_LastTimestamp == -1 || _LastTimestampChange == -1)
                    __BaseTimestamp = 0;
                else
                    __BaseTimestamp = _LastTimestamp + _LastTimestampChange;

                // A cluster with simple blocks has its block groups ignored. A break only leaves
                // the inner loop, but the flag check skips blocks in the remaining clusters.
                foreach (var cluster in _Clusters)
                {
                    if (cluster.SimpleBlocks != null)
                    {
                        foreach (var simpleBlock in cluster.SimpleBlocks)
                        {
                            if (!_ThreadActive)
                                break;
                            ProcessBlock(simpleBlock, cluster.Timecode, stopwatch.ElapsedTicks);
                        }
                    }
                    else if (cluster.BlockGroups != null)
                    {
                        foreach (var blockGroup in cluster.BlockGroups)
                        {
                            if (!_ThreadActive)
                                break;
                            ProcessBlock(blockGroup.Block, cluster.Timecode, stopwatch.ElapsedTicks);
                        }
                    }
                }

                stopwatch.Stop();

                // Raised after every pass, including one cut short by DoStop, before the loop
                // checks the flag again.
                if (OnEnded != null)
                    OnEnded();
            }
            }
            finally
            {
                // Set even when the loop throws, so DoStop's wait still ends.
                _ThreadExited = true;
            }
        }

        private void ProcessBlock(Block block, long clusterTimecode, long elapsedTicks)
        {
            // Blocks of other tracks are skipped without sleeping.
            if (block.TrackNumber == _TrackNumber)
            {
                // For example, a cluster timecode of 2000 plus a block timecode of 20 with a scale
                // of 1,000,000 gives 2020 × 1,000,000 / 100 = 20,200,000 ticks.
                long blockTicks = (clusterTimecode + block.Timecode) * _TimecodeScale / 100;
                // Sleeps until the block is due. When playback is behind, the block is sent at
                // once.
                if (blockTicks > elapsedTicks)
                    ManagedThread.Sleep((int)((blockTicks - elapsedTicks) / Constants.TicksPerMillisecond));

                // Checked again after the sleep, so a stop during the sleep drops this block.
                if (!_ThreadActive)
                    return;

                // Converts the block time to clock-rate units. With 20,200,000 ticks, a rate of
                // 48,000 and 10,000,000 ticks per second, this gives 96,960 plus the base.
                long timestamp = __BaseTimestamp + _ClockRate * blockTicks / Constants.TicksPerSecond;

                // The block payload is wrapped as it stands and labelled with the decoder's input
                // format.
                var frame = new AudioFrame(-1, new AudioBuffer(
                    DataBuffer.Wrap(block.Data),
                    _Decoder.InputFormat))
                {
                    Timestamp = timestamp
                };

                // Decoded output reaches RaiseFrame through the handler attached in DoStart.
                _Decoder.ProcessFrame(frame);

                // The step is recorded only once a previous timestamp exists, and it feeds the
                // next pass's base.
                if (_LastTimestamp != -1)
                    _LastTimestampChange = (int)(timestamp - _LastTimestamp);
                _LastTimestamp = timestamp;
            }
        }
    }
}
