/*
 * Reads a whole Matroska file into memory, parses it into a tree of EBML element objects, and
 * plays one video track from it by feeding its blocks, paced by their timecodes, to a
 * codec-specific decoder on a background thread. The constructor reads and parses the file.
 * GetInputs lists the video track entries. DoStart picks an entry, builds the decoder and starts
 * the capture thread. DoStop clears the active flag and waits for that thread to mark itself
 * exited. The element classes find their children by ID, write them back through GetInnerBytes,
 * and Segment.Merge combines two segments by renumbering their tracks and rewriting block track
 * numbers to match.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Matroska
{
    /// <summary>
    /// Matroska video source.
    /// </summary>
    [ComVisible(true)]
    public abstract class VideoSource : VALMEBEX.IceLink.VideoSource
    {
        private string _Path;
        /// <summary>
        /// The media path.
        /// </summary>
        public string Path
        {
            get { return _Path; }
            private set { _Path = value; }
        }

        /// <summary>
        /// The source label.
        /// </summary>
        public override string Label
        {
            get { return "Matroska Video Source"; }
        }

        /// <summary>
        /// Holds the entire file. Every parsed element below is built from this buffer in
        /// ParseFile.
        /// </summary>
        private byte[] _Data;
        private File _File;
        private Segment _Segment;
        private SegmentInfo _SegmentInfo;
        private Track[] _Tracks;
        private Cluster[] _Clusters;
        /// <summary>
        /// Set in DoStart from the chosen track entry. ProcessBlock ignores every block whose
        /// TrackNumber differs from it.
        /// </summary>
        private long _TrackNumber;
        /// <summary>
        /// Nanoseconds per timecode unit. It comes from the segment info, or is the 1,000,000
        /// default when the file has none.
        /// </summary>
        private long _TimecodeScale;
        private TrackEntry _TrackEntry;
        private VideoDecoder _Decoder;
        private ManagedThread _Thread;
        /// <summary>
        /// Shared between the thread that calls DoStart and DoStop and the capture thread. It is
        /// volatile so each side sees the other's writes without locking.
        /// </summary>
        private volatile bool _ThreadActive;
        private volatile bool _ThreadExited;
        /// <summary>
        /// Records which thread runs CaptureLoop, so DoStop can tell whether it was called from
        /// inside a frame or OnEnded handler and must not wait on itself.
        /// </summary>
        private volatile int _CaptureThreadId;
        /// <summary>
        /// Offset added to every timestamp in the current playback pass, so later passes continue
        /// past the timestamps of the previous one instead of restarting at zero.
        /// </summary>
        private long __BaseTimestamp;

        /// <summary>
        /// Fires when the video source has no more frames to stream.
        /// </summary>
        public event Action0 OnEnded;

        /// <summary>
        /// Creates a video source.
        /// </summary>
        /// <param name="path">The path.</param>
        public VideoSource(string path)
            : base(VideoFormat.I420)
        {
            // Path must be assigned first because ReadFile opens it, and ParseFile needs the
            // buffer that ReadFile fills. Failures in either step escape as exceptions from the
            // constructor.
            Path = path;
            ReadFile();
            ParseFile();
        }

        /// <summary>
        /// -1 means no frame has been sent yet. These fields are not reset in DoStart, so after a
        /// stop and restart the timestamps keep rising from where they stopped.
        /// </summary>
        private long _LastTimestamp = -1;
        private long _LastTimestampChange = -1;

        private void ReadFile()
        {
            FileStream file = new FileStream(Path);
            file.Open(FileStreamAccess.Read);
            _Data = new byte[(int)file.Length];
            int index = 0;
            while (index < _Data.Length)
            {
                // Read may return fewer bytes than asked, so the loop advances by the count
                // returned and asks for at most 8192 bytes until the buffer is full.
                index += file.Read(_Data, index, MathAssistant.Min(_Data.Length - index, 8192));
            }
            file.Close();
        }

        private void ParseFile()
        {
            // File parses the buffer. A missing segment, track list or cluster list is reported as
            // an exception, because Segment leaves those arrays null when it finds no such
            // children.
            _File = new File(_Data);
            _Segment = _File.Segment;
            if (_Segment == null)
            {
                throw new Exception("Matroska file has no segment.");
            }
            _SegmentInfo = _Segment.SegmentInfo;
            if (_SegmentInfo == null)
            {
                // Without segment info the default scale of 1,000,000 ns (1 ms per timecode unit)
                // is used, the same value a freshly built SegmentInfo holds.
                _TimecodeScale = SegmentInfo.DefaultTimecodeScale;
            }
            else
            {
                _TimecodeScale = _SegmentInfo.TimecodeScale;
            }
            _Tracks = _Segment.Tracks;
            if (_Tracks == null)
            {
                throw new Exception("Matroska file has no tracks.");
            }
            _Clusters = _Segment.Clusters;
            if (_Clusters == null)
            {
                throw new Exception("Matroska file has no clusters.");
            }
        }

        /// <summary>
        /// Flattens the video entries of all tracks into one array, in track order and then entry
        /// order. Tracks with no entries are skipped, and the result is empty rather than null when
        /// nothing matches.
        /// </summary>
        private static TrackEntry[] GetTrackEntries(Track[] tracks)
        {
            List<TrackEntry> list = new List<TrackEntry>();
            foreach (Track track in tracks)
            {
                TrackEntry[] trackEntries = track.TrackEntries;
                if (trackEntries != null)
                {
                    foreach (TrackEntry trackEntry in trackEntries)
                    {
                        if (trackEntry.TrackType == TrackType.Video)
                        {
                            list.Add(trackEntry);
                        }
                    }
                }
            }
            return list.ToArray();
        }

        /// <summary>
        /// Gets available inputs.
        /// </summary>
        /// <returns>Available inputs.</returns>
        public override Future<SourceInput[]> GetInputs()
        {
            Promise<SourceInput[]> promise = new Promise<SourceInput[]>();
            try
            {
                List<SourceInput> sourceInputs = new List<SourceInput>();
                TrackEntry[] trackEntries = GetTrackEntries(_Tracks);
                foreach (TrackEntry trackEntry in trackEntries)
                {
                    // The input ID is the track UID as a decimal string. DoStart compares against
                    // the same string form to find the selected entry again.
                    sourceInputs.Add(new SourceInput(trackEntry.TrackUid.ToString(), trackEntry.Name));
                }
                promise.Resolve(sourceInputs.ToArray());
            }
            catch (Exception ex)
            {
                // Errors surface as a rejected promise rather than an exception, so callers only
                // need to handle the future.
                promise.Reject(ex);
            }
            return promise;
        }

        /// <summary>
        /// Starts capturing using the selected input.
        /// </summary>
        /// <returns>A future value that completes when the source is started.</returns>
        protected override Future<object> DoStart()
        {
            Promise<object> promise = new Promise<object>();
            try
            {
                // Cleared so that a selection from an earlier start cannot survive when the
                // current input no longer matches.
                _TrackEntry = null;
                SourceInput input = Input;
                TrackEntry[] trackEntries = GetTrackEntries(_Tracks);
                if (trackEntries.Length == 0)
                {
                    throw new Exception("Matroska file has no matching video tracks.");
                }
                else
                {
                    if (input != null)
                    {
                        // The loop does not stop at the first match. If several entries share a
                        // UID string, the last one wins.
                        foreach (TrackEntry trackEntry in trackEntries)
                        {
                            if (trackEntry.TrackUid.ToString() == input.Id)
                            {
                                _TrackEntry = trackEntry;
                            }
                        }
                    }
                    if (_TrackEntry == null)
                    {
                        // Falls back to the first video entry when no input is set or no entry's
                        // UID matches it.
                        _TrackEntry = trackEntries[0];
                    }
                    _TrackNumber = _TrackEntry.TrackNumber;
                    string codecId = _TrackEntry.CodecId;
                    // The decoder is chosen by exact codec ID string. An unknown or missing ID
                    // throws before any thread starts, and the catch below turns that into a
                    // rejected promise.
                    if (codecId == null)
                    {
                        throw new Exception("Matroska video track has no codec ID.");
                    }
                    else if (codecId == TrackEntry.Vp8CodecId)
                    {
                        _Decoder = CreateVp8Decoder();
                    }
                    else if (codecId == TrackEntry.Vp9CodecId)
                    {
                        _Decoder = CreateVp9Decoder();
                    }
                    else if (codecId == TrackEntry.H264CodecId)
                    {
                        _Decoder = CreateH264Decoder();
                    }
                    else
                    {
                        throw new Exception(string.Format("Matroska video track has unrecognized codec ({0}).", codecId));
                    }
                    // Decoded frames whose last buffer is not compatible with OutputFormat get a
                    // converted buffer added before being raised. The compressed input never
                    // reaches RaiseFrame directly.
                    _Decoder.OnRaiseFrame += (frame) =>
                    {
                        if (!frame.LastBuffer.Format.IsCompatible(OutputFormat))
                        {
                            frame.AddBuffer(frame.LastBuffer.Convert(OutputFormat));
                        }
                        RaiseFrame(frame);
                    };
                    // Both flags are set before the thread starts, so the loop sees itself active
                    // from its first check and DoStop does not see a stale exit.
                    _ThreadActive = true;
                    _ThreadExited = false;
                    _Thread = new ManagedThread(CaptureLoop);
                    _Thread.Start();
                    // Resolves as soon as the thread is started, not when the first frame is
                    // decoded.
                    promise.Resolve(null);
                }
            }
            catch (Exception ex)
            {
                promise.Reject(ex);
            }
            return promise;
        }

        /// <summary>
        /// Stops capturing.
        /// </summary>
        /// <returns>A future value that completes when the source is stopped.</returns>
        protected override Future<object> DoStop()
        {
            Promise<object> promise = new Promise<object>();
            try
            {
                // Clearing this ends the capture loop at its next block check and keeps
                // ProcessBlock from decoding after its sleep.
                _ThreadActive = false;
                // Stop blocks the caller, polling every 10 ms, until the capture thread has
                // finished its current pass and marked itself exited, so the decoder is not used
                // after Stop completes. When called on the capture thread itself, it does not
                // wait, and the loop ends once the current handler returns.
                while (!_ThreadExited && System.Threading.Thread.CurrentThread.ManagedThreadId != _CaptureThreadId)
                {
                    ManagedThread.Sleep(10);
                }
                promise.Resolve(null);
            }
            catch (Exception ex)
            {
                promise.Reject(ex);
            }
            return promise;
        }

        private void CaptureLoop(ManagedThread thread)
        {
            // Stored before anything else runs, so a DoStop called from a handler on this thread
            // is recognised from the first frame on.
            _CaptureThreadId = System.Threading.Thread.CurrentThread.ManagedThreadId;
            try
            {
            // Each pass plays every cluster once, raises OnEnded, and then starts again from the
            // first cluster while the source stays active, so the file loops.
            while (_ThreadActive)
            {
                // A fresh stopwatch each pass means block timecodes are measured from the start of
                // that pass, which is what ProcessBlock compares them with.
                ManagedStopwatch sw = new ManagedStopwatch();
                sw.Start();

                // On the first pass, or when only one frame has been sent, timestamps start at
                // zero. Later passes start one frame interval after the last timestamp. Example:
                // last 270,000 with a change of 3,000 gives a base of 273,000.
                if (_LastTimestamp == -1 || _LastTimestampChange == -1)
                {
                    __BaseTimestamp = 0;
                }
                else
				{
                    __BaseTimestamp = _LastTimestamp + _LastTimestampChange;
				}

                // Clusters play in stored order. When a cluster has simple blocks, its block
                // groups are not read at all.
                foreach (Cluster cluster in _Clusters)
                {
                    if (cluster.SimpleBlocks != null)
                    {
                        foreach (SimpleBlock block in cluster.SimpleBlocks)
                        {
                            if (!_ThreadActive)
                            {
                                // This break only leaves the current cluster. The outer loop still
                                // visits the remaining clusters, but each one breaks at its first
                                // block.
                                break;
                            }
                            ProcessBlock(block, cluster.Timecode, sw.ElapsedTicks);
                        }
                    }
                    else if (cluster.BlockGroups != null)
                    {
                        foreach (BlockGroup blockGroup in cluster.BlockGroups)
                        {
                            if (!_ThreadActive)
                            {
                                break;
                            }
                            ProcessBlock(blockGroup.Block, cluster.Timecode, sw.ElapsedTicks);
                        }
                    }
                }
                sw.Stop();

                // Raised after every pass that reaches this point, including one cut short by a
                // stop. A handler may call Stop here without blocking, because this is the capture
                // thread.
                if (OnEnded != null)
                {
                    OnEnded();
                }
            }
            }
            finally
            {
                // Set even when an exception leaves the loop, so the polling in DoStop can end.
                _ThreadExited = true;
            }
        }

        private void ProcessBlock(Block block, long clusterTimecode, long elapsedTicks)
        {
            // Blocks from other tracks are skipped without sleeping, so only the chosen track's
            // timing paces playback.
            if (block.TrackNumber == _TrackNumber)
            {
                // The timecode is converted from timecode units to 100-nanosecond units. Example:
                // cluster 1000 plus block 40 at the default scale gives 1040 × 1,000,000 / 100 =
                // 10,400,000, which is 1.04 s.
                long timecode = (clusterTimecode + block.Timecode) * _TimecodeScale / 100;
                // Sleeps until the pass clock reaches the block's time. A block that is already
                // late is sent at once with no catch-up delay.
                if (timecode > elapsedTicks)
                {
                    ManagedThread.Sleep((int)((timecode - elapsedTicks) / Constants.TicksPerMillisecond));
                }
                // Checked again because a stop may have happened during the sleep. Without this
                // check, a frame could reach the decoder after DoStop returned.
                if (_ThreadActive)
                {
                    // Converts ticks to a 90 kHz clock and adds the pass base. Multiplying before
                    // dividing keeps precision. One second's worth of ticks adds 90,000.
                    long timestamp = __BaseTimestamp + 90000 * timecode / Constants.TicksPerSecond;

                    // The compressed block payload is wrapped without decoding and tagged with the
                    // decoder's input format, so the decoder accepts it as its own input.
                    VideoFrame frame = new VideoFrame(new VideoBuffer(-1, -1, DataBuffer.Wrap(block.Data), _Decoder.InputFormat))
                    {
                        Timestamp = timestamp
                    };
                    // Decoded output comes back through the OnRaiseFrame handler attached in
                    // DoStart, which converts it and calls RaiseFrame.
                    _Decoder.ProcessFrame(frame);

                    // The interval between the two most recent frames is kept so the next pass can
                    // place its first frame one interval after this one.
                    if (_LastTimestamp != -1)
                    {
                        _LastTimestampChange = (int)(timestamp - _LastTimestamp);
                    }
                    _LastTimestamp = timestamp;
                }
            }
        }

        /// <summary>
        /// Creates a decoder for creating VP8 frames.
        /// </summary>
        /// <returns>A decoder.</returns>
        protected abstract VideoDecoder CreateVp8Decoder();

        /// <summary>
        /// Creates a decoder for creating VP9 frames.
        /// </summary>
        /// <returns>A decoder.</returns>
        protected abstract VideoDecoder CreateVp9Decoder();

        /// <summary>
        /// Creates a decoder for creating H264 frames.
        /// </summary>
        /// <returns>A decoder.</returns>
        protected abstract VideoDecoder CreateH264Decoder();
    }

    /// <summary>
    /// EBML Seek element.
    /// </summary>
    [ComVisible(true)]
    public class Seek : Element
    {
        /// <summary>
        /// Child IDs of a seek entry, matched against each child that the constructor reads.
        /// </summary>
        private static byte[] SeekIdId = new byte[] { 0x53, 0xAB };
        private static byte[] SeekPositionId = new byte[] { 0x53, 0xAC };

        /// <summary>
        /// The element ID.
        /// </summary>
        public static byte[] EbmlId
        {
            get
            {
                // A new array is returned on every call, so a caller that changes it cannot
                // corrupt the ID used by other callers.
                return new byte[] { 0x4D, 0xBB };
            }
        }

        /// <summary>
        /// The element ID.
        /// </summary>
        public override byte[] Id
        {
            get
            {
                return Seek.EbmlId;
            }
        }

        /// <summary>
        /// The element ID to seek to.
        /// </summary>
        public long SeekId { get; set; }

        /// <summary>
        /// The position of the seek element.
        /// </summary>
        public long SeekPosition { get; set; }

        /// <summary>
        /// Creates a Matroska seek.
        /// </summary>
        public Seek()
        {
        }

        /// <summary>
        /// Creates a Matroska seek.
        /// </summary>
        public Seek(byte[] bytes)
            : this()
        {
            // ReadId and ReadValue each return the index just past what they read, so the loop
            // walks child elements until the buffer ends. Unknown children are logged and skipped,
            // and a repeated child overwrites the earlier value.
            int index = 0;
            while (index < bytes.Length)
            {
                byte[] id = ReadId(bytes, index, out index);
                byte[] value = ReadValue(bytes, index, out index);
                if (Compare(id, Seek.SeekIdId))
                {
                    SeekId = ReadUnsignedInteger(value);
                }
                else if (Compare(id, Seek.SeekPositionId))
                {
                    SeekPosition = ReadUnsignedInteger(value);
                }
                else
                {
                    IceLink.Log.Warn("Unrecognized ID in MatroskaSeek: " + BitAssistant.GetHexString(id));
                }
            }
        }

        /// <summary>
        /// Gets the inner bytes, without the leading ID and length.
        /// </summary>
        /// <returns></returns>
        protected override byte[] GetInnerBytes()
        {
            ByteOutputStream bytes = new ByteOutputStream();
            // Both children are always written, even when their value is zero.
            WriteUnsignedInteger(SeekId, Seek.SeekIdId, bytes);
            WriteUnsignedInteger(SeekPosition, Seek.SeekPositionId, bytes);
            return bytes.ToArray();
        }
    }

    /// <summary>
    /// EBML SeekHead element.
    /// </summary>
    [ComVisible(true)]
    public class SeekHead : Element
    {
        /// <summary>
        /// The element ID.
        /// </summary>
        public static byte[] EbmlId
        {
            get
            {
                return new byte[] { 0x11, 0x4D, 0x9B, 0x74 };
            }
        }

        /// <summary>
        /// The element ID.
        /// </summary>
        public override byte[] Id
        {
            get
            {
                return SeekHead.EbmlId;
            }
        }

        /// <summary>
        /// The Matroska seeks.
        /// </summary>
        public Seek[] Seeks { get; set; }

        /// <summary>
        /// Creates a Matroska seek header.
        /// </summary>
        public SeekHead()
        {
        }

        /// <summary>
        /// Creates a Matroska seek header.
        /// </summary>
        public SeekHead(byte[] bytes)
            : this()
        {
            // Every Seek child becomes a Seek. Anything else is logged and skipped.
            List<Seek> seeks = new List<Seek>();
            int index = 0;
            while (index < bytes.Length)
            {
                byte[] id = ReadId(bytes, index, out index);
                byte[] value = ReadValue(bytes, index, out index);
                if (Compare(id, Seek.EbmlId))
                {
                    seeks.Add(new Seek(value));
                }
                else
                {
                    IceLink.Log.Warn("Unrecognized ID in MatroskaSeekHead: " + BitAssistant.GetHexString(id));
                }
            }
            // Seeks stays null rather than empty when no seek was found, and GetInnerBytes checks
            // for that.
            if (seeks.Count > 0)
            {
                Seeks = seeks.ToArray();
            }
        }

        /// <summary>
        /// Gets the inner bytes, without the leading ID and length.
        /// </summary>
        /// <returns></returns>
        protected override byte[] GetInnerBytes()
        {
            ByteOutputStream bytes = new ByteOutputStream();
            if (Seeks != null)
            {
                foreach (Seek seek in Seeks)
                {
                    // The children's serialized bytes are appended one after another in array
                    // order.
                    bytes.WriteBuffer(seek.GetBytes());
                }
            }
            return bytes.ToArray();
        }
    }

    /// <summary>
    /// EBML Segment element.
    /// </summary>
    [ComVisible(true)]
    public class Segment : Element
    {
        /// <summary>
        /// The element ID.
        /// </summary>
        public static byte[] EbmlId
        {
            get
            {
                return new byte[] { 0x18, 0x53, 0x80, 0x67 };
            }
        }

        /// <summary>
        /// The element ID.
        /// </summary>
        public override byte[] Id
        {
            get
            {
                return Segment.EbmlId;
            }
        }

        /// <summary>
        /// The segment info.
        /// </summary>
        public SegmentInfo SegmentInfo { get; set; }

        /// <summary>
        /// The seek heads.
        /// </summary>
        public SeekHead[] SeekHeads { get; set; }

        /// <summary>
        /// The tracks.
        /// </summary>
        public Track[] Tracks { get; set; }

        /// <summary>
        /// The clusters.
        /// </summary>
        public Cluster[] Clusters { get; set; }

        /// <summary>
        /// Creates a Matroska segment.
        /// </summary>
        public Segment()
        {
        }

        /// <summary>
        /// Creates a Matroska segment.
        /// </summary>
        public Segment(byte[] bytes)
            : this()
        {
            // Segment info, seek heads, tracks and clusters are told apart by ID. A repeated
            // segment info replaces the earlier one, and each array stays null when none of its
            // children appear, which VideoSource.ParseFile reports as an error.
            List<SeekHead> seekHeads = new List<SeekHead>();
            List<Track> tracks = new List<Track>();
            List<Cluster> clusters = new List<Cluster>();
            int index = 0;
            while (index < bytes.Length)
            {
                byte[] id = ReadId(bytes, index, out index);
                byte[] value = ReadValue(bytes, index, out index);
                if (Compare(id, SegmentInfo.EbmlId))
                {
                    SegmentInfo = new SegmentInfo(value);
                }
                else if (Compare(id, SeekHead.EbmlId))
                {
                    seekHeads.Add(new SeekHead(value));
                }
                else if (Compare(id, Track.EbmlId))
                {
                    tracks.Add(new Track(value));
                }
                else if (Compare(id, Cluster.EbmlId))
                {
                    clusters.Add(new Cluster(value));
                }
                else
                {
                    IceLink.Log.Warn("Unrecognized ID in MatroskaSegment: " + BitAssistant.GetHexString(id));
                }
            }
            if (seekHeads.Count > 0)
            {
                SeekHeads = seekHeads.ToArray();
            }
            if (tracks.Count > 0)
            {
                Tracks = tracks.ToArray();
            }
            if (clusters.Count > 0)
            {
                Clusters = clusters.ToArray();
            }
        }

        /// <summary>
        /// Gets the inner bytes, without the leading ID and length.
        /// </summary>
        /// <returns></returns>
        protected override byte[] GetInnerBytes()
        {
            // Children are written in a fixed order: info, seek heads, tracks, clusters. This
            // order does not depend on the order they were read in.
            ByteOutputStream bytes = new ByteOutputStream();
            if (SegmentInfo != null)
            {
                bytes.WriteBuffer(SegmentInfo.GetBytes());
            }
            if (SeekHeads != null)
            {
                foreach (SeekHead seekHead in SeekHeads)
                {
                    bytes.WriteBuffer(seekHead.GetBytes());
                }
            }
            if (Tracks != null)
            {
                foreach (Track track in Tracks)
                {
                    bytes.WriteBuffer(track.GetBytes());
                }
            }
            if (Clusters != null)
            {
                foreach (Cluster cluster in Clusters)
                {
                    bytes.WriteBuffer(cluster.GetBytes());
                }
            }
            return bytes.ToArray();
        }

        /// <summary>
        /// Merges the specified segment into the current segment.
        /// </summary>
        /// <param name="segment">The segment to merge.</param>
        public void Merge(Segment segment)
        {
            // A null segment is ignored. Otherwise each part is either adopted when this segment
            // lacks it or combined with this segment's own.
            if (segment != null)
            {
                if (SegmentInfo == null)
                {
                    SegmentInfo = segment.SegmentInfo;
                }
                else
                {
                    // Only checks that the timecode scales match, throwing if they differ. None of
                    // the other segment's info fields are copied.
                    SegmentInfo.Merge(segment.SegmentInfo);
                }

                if (SeekHeads == null)
                {
                    SeekHeads = segment.SeekHeads;
                }
                else
                {
                    if (segment.SeekHeads != null)
                    {
                        List<SeekHead> seekHeads = new List<SeekHead>();
                        seekHeads.AddRange(SeekHeads);
                        // Seek heads are concatenated as they are. Their positions are not
                        // adjusted for the merged layout.
                        seekHeads.AddRange(segment.SeekHeads);
                        SeekHeads = seekHeads.ToArray();
                    }
                }

                Dictionary<string, long> tracks1 = null;
                Dictionary<string, long> tracks2 = null;
                List<long> usedTrackUids = null;
                if (Tracks == null)
                {
                    // When this segment has no tracks, the other's are taken with their numbers
                    // unchanged. The maps stay null, so no cluster is renumbered later.
                    Tracks = segment.Tracks;
                }
                else
                {
                    if (segment.Tracks != null)
                    {
                        // Every track entry of both segments is renumbered from 1 upward, this
                        // segment's entries first. Example: numbers 1, 2 here and 1 there give
                        // maps {"1":1, "2":2} and {"1":3}.
                        long trackNumberIndex = 1;
                        tracks1 = new Dictionary<string, long>();
                        tracks2 = new Dictionary<string, long>();
                        usedTrackUids = new List<long>();
                        trackNumberIndex = UpdateTracks(Tracks, tracks1, trackNumberIndex, usedTrackUids);
                        trackNumberIndex = UpdateTracks(segment.Tracks, tracks2, trackNumberIndex, usedTrackUids);

                        // Tracks are paired by position. The other's track i has its entries
                        // appended to this segment's track i, and any tracks beyond this segment's
                        // count are added at the end.
                        List<Track> tracks = new List<Track>();
                        tracks.AddRange(Tracks);
                        int trackIndex = 0;
                        foreach (Track track in segment.Tracks)
                        {
                            if (trackIndex < Tracks.Length)
                            {
                                Tracks[trackIndex].Merge(track);
                            }
                            else
                            {
                                tracks.Add(track);
                            }
                            trackIndex++;
                        }
                        Tracks = tracks.ToArray();
                    }
                }

                if (Clusters == null)
                {
                    Clusters = segment.Clusters;
                    if (tracks2 != null && Clusters != null)
                    {
                        // Clusters taken from the other segment are remapped with its table so
                        // their blocks point at the renumbered entries.
                        UpdateClusters(Clusters, tracks2);
                    }
                }
                else
                {
                    if (segment.Clusters != null)
                    {
                        // Each side is remapped with its own table before the other's clusters are
                        // merged in. After combining, an old number alone would no longer show
                        // which segment a block came from.
                        if (tracks1 != null)
                        {
                            UpdateClusters(Clusters, tracks1);
                        }
                        if (tracks2 != null)
                        {
                            UpdateClusters(segment.Clusters, tracks2);
                        }

                        List<Cluster> clusters = new List<Cluster>();
                        clusters.AddRange(Clusters);
                        int clusterIndex = 0;
                        // Clusters are paired by position, the same way as tracks. Extra clusters
                        // from the other segment are appended.
                        foreach (Cluster cluster in segment.Clusters)
                        {
                            if (clusterIndex < Clusters.Length)
                            {
                                Clusters[clusterIndex].Merge(cluster);
                            }
                            else
                            {
                                clusters.Add(cluster);
                            }
                            clusterIndex++;
                        }
                        Clusters = clusters.ToArray();
                    }
                    else if (tracks1 != null)
                    {
                        // Even without incoming clusters, this segment's entries were renumbered,
                        // so its blocks must follow.
                        UpdateClusters(Clusters, tracks1);
                    }
                }
            }
        }

        /// <summary>
        /// Maps each entry's old number, as a string, to the next value of the running counter,
        /// writes the new number into the entry, and returns the counter for the next call. Within
        /// one segment, a repeated old number keeps only its last mapping.
        /// </summary>
        private long UpdateTracks(Track[] tracks,
                                  Dictionary<string, long> trackNumberMap,
                                  long trackNumberIndex,
                                  List<long> usedTrackUids)
        {
            foreach (Track track in tracks)
            {
                foreach (TrackEntry trackEntry in track.TrackEntries)
                {
                    trackNumberMap[trackEntry.TrackNumber.ToString()] = trackNumberIndex;
                    trackEntry.TrackNumber = trackNumberIndex;
                    trackNumberIndex++;
                    // A UID already used by any entry seen so far in this merge is replaced with
                    // random values until it is unique, so the merged tracks never share a UID.
                    while (usedTrackUids.Contains(trackEntry.TrackUid))
                    {
                        trackEntry.TrackUid = LockedRandomizer.NextLong();
                    }
                    usedTrackUids.Add(trackEntry.TrackUid);
                }
            }
            return trackNumberIndex;
        }

        /// <summary>
        /// Rewrites the track number of every block group block and simple block found in the map.
        /// Blocks whose number is not in the map, and groups without a block, are left unchanged.
        /// </summary>
        private void UpdateClusters(Cluster[] clusters,
                                    Dictionary<string, long> trackNumberMap)
        {
            foreach (Cluster cluster in clusters)
            {
                BlockGroup[] blockGroups = cluster.BlockGroups;
                if (blockGroups != null)
                {
                    foreach (BlockGroup blockGroup in blockGroups)
                    {
                        Block block = blockGroup.Block;
                        if (block != null)
                        {
                            long trackNumber = block.TrackNumber;
                            string trackNumberString = trackNumber.ToString();
                            if (trackNumberMap.ContainsKey(trackNumberString))
                            {
                                block.TrackNumber = trackNumberMap[trackNumberString];
                            }
                        }
                    }
                }
                SimpleBlock[] simpleBlocks = cluster.SimpleBlocks;
                if (simpleBlocks != null)
                {
                    foreach (SimpleBlock simpleBlock in simpleBlocks)
                    {
                        long trackNumber = simpleBlock.TrackNumber;
                        string trackNumberString = trackNumber.ToString();
                        if (trackNumberMap.ContainsKey(trackNumberString))
                        {
                            simpleBlock.TrackNumber = trackNumberMap[trackNumberString];
                        }
                    }
                }
            }
        }
    }

    /// <summary>
    /// EBML SegmentInfo element.
    /// </summary>
    [ComVisible(true)]
    public class SegmentInfo : Element
    {
        /// <summary>
        /// The element ID.
        /// </summary>
        public static byte[] EbmlId
        {
            get
            {
                return new byte[] { 0x15, 0x49, 0xA9, 0x66 };
            }
        }

        /// <summary>
        /// The element ID.
        /// </summary>
        public override byte[] Id
        {
            get
            {
                return SegmentInfo.EbmlId;
            }
        }

        /// <summary>
        /// A randomly generated unique ID for all segments in the media file.
        /// </summary>
        public Guid? SegmentUid { get; set; }

        /// <summary>
        /// The file name corresponding to SegmentUID.
        /// </summary>
        public string SegmentFilename { get; set; }

        /// <summary>
        /// A unique ID to identify the previous chained segment.
        /// </summary>
        public Guid? PrevUid { get; set; }

        /// <summary>
        /// A filename corresponding to PrevUID.
        /// </summary>
        public string PrevFilename { get; set; }

        /// <summary>
        /// A unique ID to identify the next chained segment.
        /// </summary>
        public Guid? NextUid { get; set; }

        /// <summary>
        /// A filename corresponding to NextUID.
        /// </summary>
        public string NextFilename { get; set; }

        /// <summary>
        /// Timecode scale in nanoseconds.
        /// </summary>
        public long TimecodeScale { get; set; }

        /// <summary>
        /// The default timecode scale.
        /// </summary>
        public static long DefaultTimecodeScale
        {
            get
            {
                // Nanoseconds per timecode unit, which makes one unit one millisecond.
                return 1000000;
            }
        }

        /// <summary>
        /// Duration of the segment.
        /// </summary>
        public float? Duration { get; set; }

        /// <summary>
        /// General name of the segment.
        /// </summary>
        public string Title { get; set; }

        /// <summary>
        /// Muxing application or library.
        /// </summary>
        public string MuxingApp { get; set; }

        /// <summary>
        /// Writing application.
        /// </summary>
        public string WritingApp { get; set; }

        /// <summary>
        /// Date of the origin of timecode.
        /// </summary>
        public DateTime? DateUtc { get; set; }

        /// <summary>
        /// IDs of the segment info children, used both to recognise them when reading and to tag
        /// them when writing.
        /// </summary>
        private static byte[] SegmentUidId = new byte[] { 0x73, 0xA4 };
        private static byte[] SegmentFilenameId = new byte[] { 0x73, 0x84 };
        private static byte[] PrevUidId = new byte[] { 0x3C, 0xB9, 0x23 };
        private static byte[] PrevFilenameId = new byte[] { 0x3C, 0x83, 0xAB };
        private static byte[] NextUidId = new byte[] { 0x3E, 0xB9, 0x23 };
        private static byte[] NextFilenameId = new byte[] { 0x3E, 0x83, 0xBB };
        private static byte[] TimecodeScaleId = new byte[] { 0x2A, 0xD7, 0xB1 };
        private static byte[] DurationId = new byte[] { 0x44, 0x89 };
        private static byte[] TitleId = new byte[] { 0x7B, 0xA9 };
        private static byte[] MuxingAppId = new byte[] { 0x4D, 0x80 };
        private static byte[] WritingAppId = new byte[] { 0x57, 0x41 };
        private static byte[] DateUtcId = new byte[] { 0x44, 0x61 };

        /// <summary>
        /// Creates a Matroska segment info.
        /// </summary>
        public SegmentInfo()
        {
            // Set before parsing, so a file without a timecode scale element keeps the default.
            TimecodeScale = DefaultTimecodeScale;
        }

        /// <summary>
        /// Creates a Matroska segment info.
        /// </summary>
        public SegmentInfo(byte[] bytes)
            : this()
        {
            int index = 0;
            while (index < bytes.Length)
            {
                byte[] id = ReadId(bytes, index, out index);
                byte[] value = ReadValue(bytes, index, out index);
                if (Compare(id, SegmentInfo.SegmentUidId))
                {
                    SegmentUid = ReadGuid(value);
                }
                else if (Compare(id, SegmentInfo.SegmentFilenameId))
                {
                    SegmentFilename = ReadUtf8(value);
                }
                else if (Compare(id, SegmentInfo.PrevUidId))
                {
                    PrevUid = ReadGuid(value);
                }
                else if (Compare(id, SegmentInfo.PrevFilenameId))
                {
                    PrevFilename = ReadUtf8(value);
                }
                else if (Compare(id, SegmentInfo.NextUidId))
                {
                    NextUid = ReadGuid(value);
                }
                else if (Compare(id, SegmentInfo.NextFilenameId))
                {
                    NextFilename = ReadUtf8(value);
                }
                else if (Compare(id, SegmentInfo.TimecodeScaleId))
                {
                    TimecodeScale = ReadUnsignedInteger(value);
                }
                else if (Compare(id, SegmentInfo.DurationId))
                {
                    Duration = ReadFloat(value);
                }
                else if (Compare(id, SegmentInfo.TitleId))
                {
                    Title = ReadUtf8(value);
                }
                else if (Compare(id, SegmentInfo.MuxingAppId))
                {
                    // MuxingApp uses ReadString, and GetInnerBytes writes it with WriteString,
                    // unlike the neighbouring text fields, which use the UTF-8 helpers. Reading
                    // and writing stay symmetric.
                    MuxingApp = ReadString(value);
                }
                else if (Compare(id, SegmentInfo.WritingAppId))
                {
                    WritingApp = ReadUtf8(value);
                }
                else if (Compare(id, SegmentInfo.DateUtcId))
                {
                    DateUtc = ReadDate(value);
                }
                else
                {
                    IceLink.Log.Warn("Unrecognized ID in MatroskaSegmentInfo: " + BitAssistant.GetHexString(id));
                }
            }
        }

        /// <summary>
        /// Gets the inner bytes, without the leading ID and length.
        /// </summary>
        /// <returns></returns>
        protected override byte[] GetInnerBytes()
        {
            ByteOutputStream bytes = new ByteOutputStream();
            // Optional fields are written only when set, so an info read from a file writes back
            // just the children it had, plus any later changes.
            if (SegmentUid != null)
            {
                WriteGuid((Guid)SegmentUid, SegmentInfo.SegmentUidId, bytes);
            }
            if (SegmentFilename != null)
            {
                WriteUtf8(SegmentFilename, SegmentInfo.SegmentFilenameId, bytes);
            }
            if (PrevUid != null)
            {
                WriteGuid((Guid)PrevUid, SegmentInfo.PrevUidId, bytes);
            }
            if (PrevFilename != null)
            {
                WriteUtf8(PrevFilename, SegmentInfo.PrevFilenameId, bytes);
            }
            if (NextUid != null)
            {
                WriteGuid((Guid)NextUid, SegmentInfo.NextUidId, bytes);
            }
            if (NextFilename != null)
            {
                WriteUtf8(NextFilename, SegmentInfo.NextFilenameId, bytes);
            }
            // The scale is left out when it equals the default, unless WriteDefaultValues asks for
            // it. Reading back restores the default through the constructor, so nothing is lost.
            if (WriteDefaultValues || TimecodeScale != DefaultTimecodeScale)
            {
                WriteUnsignedInteger(TimecodeScale, SegmentInfo.TimecodeScaleId, bytes);
            }
            if (Duration != null)
            {
                WriteFloat((float)Duration, SegmentInfo.DurationId, bytes);
            }
            if (Title != null)
            {
                WriteUtf8(Title, SegmentInfo.TitleId, bytes);
            }
            if (MuxingApp != null)
            {
                WriteString(MuxingApp, SegmentInfo.MuxingAppId, bytes);
            }
            if (WritingApp != null)
            {
                WriteUtf8(WritingApp, SegmentInfo.WritingAppId, bytes);
            }
            if (DateUtc != null)
            {
                WriteDate((DateTime)DateUtc, SegmentInfo.DateUtcId, bytes);
            }
            return bytes.ToArray();
        }

        /// <summary>
        /// Merges the specified segment info into the current segment info.
        /// </summary>
        /// <param name="segmentInfo">The segment info to merge.</param>
        public void Merge(SegmentInfo segmentInfo)
        {
            if (segmentInfo != null)
            {
                // Merging adds nothing to this info. It only rejects a scale mismatch, because
                // block timecodes from both segments are interpreted with this one scale.
                if (segmentInfo.TimecodeScale != TimecodeScale)
                {
                    throw new Exception("Could not merge segment infos. Timecode scales do not match.");
                }
            }
        }
    }

    /// <summary>
    /// EBML SimpleBlock element.
    /// </summary>
    [ComVisible(true)]
    public class SimpleBlock : Block
    {
        /// <summary>
        /// The element ID.
        /// </summary>
        public static byte[] EbmlId
        {
            get
            {
                // Single-byte ID. All parsing of the payload is left to the Block base
                // constructor.
                return new byte[] { 0xA3 };
            }
        }

        /// <summary>
        /// The element ID.
        /// </summary>
        public override byte[] Id
        {
            get
            {
                return SimpleBlock.EbmlId;
            }
        }

        /// <summary>
        /// Creates a Matroska simple block.
        /// </summary>
        public SimpleBlock()
        {
        }

        /// <summary>
        /// Creates a Matroska simple block.
        /// </summary>
        public SimpleBlock(byte[] bytes)
            : base(bytes)
        {
        }
    }

    /// <summary>
    /// EBML SimpleBlock flags.
    /// </summary>
    [ComVisible(true)]
    public class SimpleBlockFlags : BlockFlags
    {
        /// <summary>
        /// Keyframe.
        /// </summary>
        public static byte Keyframe
        {
            get
            {
                // Flag masks: keyframe is the highest bit of the flags byte and discardable the
                // lowest.
                return BitAssistant.CastByte(0x80);
            }
        }

        /// <summary>
        /// Discardable.
        /// </summary>
        public static byte Discardable
        {
            get
            {
                return 0x01;
            }
        }

        /// <summary>
        /// Creates Matroska block flags.
        /// </summary>
        public SimpleBlockFlags()
        {
        }
    }

    /// <summary>
    /// EBML Track element.
    /// </summary>
    [ComVisible(true)]
    public class Track : Element
    {
        /// <summary>
        /// The element ID.
        /// </summary>
        public static byte[] EbmlId
        {
            get
            {
                return new byte[] { 0x16, 0x54, 0xAE, 0x6B };
            }
        }

        /// <summary>
        /// The element ID.
        /// </summary>
        public override byte[] Id
        {
            get
            {
                return Track.EbmlId;
            }
        }

        /// <summary>
        /// The track entries.
        /// </summary>
        public TrackEntry[] TrackEntries { get; set; }

        /// <summary>
        /// Creates a Matroska track.
        /// </summary>
        public Track()
        {
        }

        /// <summary>
        /// Creates a Matroska track.
        /// </summary>
        public Track(byte[] bytes)
            : this()
        {
            // Every TrackEntry child is parsed. Other children are logged and skipped, and
            // TrackEntries stays null when no entry is found.
            List<TrackEntry> trackEntries = new List<TrackEntry>();
            int index = 0;
            while (index < bytes.Length)
            {
                byte[] id = ReadId(bytes, index, out index);
                byte[] value = ReadValue(bytes, index, out index);
                if (Compare(id, TrackEntry.EbmlId))
                {
                    trackEntries.Add(new TrackEntry(value));
                }
                else
                {
                    IceLink.Log.Warn("Unrecognized ID in MatroskaTrack: " + BitAssistant.GetHexString(id));
                }
            }
            if (trackEntries.Count > 0)
            {
                TrackEntries = trackEntries.ToArray();
            }
        }

        /// <summary>
        /// Gets the inner bytes, without the leading ID and length.
        /// </summary>
        /// <returns></returns>
        protected override byte[] GetInnerBytes()
        {
            // Entries are written in array order, so after a merge the appended entries follow
            // this track's own.
            ByteOutputStream bytes = new ByteOutputStream();
            if (TrackEntries != null)
            {
                foreach (TrackEntry trackEntry in TrackEntries)
                {
                    bytes.WriteBuffer(trackEntry.GetBytes());
                }
            }
            return bytes.ToArray();
        }

        /// <summary>
        /// Merges the specified track into the current track.
        /// </summary>
        /// <param name="track">The track to merge.</param>
        public void Merge(Track track)
        {
            if (track != null)
            {
                // The other track's entries are appended after this track's. Track numbers and
                // UIDs are not changed here, because Segment.Merge renumbers them before calling
                // this.
                List<TrackEntry> trackEntries = new List<TrackEntry>();
                trackEntries.AddRange(TrackEntries);
                trackEntries.AddRange(track.TrackEntries);
                TrackEntries = trackEntries.ToArray();
            }
        }
    }
}
