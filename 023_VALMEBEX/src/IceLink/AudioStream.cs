using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using VALMEBEX.IceLink.Dtmf;
using VALMEBEX.IceLink.Sdp;
using VALMEBEX.IceLink.Sdp.Rtp;

namespace VALMEBEX.IceLink
{
	/// <summary>
    /// Represents an audio stream.
    /// </summary>
	[ComVisible(true)]
	public class AudioStream : MediaStream <IAudioOutput, IAudioOutputCollection, IAudioInput,
		IAudioInputCollection, IAudioElement, AudioSource, AudioSink, AudioPipe,
		AudioTrack, AudioBranch, AudioFrame, AudioBuffer, AudioBufferCollection,
		AudioFormat, AudioFormatCollection>, IAudioStream
	{
		#region Properties

		/// <summary>
		/// Defaults to unity gain. The setter keeps it at or above 0.0 and sets no upper bound.
		/// </summary>
		private double _Gain = 1.0;
		/// <summary>
		/// Gets or sets the audio gain (must not be negative).
		/// </summary>
		public double Gain
		{
			get
			{
				return _Gain;
			}
			set
			{
				// Negative input floors to zero, so -0.5 becomes 0.0. Values above 1.0 are kept,
				// so 3.0 stays 3.0.
				_Gain = MathAssistant.Max(value, 0.0);
			}
		}

		private double _Volume = 1.0;
		/// <summary>
		/// Gets or sets the audio volume (clipped, must be between 0.0 and 1.0).
		/// </summary>
		public double Volume
		{
			get
			{
				return _Volume;
			}
			set
			{
				// Clamped into the range 0.0 to 1.0, so 1.7 stores 1.0 and -0.2 stores 0.0.
				_Volume = MathAssistant.Min(MathAssistant.Max(value, 0.0), 1.0);
			}
		}

		/// <summary>
		/// Gets the audio configuration.
		/// </summary>
		/// <remarks>The audio configuration controls how to process audio.</remarks>
		public AudioConfig Config
		{
			get
			{
				// The general configuration is the send-side configuration. It is null until an
				// output format exists.
				return OutputConfig;
			}
		}

		/// <summary>
		/// Gets the audio input configuration.
		/// </summary>
		/// <remarks>The audio configuration controls how to receive audio.</remarks>
		public AudioConfig InputConfig
		{
			get
			{
				var format = InputFormat;
				// Null while no input format is set, so callers must check before reading it.
				return (format == null) ? (null) : (format.Config);
			}
		}

		/// <summary>
		/// Gets the audio output configuration.
		/// </summary>
		/// <remarks>The audio configuration controls how to send audio.</remarks>
		public AudioConfig OutputConfig
		{
			get
			{
				var format = OutputFormat;
				return (format == null) ? (null) : (format.Config);
			}
		}

		/// <summary>
		/// Gets or sets a flag indicating whether the Opus audio codec is disabled.
		/// </summary>
		public bool OpusDisabled
		{
			get
			{
				// Each codec switch only forwards the format name to the shared base disable
				// logic. All four switches behave the same way.
				return GetCodecDisabled(AudioFormat.OpusName);
			}
			set
			{
				SetCodecDisabled(AudioFormat.OpusName, value);
			}
		}

		/// <summary>
		/// Gets or sets a flag indicating whether the G722 audio codec is disabled.
		/// </summary>
		public bool G722Disabled
		{
			get
			{
				return GetCodecDisabled(AudioFormat.G722Name);
			}
			set
			{
				SetCodecDisabled(AudioFormat.G722Name, value);
			}
		}

		/// <summary>
		/// Gets or sets a flag indicating whether the PCMU audio codec is disabled.
		/// </summary>
		public bool PcmuDisabled
		{
			get
			{
				return GetCodecDisabled(AudioFormat.PcmuName);
			}
			set
			{
				SetCodecDisabled(AudioFormat.PcmuName, value);
			}
		}

		/// <summary>
		/// Gets or sets a flag indicating whether the PCMA audio codec is disabled.
		/// </summary>
		public bool PcmaDisabled
		{
			get
			{
				return GetCodecDisabled(AudioFormat.PcmaName);
			}
			set
			{
				SetCodecDisabled(AudioFormat.PcmaName, value);
			}
		}

		#endregion

		#region Constructors

		/// <summary>
		/// Initializes a new instance of the <see cref="VALMEBEX.IceLink.AudioStream"/> class.
		/// </summary>
		public AudioStream()
			: this(new IAudioOutput[0])
		{
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="VALMEBEX.IceLink.AudioStream"/> class.
		/// </summary>
		/// <param name="input">The input to consume.</param>
		public AudioStream(IAudioOutput input)
			: this((input == null) ? (null) : (new IAudioOutput[] { input }))
		{
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="VALMEBEX.IceLink.AudioStream"/> class.
		/// </summary>
		/// <param name="inputs">The inputs to consume.</param>
		public AudioStream(IAudioOutput[] inputs)
			: this(inputs, (IAudioInput[])null)
        {
        }

		/// <summary>
		/// Initializes a new instance of the <see cref="VALMEBEX.IceLink.AudioStream"/> class.
		/// </summary>
		/// <param name="output">The output to produce.</param>
		public AudioStream(IAudioInput output)
			: this((output == null) ? (null) : (new IAudioInput[] { output }))
		{
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="VALMEBEX.IceLink.AudioStream"/> class.
		/// </summary>
        /// <param name="outputs">The outputs to produce.</param>
        public AudioStream(IAudioInput[] outputs)
			: this((IAudioOutput[])null, outputs)
        {
        }

		/// <summary>
		/// Initializes a new instance of the <see cref="VALMEBEX.IceLink.AudioStream"/> class.
		/// </summary>
		/// <param name="input">The input to consume.</param>
        /// <param name="output">The output to produce.</param>
		public AudioStream(IAudioOutput input, IAudioInput output)
			: this((input == null) ? (null) : (new IAudioOutput[] { input }),
				(output == null) ? (null) : (new IAudioInput[] { output }))
        {
        }

		/// <summary>
		/// Initializes a new instance of the <see cref="VALMEBEX.IceLink.AudioStream"/> class.
		/// </summary>
        /// <param name="localTrack">The local track.</param>
        public AudioStream(AudioTrack localTrack)
			: this(localTrack, (AudioTrack)null)
        {
        }

		/// <summary>
		/// Initializes a new instance of the <see cref="VALMEBEX.IceLink.AudioStream"/> class.
		/// </summary>
        /// <param name="localTrack">The local track.</param>
		/// <param name="remoteTrack">The remote track.</param>
		public AudioStream(AudioTrack localTrack, AudioTrack remoteTrack)
			: this(
				(localTrack == null) ? (null) : (localTrack.Outputs),
				(remoteTrack == null) ? (null) : (remoteTrack.Inputs))
		{
			// Assigned after the chained constructor has run, so the track outputs and inputs are
			// already wired into the stream.
			LocalTrack = localTrack;
			RemoteTrack = remoteTrack;
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="VALMEBEX.IceLink.AudioStream"/> class.
		/// </summary>
        /// <param name="localMedia">The local media.</param>
        public AudioStream(LocalMedia localMedia)
			: this(localMedia, (RemoteMedia)null)
        {
        }

		/// <summary>
		/// Initializes a new instance of the <see cref="VALMEBEX.IceLink.AudioStream"/> class.
		/// </summary>
        /// <param name="remoteMedia">The remote media.</param>
		public AudioStream(RemoteMedia remoteMedia)
			: this((LocalMedia)null, remoteMedia)
		{
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="VALMEBEX.IceLink.AudioStream"/> class.
		/// </summary>
        /// <param name="localMedia">The local media.</param>
		/// <param name="remoteMedia">The remote media.</param>
		public AudioStream(LocalMedia localMedia, RemoteMedia remoteMedia)
			: this(
				(localMedia == null) ? (null) : (localMedia.AudioTrack),
				(remoteMedia == null) ? (null) : (remoteMedia.AudioTrack))
		{
			// Set after the track-based constructor, which has already stored LocalTrack and
			// RemoteTrack from these media.
			LocalMedia = localMedia;
			RemoteMedia = remoteMedia;
		}

		#endregion

		#region Fields

		/// <summary>
		/// Keyed by clock rate, so each distinct rate has at most one DTMF sender or receiver.
		/// Lookups use the clock rate of the format.
		/// </summary>
		private Dictionary<int, Sender> _DtmfSenders = new Dictionary<int, Sender>();
		private Dictionary<int, Receiver> _DtmfReceivers = new Dictionary<int, Receiver>();

		#endregion

		#region Core Constructor

		/// <summary>
		/// Initializes a new instance of the <see cref="VALMEBEX.IceLink.AudioStream"/> class.
		/// </summary>
		/// <param name="inputs">The inputs to consume.</param>
		/// <param name="outputs">The outputs to produce.</param>
		public AudioStream(IAudioOutput[] inputs, IAudioInput[] outputs)
            : base(StreamType.Audio, new JitterConfig())
        {
			// At least one side must be non-null. An empty array counts as provided, which is why
			// the parameterless constructor passes an empty array and not null. A single-item
			// constructor given null on both sides ends up here and throws.
			if (inputs == null && outputs == null)
			{
				throw new Exception("Cannot initialize audio stream if no inputs and no outputs are provided.");
			}
			// Audio turns off redundancy, NACK, PLI, FIR, LRR and bandwidth adaptation. The RED
			// and ULPFEC format templates below return null to match.
			RedFecPolicy = RedFecPolicy.Disabled;
			NackPolicy = NackPolicy.Disabled;
			NackPliPolicy = NackPliPolicy.Disabled;
			CcmFirPolicy = CcmFirPolicy.Disabled;
			CcmLrrPolicy = CcmLrrPolicy.Disabled;
			BandwidthAdaptationPolicy = BandwidthAdaptationPolicy.Disabled;
			if (inputs != null)
			{
				AddInputs(inputs);
			}
			if (outputs != null)
			{
				AddOutputs(outputs);
			}
			// Must run after AddInputs and AddOutputs, because it reads Inputs and Outputs to
			// choose the clock rates for DTMF.
			InitializeDtmf();
		}

		#endregion

		#region Overrides

		/// <summary>
		/// Gets the format array from the format list.
		/// </summary>
		/// <param name="formatList">The format list.</param>
		/// <returns>The format array.</returns>
		protected override AudioFormat[] FormatArrayFromList(List<AudioFormat> formatList)
		{
			// Audio needs no reordering or filtering, so the list is copied as it stands.
			return formatList.ToArray();
		}

		/// <summary>
		/// Gets the input array from the input list.
		/// </summary>
		/// <param name="inputList">The input list.</param>
		/// <returns>The input array.</returns>
		protected override IAudioInput[] InputArrayFromList(List<IAudioInput> inputList)
		{
			return inputList.ToArray();
		}

		/// <summary>
		/// Gets the output array from the output list.
		/// </summary>
		/// <param name="outputList">The output list.</param>
		/// <returns>The output array.</returns>
		protected override IAudioOutput[] OutputArrayFromList(List<IAudioOutput> outputList)
		{
			return outputList.ToArray();
		}

		/// <summary>
		/// Creates a <see cref="VALMEBEX.IceLink.AudioFormat"/>.
		/// </summary>
		/// <param name="attribute">The attribute representing the <see cref="VALMEBEX.IceLink.AudioFormat"/>.</param>
		/// <param name="formatParametersAttribute">The additional format parameters to apply.</param>
		/// <returns>The <see cref="VALMEBEX.IceLink.AudioFormat"/>.</returns>
		protected override AudioFormat CreateFormat(MapAttribute attribute, FormatParametersAttribute formatParametersAttribute)
		{
			return CreateFormat(attribute.FormatName, attribute.ClockRate, attribute.FormatParameters, attribute.PayloadType);
		}

		/// <summary>
		/// Creates a <see cref="VALMEBEX.IceLink.AudioFormat"/>.
		/// </summary>
		/// <param name="name">The name.</param>
		/// <param name="clockRate">The clock rate.</param>
		/// <param name="parameters">The parameters.</param>
		/// <param name="payloadType">The payload type.</param>
		/// <returns>The <see cref="VALMEBEX.IceLink.AudioFormat"/>.</returns>
		protected override AudioFormat CreateFormat(string name, int clockRate, string parameters, int payloadType)
		{
			// Defaults to mono. The parameters string holds the channel count, so "2" gives two
			// channels.
			var channelCount = 1;
			// An empty parameters string keeps the mono default. A non-numeric string rejects the
			// whole format and returns null.
			if (!String.IsNullOrEmpty(parameters)
				&& !ParseAssistant.TryParseIntegerValue(parameters, out channelCount))
			{
				return null;
			}
			var format = new AudioFormat(name, clockRate, channelCount);
			format.RegisteredPayloadType = payloadType;
			format.IsPacketized = true;
			// IsInjected is copied from any equivalent input or output format. Outputs are checked
			// last, so when both sides match, the output side value wins.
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

		/// <summary>
		/// Creates an <see cref="VALMEBEX.IceLink.IAudioOutputCollection"/>.
		/// </summary>
		/// <param name="input">The <see cref="VALMEBEX.IceLink.IAudioInput"/>.</param>
		/// <returns>The <see cref="VALMEBEX.IceLink.IAudioOutputCollection"/>.</returns>
		protected override IAudioOutputCollection CreateOutputCollection(IAudioInput input)
		{
			return new IAudioOutputCollection(input);
		}

		/// <summary>
		/// Creates an <see cref="VALMEBEX.IceLink.IAudioInputCollection"/>.
		/// </summary>
		/// <param name="output">The <see cref="VALMEBEX.IceLink.IAudioOutput"/>.</param>
		/// <returns>The <see cref="VALMEBEX.IceLink.IAudioInputCollection"/>.</returns>
		protected override IAudioInputCollection CreateInputCollection(IAudioOutput output)
		{
			return new IAudioInputCollection(output);
		}

		/// <summary>
		/// Creates an empty <see cref="VALMEBEX.IceLink.AudioFormatCollection"/>.
		/// </summary>
		/// <returns>The empty <see cref="VALMEBEX.IceLink.AudioFormatCollection"/>.</returns>
		protected override AudioFormatCollection CreateMediaFormatCollection()
		{
			return new AudioFormatCollection();
		}

		#endregion

		#region Templates

		/// <summary>
		/// Creates the red <see cref="AudioFormat"/>.
		/// </summary>
		/// <returns>The red <see cref="AudioFormat"/>.</returns>
		protected override AudioFormat CreateRedFormat()
		{
			// Returning null means audio offers no RED format.
			return null;
		}

		/// <summary>
		/// Creates the ULPFEC <see cref="AudioFormat"/>.
		/// </summary>
		/// <returns>The ULPFEC <see cref="AudioFormat"/>.</returns>
		protected override AudioFormat CreateUlpFecFormat()
		{
			// Returning null means audio offers no ULPFEC format.
			return null;
		}

		#endregion

		#region Cleanup

		/// <summary>
		/// Closes the current instance.
		/// </summary>
		internal override void Close()
		{
			// The base stream closes first, then the DTMF endpoints this class added are removed.
			base.Close();

			{
				var map = _DtmfReceivers;
				if (map != null)
				{
					foreach (var dtmfReceiver in map.Values)
					{
						// Each endpoint is detached from the stream before it is destroyed, and
						// its handlers are then removed so a destroyed endpoint raises nothing
						// through this stream.
						RemoveOutput(dtmfReceiver);
						dtmfReceiver.Destroy();
						dtmfReceiver.OnTone -= DtmfReceiver_OnTone;
						dtmfReceiver.OnToneChange -= DtmfReceiver_OnToneChange;
					}
					// Clearing the map makes a second Close find nothing to remove.
					map.Clear();
				}
			}
			{
				var map = _DtmfSenders;
				if (map != null)
				{
					foreach (var dtmfSender in map.Values)
					{
						RemoveInput(dtmfSender);
						dtmfSender.Destroy();
						dtmfSender.OnTone -= DtmfSender_OnTone;
						dtmfSender.OnToneChange -= DtmfSender_OnToneChange;
					}
					map.Clear();
				}
				// Pairs with the subscription made in InitializeDtmf.
				OnProcessFrame -= AudioStream_OnProcessFrame;
			}
		}

		#endregion

		#region DTMF

		/// <summary>
		/// Occurs when a DTMF tone starts.
		/// </summary>
		public event Action1<Tone> OnSendDtmfTone;

		/// <summary>
		/// Occurs when a DTMF tone changes.
		/// </summary>
		public event Action1<Tone> OnSendDtmfToneChange;

		/// <summary>
		/// Occurs when a DTMF tone starts.
		/// </summary>
		public event Action1<Tone> OnReceiveDtmfTone;

		/// <summary>
		/// Occurs when a DTMF tone changes.
		/// </summary>
		public event Action1<Tone> OnReceiveDtmfToneChange;

		/// <summary>
		/// Creates DTMF endpoints only for non-injected formats, one per clock rate. For example,
		/// two inputs at 48000 share a single sender.
		/// </summary>
		private void InitializeDtmf()
		{
			foreach (var input in Inputs)
			{
				var inputFormat = input.OutputFormat;
				if (inputFormat != null)
				{
					if (!inputFormat.IsInjected)
					{
						InitializeDtmfSender(inputFormat.ClockRate);
					}
				}
			}
			foreach (var output in Outputs)
			{
				var outputFormat = output.InputFormat;
				if (outputFormat != null)
				{
					if (!outputFormat.IsInjected)
					{
						InitializeDtmfReceiver(outputFormat.ClockRate);
					}
				}
			}
			// Removing before adding keeps exactly one subscription even if this runs more than
			// once.
			OnProcessFrame -= AudioStream_OnProcessFrame;
			OnProcessFrame += AudioStream_OnProcessFrame;
		}

		private void InitializeDtmfSender(int clockRate)
		{
			// Checking the rate first means a second input at the same clock rate reuses the
			// existing sender.
			if (!_DtmfSenders.ContainsKey(clockRate))
			{
				var dtmfSender = new Sender(clockRate);
				// The unsubscribe-then-subscribe pattern guards against attaching a handler twice.
				dtmfSender.OnTone -= DtmfSender_OnTone;
				dtmfSender.OnToneChange -= DtmfSender_OnToneChange;
				dtmfSender.OnTone += DtmfSender_OnTone;
				dtmfSender.OnToneChange += DtmfSender_OnToneChange;
				// The sender becomes an input of the stream, so its packets flow with the audio.
				AddInput(dtmfSender);
				_DtmfSenders[clockRate] = dtmfSender;
			}
		}

		private void InitializeDtmfReceiver(int clockRate)
		{
			if (!_DtmfReceivers.ContainsKey(clockRate))
			{
				var dtmfReceiver = new Receiver(clockRate);
				dtmfReceiver.OnTone -= DtmfReceiver_OnTone;
				dtmfReceiver.OnTone += DtmfReceiver_OnTone;
				dtmfReceiver.OnToneChange -= DtmfReceiver_OnToneChange;
				dtmfReceiver.OnToneChange += DtmfReceiver_OnToneChange;
				// The receiver becomes an output of the stream, so incoming packets reach it.
				AddOutput(dtmfReceiver);
				_DtmfReceivers[clockRate] = dtmfReceiver;
			}
		}

		private void DtmfSender_OnTone(Tone tone)
		{
			// Copying the delegate to a local first avoids a handler being removed between the
			// null check and the call.
			var dtmfSender_OnTone = OnSendDtmfTone;
			if (dtmfSender_OnTone != null)
			{
				dtmfSender_OnTone(tone);
			}
		}

		private void DtmfSender_OnToneChange(Tone tone)
		{
			var dtmfSender_OnToneChange = OnSendDtmfToneChange;
			if (dtmfSender_OnToneChange != null)
			{
				dtmfSender_OnToneChange(tone);
			}
		}

		private void DtmfReceiver_OnTone(Tone tone)
		{
			var dtmfReceiver_OnTone = OnReceiveDtmfTone;
			if (dtmfReceiver_OnTone != null)
			{
				dtmfReceiver_OnTone(tone);
			}
		}

		private void DtmfReceiver_OnToneChange(Tone tone)
		{
			var dtmfReceiver_OnToneChange = OnReceiveDtmfToneChange;
			if (dtmfReceiver_OnToneChange != null)
			{
				dtmfReceiver_OnToneChange(tone);
			}
		}

		/// <summary>
		/// Tones are emitted only alongside real audio frames, using the frame duration, timestamp
		/// and SSRC, so DTMF packets follow the audio timeline.
		/// </summary>
		private void AudioStream_OnProcessFrame(AudioFrame frame)
		{
			// Frames whose format is injected, or any frame when injection is not allowed, never
			// carry DTMF.
			if (!frame.LastBuffer.Format.IsInjected && InjectionAllowed)
			{
				var dtmfSender = GetDtmfSender(frame);
				if (dtmfSender != null && dtmfSender.HasTone())
				{
					dtmfSender.RaiseTone(frame.Duration, frame.Timestamp, frame.SynchronizationSource);
				}
			}
		}

		/// <summary>
		/// Inserts the specified DTMF <see cref="VALMEBEX.IceLink.Dtmf.Tone"/>.
		/// </summary>
		/// <param name="dtmfTone">The DTMF <see cref="VALMEBEX.IceLink.Dtmf.Tone"/>.</param>
		/// <returns>True if the tone was successfully inserted.</returns>
		public bool InsertDtmfTone(Tone dtmfTone)
		{
			return InsertDtmfTones(new Tone[] { dtmfTone });
		}

		/// <summary>
		/// Inserts the specified DTMF <see cref="VALMEBEX.IceLink.Dtmf.Tone"/> sequence.
		/// </summary>
		/// <param name="dtmfTones">The DTMF <see cref="VALMEBEX.IceLink.Dtmf.Tone"/> sequence.</param>
		/// <returns>True if the tones were successfully inserted.</returns>
		public bool InsertDtmfTones(Tone[] dtmfTones)
		{
			// Fails when no sender exists for the clock rate of the current input format, for
			// example before any format is known.
			var dtmfSender = GetCurrentDtmfSender();
			if (dtmfSender == null)
			{
				return false;
			}
			// Tones are only queued here. They are sent later as frames pass through
			// AudioStream_OnProcessFrame.
			dtmfSender.InsertTones(dtmfTones);
			return true;
		}

		private Sender GetCurrentDtmfSender()
		{
			return GetDtmfSender(InputFormat);
		}

		private Sender GetDtmfSender(AudioFrame frame)
		{
			if (frame == null)
			{
				return null;
			}
			// The sender is chosen from the clock rate of the buffer returned by GetBuffer(true).
			return GetDtmfSender(frame.GetBuffer(true));
		}

		private Sender GetDtmfSender(AudioBuffer buffer)
		{
			if (buffer == null)
			{
				return null;
			}
			return GetDtmfSender(buffer.Format);
		}

		private Sender GetDtmfSender(AudioFormat format)
		{
			if (format == null)
			{
				return null;
			}
			return GetDtmfSender(format.ClockRate);
		}

		private Sender GetDtmfSender(int clockRate)
		{
			Sender dtmfSender = null;
			// TryGetValue leaves the value null when the rate has no sender, so the method returns
			// null rather than throwing.
			_DtmfSenders.TryGetValue(clockRate, out dtmfSender);
			return dtmfSender;
		}

		#endregion

		#region Individual Mute

		/// <summary>
		/// Gets the source mute flag for the given input.
		/// </summary>
		/// <param name="input">The <see cref="IAudioOutput"/> to check.</param>
		/// <returns>If true, the source is muted.</returns>
		protected override bool GetInputSourceMuted(IAudioOutput input)
		{
			// A source answers directly. A pipe delegates to its own inputs recursively, and any
			// other type counts as not muted.
			var source = input as AudioSource;
			if (source != null)
			{
				return source.OutputMuted;
			}
			var pipe = input as AudioPipe;
			return (pipe != null && GetInputSourceMuted(pipe.Inputs));
		}

		/// <summary>
		/// Sets the source mute flag for the given input.
		/// </summary>
		/// <param name="input">The <see cref="IAudioOutput"/> to mute or unmute.</param>
		/// <param name="value">If true, the source is muted.</param>
		protected override void SetInputSourceMuted(IAudioOutput input, bool value)
		{
			// Mute is applied to the source itself, or pushed through a pipe to the inputs feeding
			// it. Other types are ignored.
			var source = input as AudioSource;
			if (source != null)
			{
				source.OutputMuted = value;
				return;
			}
			var pipe = input as AudioPipe;
			if (pipe != null)
			{
				SetInputSourceMuted(pipe.Inputs, value);
			}
		}

		/// <summary>
		/// Gets the sink mute flag for the given output.
		/// </summary>
		/// <param name="output">The <see cref="IAudioInput"/> to check.</param>
		/// <returns>If true, the sink is muted.</returns>
		protected override bool GetOutputSinkMuted(IAudioInput output)
		{
			// This mirrors the source logic for sinks. A pipe is checked through its outputs.
			var sink = output as AudioSink;
			if (sink != null)
			{
				return sink.InputMuted;
			}
			var pipe = output as AudioPipe;
			return (pipe != null && GetOutputSinkMuted(pipe.Outputs));
		}

		/// <summary>
		/// Sets the sink mute flag for the given output.
		/// </summary>
		/// <param name="output">The <see cref="IAudioInput"/> to mute or unmute.</param>
		/// <param name="value">If true, the sink is muted.</param>
		protected override void SetOutputSinkMuted(IAudioInput output, bool value)
		{
			// The mute flag reaches the sink itself, or travels through a pipe to its outputs.
			// Other types are left unchanged.
			var sink = output as AudioSink;
			if (sink != null)
			{
				sink.InputMuted = value;
				return;
			}
			var pipe = output as AudioPipe;
			if (pipe != null)
			{
				SetOutputSinkMuted(pipe.Outputs, value);
			}
		}
		#endregion

	}
}
