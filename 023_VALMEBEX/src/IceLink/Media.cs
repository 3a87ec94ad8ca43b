using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
	/// <summary>
	/// A media layout table. 
	/// </summary>
	[ComVisible(true)]
	public class LayoutTable
	{
		/// <summary>
		/// The number of columns in the table.
		/// </summary>
		public int ColumnCount { get; set; }

		/// <summary>
		/// The number of rows in the table.
		/// </summary>
		public int RowCount { get; set; }

		/// <summary>
		/// The width of each cell in the table.
		/// </summary>
		public int CellWidth { get; set; }

		/// <summary>
		/// The height of each cell in the table.
		/// </summary>
		public int CellHeight { get; set; }

		/// <summary>
		/// Creates a table using the specified parameters.
		/// </summary>
		public LayoutTable(int columnCount, int rowCount, int cellWidth, int cellHeight)
		{
			ColumnCount = columnCount;
			RowCount = rowCount;
			CellWidth = cellWidth;
			CellHeight = cellHeight;
		}
	}

	/// <summary>
	/// Represents a media layer. You can access the instance of any 
	/// IMedia object using its Media property.
	/// </summary>
	[ComVisible(true)]
	public abstract class Media<TAudioTrack, TVideoTrack> : MediaBase<TAudioTrack, TVideoTrack>
		where TAudioTrack : AudioTrack
		where TVideoTrack : VideoTrack
	{
		private List<TAudioTrack> _AudioTracks;
		private List<TVideoTrack> _VideoTracks;

		/// <summary>
		/// Returns true if this media is recording audio; otherwise, false.
		/// </summary>
		public bool IsRecordingAudio
		{
			get;
			protected set;
		}

		/// <summary>
		/// Returns true if this media is recording video; otherwise, false.
		/// </summary>
		public bool IsRecordingVideo
		{
			get;
			protected set;
		}

		/// <summary>
		/// Creates a new instance of this class.
		/// </summary>
		public Media()
		{
			_AudioTracks = CreateAudioTrackCollection();
			_VideoTracks = CreateVideoTrackCollection();
		}

		protected abstract List<TAudioTrack> CreateAudioTrackCollection();

		protected abstract List<TVideoTrack> CreateVideoTrackCollection();

		protected abstract TAudioTrack[] ArrayFromAudioTracks(List<TAudioTrack> tracks);

		protected abstract TVideoTrack[] ArrayFromVideoTracks(List<TVideoTrack> tracks);

		/// <summary>
		/// The primary audio tracks attached to this media layer.
		/// </summary>
		public override TAudioTrack[] AudioTracks
		{
			get
			{
				return ArrayFromAudioTracks(_AudioTracks);
			}
		}

		/// <summary>
		/// The primary video tracks attached to this media layer.
		/// </summary>
		public override TVideoTrack[] VideoTracks
		{
			get
			{
				return ArrayFromVideoTracks(_VideoTracks);
			}
		}

		/// <summary>
		/// The instantaneous video size of the primary video track, represented as pixel buffer size.
		/// </summary>
		public override Size VideoSize
		{
			get 
			{
				var videoTrack = VideoTrack;
				if (videoTrack != null)
				{
					return videoTrack.Size;
				}
				// With no video track, a 0 by 0 size is reported rather than null.
				return new Size(0, 0);
			}
		}

		/// <summary>
		/// Fired periodically when the size of the video track changes.
		/// </summary>
		public override event Action1<Size> OnVideoSize;

		/// <summary>
		/// Fired periodically for each audio frame sent on the primary audio track.
		/// </summary>
		public override event Action1<double> OnAudioLevel;

		/// <summary>
		/// Fired when the primary audio track has been destroyed.
		/// </summary>
		public override event Action0 OnAudioDestroyed;

		/// <summary>
		/// Fired when the primary video track has been destroyed.
		/// </summary>
		public override event Action0 OnVideoDestroyed;

		/// <summary>
		/// Grabs a video frame from the primary video track and returns a promise that is fulfilled
		/// with a video buffer containing the frame data when ready. If no video track exists, this
		/// method will return a rejected promise.
		/// </summary>
		public override Future<VideoBuffer> GrabVideoFrame()
		{
			var videoTrack = VideoTrack;
			if (videoTrack != null)
			{
				return videoTrack.GrabFrame();
			}
			// Without a video track, callers still get a Future, already rejected, so they handle
			// this case in their failure callback.
			var promise = new Promise<VideoBuffer>();
			promise.Reject(new Exception("No video track."));
			return promise;
		}

		/// <summary>
		/// Handlers are attached only when the list is empty, so OnAudioLevel and OnAudioDestroyed
		/// follow the first track added, which is also the primary AudioTrack. Tracks added later
		/// are stored but raise no media-level events.
		/// </summary>
		protected virtual void AddAudioTrack(TAudioTrack audioTrack)
		{
			if (audioTrack != null && _AudioTracks.Count == 0)
			{
				audioTrack.OnDestroyed += AudioTrack_OnDestroyed;
				audioTrack.OnPcmBuffer += AudioTrack_OnPcmBuffer;
			}
			_AudioTracks.Add(audioTrack);
		}

		/// <summary>
		/// Handlers are detached from any track removed, not only the primary; detaching a handler
		/// that was never attached has no effect.
		/// </summary>
		protected virtual bool RemoveAudioTrack(TAudioTrack audioTrack)
		{
			if (audioTrack != null)
			{
				audioTrack.OnDestroyed -= AudioTrack_OnDestroyed;
				audioTrack.OnPcmBuffer -= AudioTrack_OnPcmBuffer;
			}
			return _AudioTracks.Remove(audioTrack);
		}

		private void AudioTrack_OnDestroyed()
		{
			// Copy the delegate first so that a handler removed on another thread between the null
			// check and the call cannot cause a null invocation.
			var onAudioDestroyed = OnAudioDestroyed;
			if (onAudioDestroyed != null)
			{
				onAudioDestroyed();
			}
		}

		private void AudioTrack_OnPcmBuffer(AudioBuffer pcmBuffer)
		{
			var onAudioLevel = OnAudioLevel;
			if (onAudioLevel != null)
			{
				// One level is computed per PCM buffer, and only while someone is subscribed, so
				// buffers cost nothing extra when no one listens.
				onAudioLevel(pcmBuffer.CalculateLevel());
			}
		}

		/// <summary>
		/// Handlers are attached only when the list is empty, so OnVideoSize and OnVideoDestroyed
		/// follow the first track added, which is also the primary VideoTrack.
		/// </summary>
		protected virtual void AddVideoTrack(TVideoTrack videoTrack)
		{
			if (videoTrack != null && _VideoTracks.Count == 0)
			{
				videoTrack.OnDestroyed += VideoTrack_OnDestroyed;
				videoTrack.OnSize += VideoTrack_OnSize;
			}
			_VideoTracks.Add(videoTrack);
		}

		protected virtual bool RemoveVideoTrack(TVideoTrack videoTrack)
		{
			if (videoTrack != null)
			{
				videoTrack.OnDestroyed -= VideoTrack_OnDestroyed;
				videoTrack.OnSize -= VideoTrack_OnSize;
			}
			return _VideoTracks.Remove(videoTrack);
		}

		private void VideoTrack_OnDestroyed()
		{
			var onVideoDestroyed = OnVideoDestroyed;
			if (onVideoDestroyed != null)
			{
				onVideoDestroyed();
			}
		}

		private void VideoTrack_OnSize(Size size)
		{
			var onVideoSize = OnVideoSize;
			if (onVideoSize != null)
			{
				onVideoSize(size);
			}
		}

		/// <summary>
		/// Destroys the media. Only non-persistent tracks will be destroyed.
		/// </summary>
		public override void Destroy()
		{
			// Tracks marked Persistent are left running so they can outlive this media. Destroying
			// the primary track raises OnAudioDestroyed or OnVideoDestroyed through the handlers
			// attached when it was added.
			foreach (var audioTrack in AudioTracks)
			{
				if (!audioTrack.Persistent)
				{
					audioTrack.Destroy();
				}
			}
			foreach (var videoTrack in VideoTracks)
			{
				if (!videoTrack.Persistent)
				{
					videoTrack.Destroy();
				}
			}
		}
	}

	/// <summary>
	/// Represents a media layer. You can access the instance of any 
	/// IMedia object using its Media property.
	/// </summary>
	[ComVisible(true)]
	public abstract class MediaBase<TIAudioTrack, TIVideoTrack> : Dynamic, IMedia<TIAudioTrack, TIVideoTrack>
		where TIAudioTrack : IAudioTrack
		where TIVideoTrack : IVideoTrack
	{
		/// <summary>
		/// Creates a new instance of this class.
		/// </summary>
		public MediaBase()
		{
			// Every media gets a generated Id at construction; the public setter can replace it.
			Id = Utility.GenerateId();
		}

		/// <summary>
		/// The ID of this media.
		/// </summary>
		public string Id
		{
			get;
			set;
		}

		/// <summary>
		/// The audio tracks attached to this media layer.
		/// </summary>
		public abstract TIAudioTrack[] AudioTracks
		{
			get;
		}

		/// <summary>
		/// The video tracks attached to this media layer.
		/// </summary>
		public abstract TIVideoTrack[] VideoTracks
		{
			get;
		}

		/// <summary>
		/// The primary audio track attached to this media layer;
		/// </summary>
		public TIAudioTrack AudioTrack
		{
			get
			{
				return Utility.FirstOrDefault(AudioTracks);
			}
		}

		/// <summary>
		/// The primary video track attached to this media layer;
		/// </summary>
		public TIVideoTrack VideoTrack
		{
			get
			{
				return Utility.FirstOrDefault(VideoTracks);
			}
		}

		/// <summary>
		/// The audio gain of the primary audio track, in the range of 0.0 to infinity.
		/// </summary>
		public double AudioGain
		{
			get
			{
				var audioTrack = AudioTrack;
				if (audioTrack != null)
				{
					return audioTrack.Gain;
				}
				// With no audio track, the getters report neutral defaults (gain 1, volume 1, not
				// muted) and the setters discard the value.
				return 1;
			}
			set
			{
				var audioTrack = AudioTrack;
				if (audioTrack != null)
				{
					audioTrack.Gain = value;
				}
			}
		}

		/// <summary>
		/// The audio volume of the primary audio track, in the range of 0.0 to 1.0.
		/// </summary>
		public double AudioVolume
		{
			get
			{
				var audioTrack = AudioTrack;
				if (audioTrack != null)
				{
					return audioTrack.Volume;
				}
				return 1;
			}
			set
			{
				var audioTrack = AudioTrack;
				if (audioTrack != null)
				{
					audioTrack.Volume = value;
				}
			}
		}

		/// <summary>
		/// Determines whether or not the primary audio track attached to this
		/// media layer is muted.
		/// </summary>
		public bool AudioMuted
		{
			get
			{
				var audioTrack = AudioTrack;
				if (audioTrack != null)
				{
					return audioTrack.Muted;
				}
				return false;
			}
			set
			{
				var audioTrack = AudioTrack;
				if (audioTrack != null)
				{
					audioTrack.Muted = value;
				}
			}
		}

		/// <summary>
		/// Determines whether or not the primary video track attached to this
		/// media layer is muted.
		/// </summary>
		public bool VideoMuted
		{
			get
			{
				var videoTrack = VideoTrack;
				if (videoTrack != null)
				{
					return videoTrack.Muted;
				}
				return false;
			}
			set
			{
				var videoTrack = VideoTrack;
				if (videoTrack != null)
				{
					videoTrack.Muted = value;
				}
			}
		}

		/// <summary>
		/// The instantaneous video size of the primary video track, represented as pixel buffer size.
		/// </summary>
		public abstract Size VideoSize
		{
			get;
		}

		/// <summary>
		/// Fired periodically when the size of the video track changes.
		/// </summary>
		public abstract event Action1<Size> OnVideoSize;

		/// <summary>
		/// Grabs a video frame from the primary video track and returns a promise that is fulfilled
		/// with a video buffer containing the frame data when ready. If no video track exists, this
		/// method will return a rejected promise.
		/// </summary>
		public abstract Future<VideoBuffer> GrabVideoFrame();

		/// <summary>
		/// Fired periodically for each audio frame sent on the primary audio track.
		/// </summary>
		public abstract event Action1<double> OnAudioLevel;

		/// <summary>
		/// Fired when the primary audio track has been destroyed.
		/// </summary>
		public abstract event Action0 OnAudioDestroyed;

		/// <summary>
		/// Fired when the primary video track has been destroyed.
		/// </summary>
		public abstract event Action0 OnVideoDestroyed;

		/// <summary>
		/// Destroys the media.
		/// </summary>
		public abstract void Destroy();
	}

	/// <summary>
	/// Represents related buffers of media.
	/// </summary>
	[ComVisible(true)]
	public abstract class MediaBuffer<TFormat, TBuffer> : Dynamic
		where TFormat : MediaFormat<TFormat>
		where TBuffer : MediaBuffer<TFormat, TBuffer>
	{
		private DataBuffer[] _DataBuffers;

		private TFormat _Format;

		/// <summary>
		/// Creates a new instance of this class.
		/// </summary>
		protected MediaBuffer()
		{
		}

		/// <summary>
		/// Creates a new instance of this class.
		/// </summary>
		protected MediaBuffer(DataBuffer dataBuffer, TFormat format)
		{
			DataBuffer = dataBuffer;
			Format = format;
		}

		/// <summary>
		/// Creates a new instance of this class.
		/// </summary>
		protected MediaBuffer(DataBuffer[] dataBuffers, TFormat format)
		{
			DataBuffers = dataBuffers;
			Format = format;
		}

		/// <summary>
		/// Returns true if this buffer has been muted; otherwise, false.
		/// </summary>
		public abstract bool IsMuted
		{
			get;
		}

		/// <summary>
		/// Mutes this buffer.
		/// </summary>
		/// <returns>True if the mute was successful; otherwise, false.</returns>
		public abstract bool Mute();

		/// <summary>
		/// The RTP packet header.
		/// </summary>
		public RtpPacketHeader RtpHeader
		{
			get
			{
				return Utility.FirstOrDefault(RtpHeaders);
			}
			set
			{
				// Setting null clears all headers; any other value replaces the array with a
				// single header.
				RtpHeaders = value == null ? null : new RtpPacketHeader[] { value };
			}
		}

		/// <summary>
		/// The RTP packet headers.
		/// </summary>
		public RtpPacketHeader[] RtpHeaders
		{
			get;
			set;
		}

		/// <summary>
		/// The unique identifier for the client or server that produced this buffer.
		/// </summary>
		public string SourceId
		{
			get;
			set;
		}

		/// <summary>
		/// Footprint, in bytes, of this buffer.
		/// </summary>
		public int Footprint
		{
			// DataBuffers must have been set, since the parameterless constructor leaves it null.
			// Example: buffers of 1200 and 300 bytes give a footprint of 1500.
			get
			{
				var footprint = 0;
				foreach (var buffer in DataBuffers)
				{
					footprint += buffer.Length;
				}
				return footprint;
			}
		}

		/// <summary>
		/// The data portion of the buffer.
		/// </summary>
		public DataBuffer DataBuffer
		{
			get
			{
				return Utility.FirstOrDefault(DataBuffers);
			}
			set
			{
				if (value == null)
				{
					throw new Exception("Data buffer cannot be null.");
				}
				// Assigning one buffer replaces the whole array, dropping any other data buffers.
				_DataBuffers = new DataBuffer[] { value };
			}
		}

		/// <summary>
		/// The data portions of the buffer.
		/// </summary>
		public DataBuffer[] DataBuffers
		{
			get
			{
				return _DataBuffers;
			}
			set
			{
				if (value == null)
				{
					throw new Exception("Data buffers cannot be null.");
				}
				_DataBuffers = value;
			}
		}

		/// <summary>
		/// The sequence number returned by the codec.
		/// </summary>
		public long SequenceNumber
		{
			get
			{
				// Null means no sequence number and yields -1. An array must then hold at least
				// one element, since an empty one throws here.
				var sequenceNumbers = SequenceNumbers;
				if (sequenceNumbers == null)
				{
					return -1;
				}
				return sequenceNumbers[0];
			}
			set
			{
				SequenceNumbers = new long[] { value };
			}
		}

		/// <summary>
		/// The last sequence number returned by the codec.
		/// </summary>
		public long LastSequenceNumber
		{
			get
			{
				// This returns the final element, so for {10, 11, 12} it is 12; a single-element
				// array gives the same value as SequenceNumber.
				var sequenceNumbers = SequenceNumbers;
				if (sequenceNumbers == null)
				{
					return -1;
				}
				return sequenceNumbers[sequenceNumbers.Length - 1];
			}
		}

		/// <summary>
		/// The sequence numbers returned by the codec.
		/// </summary>
		public long[] SequenceNumbers
		{
			get;
			set;
		}

		/// <summary>
		/// The RTP sequence number produced by the codec.
		/// </summary>
		public int RtpSequenceNumber
		{
			get
			{
				var rtpSequenceNumbers = RtpSequenceNumbers;
				if (rtpSequenceNumbers == null)
				{
					return -1;
				}
				return rtpSequenceNumbers[0];
			}
		}

		/// <summary>
		/// The RTP sequence numbers produced by the codec.
		/// </summary>
		public int[] RtpSequenceNumbers
		{
			get
			{
				var rtpHeaders = RtpHeaders;
				if (rtpHeaders == null)
				{
					return null;
				}
				var rtpSequenceNumbers = new int[rtpHeaders.Length];
				for (var i = 0; i < rtpSequenceNumbers.Length; i++)
				{
					// A null header yields -1 at that position, so the result always has one entry
					// per header at the same index.
					if (rtpHeaders[i] == null)
					{
						rtpSequenceNumbers[i] = -1;
					}
					else
					{
						rtpSequenceNumbers[i] = rtpHeaders[i].SequenceNumber;
					}
				}
				return rtpSequenceNumbers;
			}
		}

		/// <summary>
		/// The media format of this buffer.
		/// </summary>
		public TFormat Format
		{
			get
			{
				return _Format;
			}
			set
			{
				if (value == null)
				{
					throw new Exception("Format cannot be null.");
				}
				_Format = value;
			}
		}

		/// <summary>
		/// True if this buffer was created from FEC; otherwise, false.
		/// </summary>
		public bool RecoveredByFec
		{
			get;
			set;
		}

		protected abstract TBuffer CreateInstance();

		/// <summary>
		/// Indicates if this buffer represents an RTP packet ready for transport.
		/// </summary>
		internal virtual bool IsPacketized
		{
			get
			{
				return false;
			}
		}

		/// <summary>
		/// Clones this buffer.
		/// </summary>
		public virtual TBuffer Clone()
		{
			// The DataBuffers and SequenceNumbers arrays are shared with the clone, not copied,
			// while headers and the format are cloned. The clone therefore uses the same data
			// memory, and Keep or Free on either affects the same reference counts.
			var buffer = CreateInstance();
			buffer.DataBuffers = DataBuffers;
			buffer.SequenceNumbers = SequenceNumbers;
			if (RtpHeaders != null)
			{
				buffer.RtpHeaders = new RtpPacketHeader[RtpHeaders.Length];
				for (var i = 0; i < buffer.RtpHeaders.Length; i++)
				{
					// Null header entries stay null in the clone, which keeps the indexes aligned.
					if (RtpHeaders[i] != null)
					{
						buffer.RtpHeaders[i] = RtpHeaders[i].Clone();
					}
				}
			}
			buffer.Format = Format.Clone();
			return buffer;
		}

		public override string ToString()
		{
			return Format.ToString();
		}

		/// <summary>
		/// Increments the reference counter for this buffer.
		/// </summary>
		public TBuffer Keep()
		{
			// Returning this as TBuffer lets callers chain the call, for example buffer.Keep()
			// when passing it on.
			foreach (var buffer in DataBuffers)
			{
				buffer.Keep();
			}
			return (TBuffer)this;
		}

		/// <summary>
		/// Increments the reference counter for this buffer, ignoring any errors.
		/// </summary>
		public bool TryKeep()
		{
			// If a Keep fails partway, buffers already kept are not released, so their counts stay
			// incremented.
			try
			{
				foreach (var buffer in DataBuffers)
				{
					buffer.Keep();
				}
				return true;
			}
			catch
			{
				return false;
			}
		}

		/// <summary>
		/// Free all the memory associated with this buffer.
		/// </summary>
		public TBuffer Free()
		{
			// Each data buffer is freed once per call; this balances one earlier Keep on each of
			// them.
			foreach (var buffer in DataBuffers)
			{
				buffer.Free();
			}
			return (TBuffer)this;
		}
	}

	/// <summary>
	/// A simple collection used to group instances of MediaBuffer, that are most convenient when returned
	/// from a method in the system.
	/// </summary>
	[ComVisible(true)]
	public abstract class MediaBufferCollection<TBuffer, TBufferCollection, TFormat> : Collection<TBuffer, TBufferCollection>
		where TBuffer : MediaBuffer<TFormat, TBuffer>
		where TBufferCollection : MediaBufferCollection<TBuffer, TBufferCollection, TFormat>
		where TFormat : MediaFormat<TFormat>
	{
	}
}
