using System;
using System.Collections.Generic;
namespace VALMEBEX.IceLink {
    [System.Runtime.InteropServices.ComVisible(true)]
    public abstract class MediaFormatCollection<TFormat, TFormatCollection> : Collection<TFormat, TFormatCollection> where TFormat : MediaFormat<TFormat> where TFormatCollection : MediaFormatCollection<TFormat, TFormatCollection> {
        /// <summary>
        /// Looks up a format by its registered payload type, passed as the decimal string the cache
        /// uses as its key (payload type 96 is found under "96"). Only formats added through
        /// AddSuccess with a non-negative payload type are in the cache, so any other key yields
        /// default(TFormat).
        /// </summary>
        internal TFormat GetByPayloadType(string payloadType) {
            TFormat foundFormat = default(TFormat);
            lock (_PayloadTypeLookupLock) {
                if (_PayloadTypeLookup.TryGetValue(payloadType, out foundFormat)) {
                    return foundFormat;
                }
            }
            return default(TFormat);
        }
        /// <summary>
        /// Writes through the indexer, so a later format with the same payload type replaces the
        /// earlier entry instead of throwing on a duplicate key.
        /// </summary>
        private void CachePayloadType(string payloadType, TFormat format) {
            lock (_PayloadTypeLookupLock) {
                _PayloadTypeLookup[payloadType] = format;
            }
        }
        private void UncachePayloadType(string payloadType) {
            lock (_PayloadTypeLookupLock) {
                _PayloadTypeLookup.Remove(payloadType);
            }
        }
        /// <summary>
        /// Payload-type cache kept in step with the collection by AddSuccess and RemoveSuccess, and
        /// guarded by its own lock object separate from the one the equivalence scans use.
        /// </summary>
        private Dictionary<string, TFormat> _PayloadTypeLookup = new Dictionary<string, TFormat>();
        private object _PayloadTypeLookupLock = new object();
        /// <summary>
        /// Linear scan over Values under _EquivalenceLookup; the first stored format that reports
        /// equivalence to the argument ends the scan.
        /// </summary>
        public bool HasEquivalent(TFormat format) {
            lock (_EquivalenceLookup) {
                foreach (TFormat value in Values) {
                    if (value.IsEquivalent(format)) {
                        return true;
                    }
                }
            }
            return false;
        }
        /// <summary>
        /// Calls IsCompatible on each stored value with the argument, whereas GetCompatible and
        /// GetCompatibles call it on the argument with each stored value.
        /// </summary>
        public bool HasCompatible(TFormat format) {
            lock (_EquivalenceLookup) {
                foreach (TFormat value in Values) {
                    if (value.IsCompatible(format)) {
                        return true;
                    }
                }
            }
            return false;
        }
        /// <summary>
        /// Returns the first stored format, in Values order, that is equivalent to the argument, or
        /// default(TFormat) when none is.
        /// </summary>
        public TFormat GetEquivalent(TFormat format) {
            lock (_EquivalenceLookup) {
                foreach (TFormat value in Values) {
                    if (value.IsEquivalent(format)) {
                        return value;
                    }
                }
            }
            return default(TFormat);
        }
        public TFormat GetCompatible(TFormat format) {
            lock (_EquivalenceLookup) {
                foreach (TFormat value in Values) {
                    if (format.IsCompatible(value)) {
                        return value;
                    }
                }
            }
            return default(TFormat);
        }
        /// <summary>
        /// Collects every stored format the argument is compatible with into a fresh collection
        /// from CreateCollection and returns that collection's Values, so the caller gets an array
        /// apart from this collection.
        /// </summary>
        public TFormat[] GetCompatibles(TFormat format) {
            var result = CreateCollection();
            lock (_EquivalenceLookup) {
                foreach (TFormat value in Values) {
                    if (format.IsCompatible(value)) {
                        result.Add(value);
                    }
                }
            }
            return result.Values;
        }
        /// <summary>
        /// Same scan as GetEquivalent(TFormat), but the flag is passed on to IsEquivalent, letting
        /// a packetized and a non-packetized form of the same format match.
        /// </summary>
        public TFormat GetEquivalent(TFormat format, bool ignoreIsPacketized) {
            lock (_EquivalenceLookup) {
                foreach (TFormat value in Values) {
                    if (value.IsEquivalent(format, ignoreIsPacketized)) {
                        return value;
                    }
                }
            }
            return default(TFormat);
        }
        private object _EquivalenceLookup = new object();
        /// <summary>
        /// Runs the base add first, then caches the format under its payload type; a negative
        /// RegisteredPayloadType is left out of the cache.
        /// </summary>
        protected override void AddSuccess(TFormat value) {
            base.AddSuccess(value);
            if (value.RegisteredPayloadType >= 0) {
                CachePayloadType(value.RegisteredPayloadType.ToString(), value);
            }
        }
        /// <summary>
        /// Mirrors AddSuccess: the cache entry is dropped by payload-type key after the base
        /// removal.
        /// </summary>
        protected override void RemoveSuccess(TFormat value) {
            base.RemoveSuccess(value);
            if (value.RegisteredPayloadType >= 0) {
                UncachePayloadType(value.RegisteredPayloadType.ToString());
            }
        }
    }
    [System.Runtime.InteropServices.ComVisible(true)]
    public abstract class MediaFrame<TBuffer, TBufferCollection, TFormat, TFrame> : Dynamic where TBuffer : MediaBuffer<TFormat, TBuffer> where TBufferCollection : MediaBufferCollection<TBuffer, TBufferCollection, TFormat> where TFormat : MediaFormat<TFormat> where TFrame : MediaFrame<TBuffer, TBufferCollection, TFormat, TFrame> {
        /// <summary>
        /// Created once in Initialize; every buffer accessor and mutator below goes through this
        /// collection.
        /// </summary>
        private TBufferCollection _Buffers;
        protected abstract TBufferCollection CreateMediaBufferCollection();
        public abstract TFrame CreateInstance();
        public long SynchronizationSource { get; set; }
        public string Mid { get; set; }
        public string RtpStreamId { get; set; }
        public string RepairedRtpStreamId { get; set; }
        public long[] ContributingSources { get; set; }
        public long SystemTimestamp { get; set; }
        /// <summary>
        /// Kept as an alias of SystemTimestamp that logs a warning on each get and set.
        /// </summary>
        [Obsolete]
        public long NtpTimestampTicks { 
            get {
                _log.Warn("Getting the value of NtpTimestampTicks is deprecated. Use SystemTimestamp instead.");
                return SystemTimestamp;
            }
            set {
                _log.Warn("Setting the value of NtpTimestampTicks is deprecated. Use SystemTimestamp instead.");
                SystemTimestamp = value;
            }
         }
        public long Timestamp { get; set; }
        public long NetworkSystemTimestamp { get; set; }
        public long TransportSystemTimestamp { get; set; }
        public long RtpTimestamp { get; set; }
        public long SequenceNumber { get; set; }
        public int RtpSequenceNumber { get; set; }
        public bool Synchronized { get; set; }
        /// <summary>
        /// Sum of the Footprint of every buffer in the frame; 0 when the frame has no buffers.
        /// </summary>
        public int Footprint {
            get {
                int total = 0;
                foreach (TBuffer buffer in Buffers) {
                    total += buffer.Footprint;
                }
                return total;
            }
        }
        public MediaFrame() {
            Initialize();
        }
        public MediaFrame(TBuffer buffer) {
            Initialize();
            AddBuffer(buffer);
        }
        public MediaFrame(TBuffer[] buffers) {
            Initialize();
            AddBuffers(buffers);
        }
        /// <summary>
        /// Sets each numeric timestamp and sequence field to -1, which UpdateTimestamp treats as
        /// unset for RtpTimestamp, and builds the buffer collection before any constructor adds
        /// buffers.
        /// </summary>
        private void Initialize() {
            SynchronizationSource = -1;
            SystemTimestamp = -1;
            Timestamp = -1;
            NetworkSystemTimestamp = -1;
            TransportSystemTimestamp = -1;
            RtpTimestamp = -1;
            SequenceNumber = -1;
            RtpSequenceNumber = -1;
            _Buffers = CreateMediaBufferCollection();
        }
        public TBuffer[] Buffers {
            get { return _Buffers.Values; }
            set { _Buffers.Replace(value); }
        }
        public TBuffer Buffer {
            get { return _Buffers.Value; }
            set { _Buffers.Value = value; }
        }
        /// <summary>
        /// Reads the final element of Values; on a frame with no buffers the index is -1 and the
        /// array access throws IndexOutOfRangeException.
        /// </summary>
        public TBuffer LastBuffer {
            get { return _Buffers.Values[_Buffers.Values.Length - 1]; }
        }
        public void AddBuffer(TBuffer buffer) {
            _Buffers.Add(buffer);
        }
        public void RemoveBuffer(TBuffer buffer) {
            _Buffers.Remove(buffer);
        }
        public void AddBuffers(TBuffer[] buffers) {
            _Buffers.AddMany(buffers);
        }
        public void RemoveBuffers(TBuffer[] buffers) {
            _Buffers.RemoveMany(buffers);
        }
        public void RemoveBuffers() {
            _Buffers.RemoveAll();
        }
        /// <summary>
        /// Scans Buffers from the end backwards, so the buffer nearest the end whose format name
        /// matches, ignoring case, is returned; default(TBuffer) if none.
        /// </summary>
        public TBuffer GetBuffer(string formatName) {
            TBuffer[] buffers = Buffers;
            for (int i = buffers.Length - 1; i >= 0; i--) {
                TBuffer buffer = buffers[i];
                if (buffer.Format.Name.Equals(formatName, StringComparison.OrdinalIgnoreCase)) {
                    return buffer;
                }
            }
            return default(TBuffer);
        }
        public TBuffer GetBuffer(TFormat format) {
            TBuffer[] buffers = Buffers;
            for (int i = buffers.Length - 1; i >= 0; i--) {
                TBuffer buffer = buffers[i];
                if (buffer.Format.IsCompatible(format)) {
                    return buffer;
                }
            }
            return default(TBuffer);
        }
        /// <summary>
        /// Backward scan matching both the source id, compared with string equality, and format
        /// compatibility.
        /// </summary>
        public TBuffer GetBuffer(TFormat format, string sourceId) {
            TBuffer[] buffers = Buffers;
            for (int i = buffers.Length - 1; i >= 0; i--) {
                TBuffer buffer = buffers[i];
                if (buffer.SourceId == sourceId && buffer.Format.IsCompatible(format)) {
                    return buffer;
                }
            }
            return default(TBuffer);
        }
        public TBuffer GetBuffer(bool isPacketized) {
            TBuffer[] buffers = Buffers;
            for (int i = buffers.Length - 1; i >= 0; i--) {
                TBuffer buffer = buffers[i];
                if (buffer.Format.IsPacketized == isPacketized) {
                    return buffer;
                }
            }
            return default(TBuffer);
        }
        /// <summary>
        /// Selects by the packetized and encrypted flags of the buffer format, again preferring the
        /// buffer nearest the end.
        /// </summary>
        public TBuffer GetBuffer(bool isPacketized, bool isEncrypted) {
            TBuffer[] buffers = Buffers;
            for (int i = buffers.Length - 1; i >= 0; i--) {
                TBuffer buffer = buffers[i];
                if (buffer.Format.IsPacketized == isPacketized && buffer.Format.IsEncrypted == isEncrypted) {
                    return buffer;
                }
            }
            return default(TBuffer);
        }
        /// <summary>
        /// True when GetBuffer(format) finds a buffer, i.e. any buffer's format is compatible with
        /// the argument.
        /// </summary>
        public bool HasBuffer(TFormat format) {
            return GetBuffer(format) != null;
        }
        public bool HasBuffer(TFormat format, string sourceId) {
            return GetBuffer(format, sourceId) != null;
        }
        /// <summary>
        /// Buffers are cloned one by one, but ContributingSources is an array, so the copy shares
        /// the same array instance with this frame.
        /// </summary>
        public virtual TFrame Clone() {
            TFrame c = CreateInstance();
            c.DynamicProperties = DynamicProperties;
            for (int i = 0; i < Buffers.Length; i++) {
                c.AddBuffer(Buffers[i].Clone());
            }
            c.SynchronizationSource = SynchronizationSource;
            c.ContributingSources = ContributingSources;
            c.SystemTimestamp = SystemTimestamp;
            c.Timestamp = Timestamp;
            c.NetworkSystemTimestamp = NetworkSystemTimestamp;
            c.TransportSystemTimestamp = TransportSystemTimestamp;
            c.RtpTimestamp = RtpTimestamp;
            c.SequenceNumber = SequenceNumber;
            c.RtpSequenceNumber = RtpSequenceNumber;
            c.Synchronized = Synchronized;
            c.Mid = Mid;
            c.RtpStreamId = RtpStreamId;
            c.RepairedRtpStreamId = RepairedRtpStreamId;
            return c;
        }
        /// <summary>
        /// Calls Keep on every buffer and returns this frame so calls can be chained.
        /// </summary>
        public TFrame Keep() {
            foreach (TBuffer buffer in Buffers) {
                buffer.Keep();
            }
            return (TFrame)this;
        }
        /// <summary>
        /// Counterpart of Keep: calls Free on every buffer and returns this frame.
        /// </summary>
        public TFrame Free() {
            foreach (TBuffer buffer in Buffers) {
                buffer.Free();
            }
            return (TFrame)this;
        }
        /// <summary>
        /// Rescales the offsets from the given bases between clock rates with integer division.
        /// Example: baseTimestamp 1000, Timestamp 1480, input 48000, output 90000 gives offset 480,
        /// then 480 * 90000 / 48000 = 900, so Timestamp becomes 1900.
        /// </summary>
        public void UpdateTimestamp(long baseTimestamp, long baseRtpTimestamp, int inputClockRate, int outputClockRate) {
            long oldTimestamp = Timestamp - baseTimestamp;
            Timestamp = baseTimestamp + ((oldTimestamp * outputClockRate) / inputClockRate);
            // RtpTimestamp is rescaled only when both it and its base are set, i.e. not -1;
            // Timestamp above has no such check.
            if (RtpTimestamp != -1 && baseRtpTimestamp != -1) {
                long oldRtpTimestamp = RtpTimestamp - baseRtpTimestamp;
                long uncappedRtpTimestamp = baseRtpTimestamp + ((oldRtpTimestamp * outputClockRate) / inputClockRate);
                // Wraps into the 32-bit RTP range: an uncapped value of 4294967396 (2^32 + 100)
                // becomes 100.
                RtpTimestamp = uncappedRtpTimestamp % (1L << 32);
            }
        }
        /// <summary>
        /// Converts a media-clock offset to system ticks, multiplying before dividing to keep
        /// precision; with clockRate 90000, a timestamp 90000 past baseTimestamp adds exactly
        /// Constants.TicksPerSecond to baseSystemTimestamp.
        /// </summary>
        public static long CalculateSystemTimestamp(long baseSystemTimestamp, long timestamp, int clockRate, long baseTimestamp) {
            return baseSystemTimestamp + ((timestamp - baseTimestamp) * Constants.TicksPerSecond / clockRate);
        }
        public static long CalculateTimestamp(long baseSystemTimestamp, long systemTimestamp, int clockRate) {
            return CalculateTimestamp(baseSystemTimestamp, systemTimestamp, clockRate, 0);
        }
        /// <summary>
        /// Inverse of CalculateSystemTimestamp: a tick offset of Constants.TicksPerSecond at
        /// clockRate 48000 adds 48000 to baseTimestamp.
        /// </summary>
        public static long CalculateTimestamp(long baseSystemTimestamp, long systemTimestamp, int clockRate, long baseTimestamp) {
            return baseTimestamp + ((systemTimestamp - baseSystemTimestamp) * clockRate / Constants.TicksPerSecond);
        }
        /// <summary>
        /// One logger shared by every constructed type, keyed by the open generic definition.
        /// </summary>
        private static ILog _log = Log.GetLogger(typeof(MediaFrame<,,,>));
    }
    [System.Runtime.InteropServices.ComVisible(true)]
    public abstract class MediaRecorder<TBuffer, TFormat> where TBuffer : MediaBuffer<TFormat, TBuffer> where TFormat : MediaFormat<TFormat> {
        protected FileStream File { get; set; }
        protected FileAssistant FileStream { get; set; }
        protected bool WasOpened { get; set; }
        public bool Opened {
            get { return WasOpened; }
        }
        private string _Path;
        public string Path {
            get { return _Path; }
        }
        private string _OpenPath;
        public string OpenPath {
            get { return _OpenPath; }
        }
        private TFormat _Format;
        public TFormat Format {
            get { return _Format; }
        }
        /// <summary>
        /// Only stores the requested path; no file is touched until Open.
        /// </summary>
        public MediaRecorder(string path) {
            _Path = path;
        }
        /// <summary>
        /// Chooses a path that does not exist yet, opens it for writing in little-endian mode, then
        /// lets the subclass write its header before the recorder counts as opened. Any exception
        /// is logged and leaves Opened false.
        /// </summary>
        public void Open() {
            try {
                File = new FileStream(Path);
                int attempt = 1;
                while (File.Exists()) {
                    // If "rec.mp4" exists, the loop tries "rec-1.mp4", "rec-2.mp4" and so on; a
                    // path with no dot gets the counter appended at the end with an empty
                    // extension.
                    int extensionIndex = Path.LastIndexOf(".");
                    string extension = extensionIndex >= 0 ? Path.Substring(extensionIndex) : string.Empty;
                    string basePath = Path.Substring(0, Path.Length - extension.Length);
                    File = new FileStream(string.Format("{0}-{1}{2}", basePath, attempt.ToString(), extension));
                    attempt++;
                }
                File.Open(FileStreamAccess.Write);
                // OpenPath holds the path actually opened, which differs from Path when a numbered
                // name was chosen.
                _OpenPath = File.Path;
                FileStream = new FileAssistant(File);
                FileStream.LittleEndian = true;
                DoWriteHeader();
                WasOpened = true;
            }
            catch (Exception ex) {
                Log.Error("Recorder cannot open file.", ex);
                WasOpened = false;
            }
        }
        /// <summary>
        /// DoUpdateHeader runs while the file is still open so the subclass can rewrite header
        /// fields once all data is written. WasOpened stays true, so a later Write reports that the
        /// file was closed; calling Close with no open file does nothing.
        /// </summary>
        public void Close() {
            if (File != null) {
                DoUpdateHeader();
                File.Close();
                File = null;
                _OpenPath = null;
            }
        }
        protected abstract bool DoWrite(TBuffer buffer, long presentationTimestamp);
        protected abstract void DoWriteHeader();
        protected abstract void DoUpdateHeader();
        /// <summary>
        /// Byte count, taken from DataBuffer lengths, that must be exceeded before the file is
        /// flushed.
        /// </summary>
        private int FlushEvery = 102400;
        /// <summary>
        /// Set from the first written buffer so timestamps passed to DoWrite start at 0.
        /// </summary>
        private long BasePresentationTimestamp = -1;
        private long WrittenSinceLastFlush = 0;
        /// <summary>
        /// Example: first call with presentationTimestamp 5000 sets the base, so DoWrite gets 0; a
        /// later call with 5033 passes 33.
        /// </summary>
        public bool Write(TBuffer buffer, long presentationTimestamp) {
            if (File != null) {
                if (BasePresentationTimestamp == -1) {
                    BasePresentationTimestamp = presentationTimestamp;
                }
                bool success = DoWrite(buffer, presentationTimestamp - BasePresentationTimestamp);
                if (success) {
                    // Only successful writes count toward the flush threshold; the file flushes
                    // once the total exceeds 102400 bytes and the counter restarts at 0.
                    WrittenSinceLastFlush += buffer.DataBuffer.Length;
                    if (WrittenSinceLastFlush > FlushEvery) {
                        File.Flush();
                        WrittenSinceLastFlush = 0;
                    }
                }
                return success;
            }
            else {
                // Without a file the message depends on WasOpened, telling a closed recorder apart
                // from one never opened or whose Open failed.
                string message = "Cannot write to " + _Path + ".";
                if (WasOpened) {
                    message += " The file was closed.";
                }
                else {
                    message += " The file must be opened first.";
                }
                Log.Error(message);
                return false;
            }
        }
    }
    [System.Runtime.InteropServices.ComVisible(true)]
    public abstract class MediaSinkBase : Dynamic {
        /// <summary>
        /// Identifier generated once per instance at construction and exposed read-only; ExternalId
        /// and Tag are left for callers to set.
        /// </summary>
        private string _Id = Utility.GenerateId();
        public string Id {
            get { return _Id; }
        }
        public string ExternalId { get; set; }
        public string Tag { get; set; }
        protected MediaSinkBase() {
        }
    }
    [System.Runtime.InteropServices.ComVisible(true)]
    public abstract class MediaSourceBase : Dynamic {
        private string _Id = Utility.GenerateId();
        public string Id {
            get { return _Id; }
        }
        public string ExternalId { get; set; }
        public string Tag { get; set; }
        protected MediaSourceBase() {
        }
        /// <summary>
        /// Start and Stop are asynchronous: each returns a Future that the subclass completes when
        /// the operation finishes.
        /// </summary>
        public abstract Future<object> Start();
        public abstract Future<object> Stop();
    }
}
