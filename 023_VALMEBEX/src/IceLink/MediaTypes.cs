/*
 * Concrete audio and video types that fill in the generic media base classes with audio or video
 * element types. AudioTrack keeps its elements in a list and hooks events only on the first
 * element: it forwards each PCM buffer and level when that element is an output, and start and
 * stop when it is a source. Gain and Volume read from the first sink or source found and write to
 * all of them. VideoStream wires its element arrays at construction and drops disabled codecs from
 * its format list. It builds formats from SDP attributes, copying the injected flag from connected
 * elements whose formats are equivalent. VideoBranch and LocalMedia only supply array conversions
 * and collection factories.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using VALMEBEX.IceLink.Sdp;
using VALMEBEX.IceLink.Sdp.Rtp;

namespace VALMEBEX.IceLink
{
	/// <summary>
	/// An audio track: a chain of audio elements.
	/// </summary>
	[ComVisible(true)]
	public class AudioTrack : MediaTrack<IAudioOutput, IAudioOutputCollection, IAudioInput, IAudioInputCollection, IAudioElement, AudioSource, AudioSink, AudioPipe, AudioTrack, AudioBranch, AudioFrame, AudioBuffer, AudioBufferCollection, AudioFormat>, IAudioTrack, IMediaTrack
	{
		/// <summary>
		/// Elements in the order added; the first one decides which events AddElement hooks.
		/// </summary>
		private List<IAudioElement> _Elements = new List<IAudioElement>();

		/// <summary>
		/// Raised after OnPcmBuffer with the value CalculateLevel gives for each PCM buffer from
		/// the first output.
		/// </summary>
		public event Action1<double> OnLevel;

		/// <summary>Raised with each PCM buffer of the track's first output.</summary>
		public event Action1<AudioBuffer> OnPcmBuffer;

		public override string Label
		{
			get { return "Audio Track"; }
		}

		public override IAudioElement[] Elements
		{
			// Returns a copy, so callers changing the array do not change the track.
			get { return _Elements.ToArray(); }
		}

		/// <summary>Gets or sets the gain of the track's sinks.</summary>
		public double Gain
		{
			// Reads the first sink in element order; with no sink the gain reads as 1.0, and
			// setting it then changes nothing.
			get
			{
				foreach (var element in _Elements)
				{
					var sink = element as AudioSink;
					if (sink != null)
					{
						return sink.Gain;
					}
				}
				return 1.0;
			}
			set
			{
				foreach (var element in _Elements)
				{
					var sink = element as AudioSink;
					if (sink != null)
					{
						sink.Gain = value;
					}
				}
			}
		}

		/// <summary>Gets or sets the volume of the track's sources.</summary>
		public double Volume
		{
			// The first source's volume, or 1.0 when the track has no source; the setter writes
			// every source, so after a set they all agree.
			get
			{
				foreach (var element in _Elements)
				{
					var source = element as AudioSource;
					if (source != null)
					{
						return source.Volume;
					}
				}
				return 1.0;
			}
			set
			{
				foreach (var element in _Elements)
				{
					var source = element as AudioSource;
					if (source != null)
					{
						source.Volume = value;
					}
				}
			}
		}

		public AudioTrack()
		{
		}

		/// <summary>
		/// A null array leaves the track empty; any other array, even an empty one, becomes a
		/// single AudioBranch element.
		/// </summary>
		public AudioTrack(AudioTrack[] tracks)
		{
			if (tracks != null)
			{
				AddElement(new AudioBranch(tracks));
			}
		}

		public AudioTrack(IAudioElement element)
		{
			if (element != null)
			{
				AddElement(element);
			}
		}

		protected override void AddElement(IAudioElement element)
		{
			// Only the element added to an empty track is hooked: if it is an output, each frame
			// it raises goes through RaiseLevel, while outputs added later are not watched.
			if (element is IAudioOutput && _Elements.Count == 0)
			{
				((IAudioOutput)element).OnRaiseFrame += RaiseLevel;
			}
			// Likewise only a source that is the first element drives OnStarted and OnStopped; a
			// track that begins with a pipe or branch raises neither through this hook.
			if (_Elements.Count == 0 && element is AudioSource)
			{
				((AudioSource)element).OnStateChange += Source_OnStateChange;
			}
			_Elements.Add(element);
		}

		private void RaiseLevel(AudioFrame frame)
		{
			// Frames that carry no buffer in the PCM format are skipped, so neither event fires
			// for them.
			var buffer = frame.GetBuffer(AudioFormat.PcmName);
			if (buffer == null)
			{
				return;
			}
			// Each handler is copied to a local before the null check, so one removed between the
			// check and the call is not read as null.
			var onPcmBuffer = OnPcmBuffer;
			if (onPcmBuffer != null)
			{
				onPcmBuffer(buffer);
			}
			var onLevel = OnLevel;
			if (onLevel != null)
			{
				onLevel(buffer.CalculateLevel());
			}
		}

		private void Source_OnStateChange(AudioSource source)
		{
			// States other than Started and Stopped are ignored.
			switch (source.State)
			{
				case MediaSourceState.Started:
					RaiseOnStarted();
					return;
				case MediaSourceState.Stopped:
					RaiseOnStopped();
					return;
			}
		}

		protected override IAudioOutput[] ArrayFromOutputs(List<IAudioOutput> outputs) { return outputs.ToArray(); }
		protected override IAudioInput[] ArrayFromInputs(List<IAudioInput> inputs) { return inputs.ToArray(); }
		protected override AudioSink[] ArrayFromSinks(List<AudioSink> sinks) { return sinks.ToArray(); }
		protected override AudioBranch BranchFromTracks(AudioTrack[] tracks) { return new AudioBranch(tracks); }
		/// <summary>
		/// These tests let the generic base sort elements by kind; an element can match more than
		/// one, for example a pipe that is both an input and an output.
		/// </summary>
		protected override bool IsBranch(IAudioElement element) { return element is AudioBranch; }
		protected override bool IsSource(IAudioElement element) { return element is AudioSource; }
		protected override bool IsPipe(IAudioElement element) { return element is AudioPipe; }
		protected override bool IsSink(IAudioElement element) { return element is AudioSink; }
		protected override bool IsStream(IAudioElement element) { return element is AudioStream; }
		protected override bool IsInput(IAudioElement element) { return element is IAudioInput; }
		protected override bool IsOutput(IAudioElement element) { return element is IAudioOutput; }
	}

	/// <summary>
	/// A branch of parallel video tracks.
	/// </summary>
	[ComVisible(true)]
	public class VideoBranch : MediaBranch<IVideoOutput, IVideoOutputCollection, IVideoInput, IVideoInputCollection, IVideoElement, VideoSource, VideoSink, VideoPipe, VideoTrack, VideoBranch, VideoFrame, VideoBuffer, VideoBufferCollection, VideoFormat>, IVideoElement
	{
		public override string Label
		{
			get { return "Video Branch"; }
		}

		/// <summary>
		/// The tracks go to the generic base; ArrayFromTracks lets it return them as a typed array.
		/// </summary>
		public VideoBranch(VideoTrack[] tracks)
			: base(tracks)
		{ }

		protected override VideoTrack[] ArrayFromTracks(List<VideoTrack> tracks)
		{
			return tracks.ToArray();
		}
	}

	/// <summary>
	/// Local media: the audio and video tracks that are sent.
	/// </summary>
	[ComVisible(true)]
	public class LocalMedia : Media<AudioTrack, VideoTrack>, IMedia<AudioTrack, VideoTrack>
	{
		/// <summary>
		/// The base creates its track lists through these factories and hands out arrays through
		/// the converters.
		/// </summary>
		protected override List<AudioTrack> CreateAudioTrackCollection() { return new List<AudioTrack>(); }
		protected override List<VideoTrack> CreateVideoTrackCollection() { return new List<VideoTrack>(); }
		protected override AudioTrack[] ArrayFromAudioTracks(List<AudioTrack> tracks) { return tracks.ToArray(); }
		protected override VideoTrack[] ArrayFromVideoTracks(List<VideoTrack> tracks) { return tracks.ToArray(); }
	}

	/// <summary>
	/// A video stream.
	/// </summary>
	[ComVisible(true)]
	public class VideoStream : MediaStream<IVideoOutput, IVideoOutputCollection, IVideoInput, IVideoInputCollection, IVideoElement, VideoSource, VideoSink, VideoPipe, VideoTrack, VideoBranch, VideoFrame, VideoBuffer, VideoBufferCollection, VideoFormat, VideoFormatCollection>, IVideoStream
	{
		/// <summary>
		/// When set, FormatArrayFromList leaves VP8 formats out; Vp9Disabled and H264Disabled work
		/// the same way for their codecs.
		/// </summary>
		public bool Vp8Disabled { get; set; }

		public bool Vp9Disabled { get; set; }

		public bool H264Disabled { get; set; }

		/// <summary>
		/// Passes an empty array rather than null, so a stream built with no elements still passes
		/// the check in the two-array constructor.
		/// </summary>
		public VideoStream()
			: this(new IVideoOutput[0])
		{
		}

		/// <summary>
		/// A null input becomes a null array, and with no outputs either the chain ends in the
		/// exception below.
		/// </summary>
		public VideoStream(IVideoOutput input)
			: this((input == null) ? (null) : (new IVideoOutput[] { input }))
		{
		}

		public VideoStream(IVideoOutput[] inputs)
			: this(inputs, (IVideoInput[])null)
		{
		}

		public VideoStream(IVideoInput output)
			: this((output == null) ? (null) : (new IVideoInput[] { output }))
		{
		}

		public VideoStream(IVideoInput[] outputs)
			: this((IVideoOutput[])null, outputs)
		{
		}

		public VideoStream(IVideoOutput input, IVideoInput output)
			: this((input == null) ? (null) : (new IVideoOutput[] { input }),
				(output == null) ? (null) : (new IVideoInput[] { output }))
		{
		}

		public VideoStream(VideoTrack localTrack)
			: this(localTrack, (VideoTrack)null)
		{
		}

		/// <summary>
		/// Tracks are unpacked to their outputs and inputs for wiring before LocalTrack and
		/// RemoteTrack are stored; if both are null the two-array constructor throws before these
		/// assignments run.
		/// </summary>
		public VideoStream(VideoTrack localTrack, VideoTrack remoteTrack)
			: this(
				(localTrack == null) ? (null) : (localTrack.Outputs),
				(remoteTrack == null) ? (null) : (remoteTrack.Inputs))
		{
			LocalTrack = localTrack;
			RemoteTrack = remoteTrack;
		}

		public VideoStream(LocalMedia localMedia)
			: this(localMedia, (RemoteMedia)null)
		{
		}

		public VideoStream(RemoteMedia remoteMedia)
			: this((LocalMedia)null, remoteMedia)
		{
		}

		/// <summary>
		/// LocalMedia and RemoteMedia are stored only after their video tracks have been wired
		/// through the track constructor.
		/// </summary>
		public VideoStream(LocalMedia localMedia, RemoteMedia remoteMedia)
			: this(
				(localMedia == null) ? (null) : (localMedia.VideoTrack),
				(remoteMedia == null) ? (null) : (remoteMedia.VideoTrack))
		{
			LocalMedia = localMedia;
			RemoteMedia = remoteMedia;
		}

		/// <summary>
		/// Every other constructor ends here: inputs are the elements that produce video for the
		/// stream and outputs those that consume it, each added only when not null.
		/// </summary>
		public VideoStream(IVideoOutput[] inputs, IVideoInput[] outputs)
			: base(StreamType.Video, new JitterConfig())
		{
			if (inputs == null && outputs == null)
			{
				throw new Exception("Cannot initialize video stream if no inputs and no outputs are provided.");
			}
			if (inputs != null)
			{
				AddInputs(inputs);
			}
			if (outputs != null)
			{
				AddOutputs(outputs);
			}
		}

		/// <summary>
		/// Orders the formats and leaves out the codecs that are disabled.
		/// </summary>
		protected override VideoFormat[] FormatArrayFromList(List<VideoFormat> formatList)
		{
			// Keeps the incoming order and drops each format whose codec flag is set; formats of
			// other codecs always pass.
			var formats = new List<VideoFormat>();
			foreach (var format in formatList)
			{
				if ((Vp8Disabled && format.IsVp8) || (Vp9Disabled && format.IsVp9) || (H264Disabled && format.IsH264))
				{
					continue;
				}
				formats.Add(format);
			}
			return formats.ToArray();
		}

		protected override IVideoInput[] InputArrayFromList(List<IVideoInput> inputList) { return inputList.ToArray(); }

		protected override IVideoOutput[] OutputArrayFromList(List<IVideoOutput> outputList) { return outputList.ToArray(); }

		protected override VideoFormat CreateFormat(MapAttribute attribute, FormatParametersAttribute formatParametersAttribute)
		{
			// The base format comes from the map attribute; fmtp values are applied only when it
			// is H.264.
			var format = CreateFormat(attribute.FormatName, attribute.ClockRate, attribute.FormatParameters, attribute.PayloadType);
			if (format != null && formatParametersAttribute != null && format.IsH264)
			{
				string value;
				if ((value = formatParametersAttribute.GetFormatSpecificParameter("packetization-mode")) != null)
				{
					format.PacketizationMode = value;
				}
				// profile-level-id must be exactly six characters: 42e01f gives Profile 42e0 and
				// Level 1f, and any other length leaves both unset.
				if ((value = formatParametersAttribute.GetFormatSpecificParameter("profile-level-id")) != null && value.Length == 6)
				{
					format.Profile = value.Substring(0, 4);
					format.Level = value.Substring(4, 2);
				}
			}
			return format;
		}

		protected override VideoFormat CreateFormat(string name, int clockRate, string parameters, int payloadType)
		{
			// Every format created here is marked packetized and carries the payload type it was
			// registered with.
			var format = new VideoFormat(name, clockRate);
			format.RegisteredPayloadType = payloadType;
			format.IsPacketized = true;
			// Each connected element with an equivalent format copies its IsInjected flag; the
			// loops never stop early, so the last match wins and outputs, checked after inputs,
			// override them.
			foreach (var input in Inputs)
			{
				var outputFormat = input.OutputFormat;
				if (outputFormat != null && outputFormat.IsEquivalent(format))
				{
					format.IsInjected = outputFormat.IsInjected;
				}
			}
			foreach (var output in Outputs)
			{
				var inputFormat = output.InputFormat;
				if (inputFormat != null && inputFormat.IsEquivalent(format))
				{
					format.IsInjected = inputFormat.IsInjected;
				}
			}
			return format;
		}

		protected override IVideoOutputCollection CreateOutputCollection(IVideoInput input) { return new IVideoOutputCollection(input); }

		protected override IVideoInputCollection CreateInputCollection(IVideoOutput output) { return new IVideoInputCollection(output); }

		protected override VideoFormatCollection CreateMediaFormatCollection() { return new VideoFormatCollection(); }

		protected override VideoFormat CreateRedFormat()
		{
			// RED and ULPFEC formats are both created with a 90000 clock rate.
			return new VideoFormat(VideoFormat.RedName, 90000);
		}

		protected override VideoFormat CreateUlpFecFormat()
		{
			return new VideoFormat(VideoFormat.UlpFecName, 90000);
		}

		protected override bool GetInputSourceMuted(IVideoOutput input)
		{
			// A source answers directly; a pipe defers to the overload over its inputs, so a chain
			// of pipes is followed back to its sources, and anything else counts as not muted.
			var source = input as VideoSource;
			if (source != null)
			{
				return source.OutputMuted;
			}
			var pipe = input as VideoPipe;
			return (pipe != null && GetInputSourceMuted(pipe.Inputs));
		}

		protected override void SetInputSourceMuted(IVideoOutput input, bool value)
		{
			// Setting follows the same path as reading; an element that is neither a source nor a
			// pipe is left unchanged.
			var source = input as VideoSource;
			if (source != null)
			{
				source.OutputMuted = value;
				return;
			}
			var pipe = input as VideoPipe;
			if (pipe != null)
			{
				SetInputSourceMuted(pipe.Inputs, value);
			}
		}

		protected override bool GetOutputSinkMuted(IVideoInput output)
		{
			// Mirrors the input side: sinks answer directly and pipes are followed through their
			// outputs.
			var sink = output as VideoSink;
			if (sink != null)
			{
				return sink.InputMuted;
			}
			var pipe = output as VideoPipe;
			return (pipe != null && GetOutputSinkMuted(pipe.Outputs));
		}

		protected override void SetOutputSinkMuted(IVideoInput output, bool value)
		{
			var sink = output as VideoSink;
			if (sink != null)
			{
				sink.InputMuted = value;
				return;
			}
			var pipe = output as VideoPipe;
			if (pipe != null)
			{
				SetOutputSinkMuted(pipe.Outputs, value);
			}
		}
	}
}
