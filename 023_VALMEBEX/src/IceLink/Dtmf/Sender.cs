namespace VALMEBEX.IceLink.Dtmf
{
	/// <summary>
	/// DTMF sender.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]  
	public class Sender : AudioPipe
	{
		/// <summary>
		/// Label.
		/// </summary>
		public override string Label
		{
			get
			{
				return "DTMF Sender";
			}
		}

		/// <summary>
		/// Holds the current tone.
		/// </summary>
		public Tone Tone { get; private set; }

		/// <summary>
		/// On tone.
		/// </summary>
		public event Action1<Tone> OnTone;

		/// <summary>
		/// On tone change.
		/// </summary>
		public event Action1<Tone> OnToneChange;

		private static Format CreateFormat(int clockRate)
		{
			// Tone events are sent as ready-made packets, so the format is marked packetized.
			return new Format(clockRate) { IsPacketized = true };
		}

		private System.Collections.Generic.List<Tone> _ToneQueue = new System.Collections.Generic.List<Tone>();
		private object _ToneQueueLock = new object();
		/// <summary>
		/// Tracks whether the next raised packet begins a new tone, which sets the RTP marker bit;
		/// it is read outside the queue lock, so it is volatile.
		/// </summary>
		private volatile bool _NextStart = true;

		/// <summary>
		/// Constructor.
		/// </summary>
		public Sender()
			: this((new Format()).ClockRate)
		{

		}

		/// <summary>
		/// Constructor.
		/// </summary>
		public Sender(int clockRate)
			: base(CreateFormat(clockRate), CreateFormat(clockRate))
		{
			this.Tone = VALMEBEX.IceLink.Dtmf.Tone.Empty;
		}

		/// <summary>
		/// Insert tones to play.
		/// </summary>
		public void InsertTones(Tone[] tones)
		{
			lock (_ToneQueueLock)
			{
				// A 100ms empty tone is inserted only between existing and new tones, so a burst
				// added to an empty queue starts at once.
				if (_ToneQueue.Count > 0)
				{
					// insert space to separate new tones from queued tones
					_ToneQueue.Add(new Tone(VALMEBEX.IceLink.Dtmf.Tone.EmptyValue, 100));
				}
				_ToneQueue.AddRange(tones);
			}
		}

		/// <summary>
		/// Whether any tones are queued.
		/// </summary>
		/// <returns></returns>
		public bool HasTone()
		{
			lock (_ToneQueueLock)
			{
				return _ToneQueue.Count > 0;
			}
		}

		/// <summary>
		/// Raise a single tone (use when clock rate is different from input format clock rate).
		/// </summary>
		/// <returns></returns>
		public bool RaiseTone(int duration, long timestamp, long synchronizationSource)
		{
			// fix very small durations
			if (duration <= 0)
			{
				// A zero or negative duration is replaced with 20ms so each call still makes
				// progress through the queue.
				duration = 20;
			}

			// figure out what we are sending
			bool currentStart = _NextStart;
			bool currentEnd = false;
			Tone raised;
			lock (_ToneQueueLock)
			{
				if (_ToneQueue.Count == 0)
				{
					return false;
				}

				Tone current = _ToneQueue[0];
				raised = current.Clone();
				// The tone is sent in slices of at most the given duration, e.g. a 100ms tone sent
				// with a 20ms duration takes five calls, and the last call marks the end.
				raised.Duration = MathAssistant.Min(duration, current.RemainingDuration);
				current.RemainingDuration -= raised.Duration;

				// end of tone
				if (current.RemainingDuration == 0)
				{
					_ToneQueue.RemoveAt(0);
					_NextStart = true;
					currentEnd = true;
				}
				// next frame won't start
				else
				{
					_NextStart = false;
					currentEnd = false;
				}
			}

			// if nothing to send, bail
			if (raised.Value == null || raised.Value == VALMEBEX.IceLink.Dtmf.Tone.EmptyValue)
			{
				return false;
			}

			// if pause, don't raise frame
			if (raised.Value == VALMEBEX.IceLink.Dtmf.Tone.PauseValue)
			{
				return true;
			}

			// create a packet to convert to bytes
			Packet packet = raised.ToPacket(this.Config.ClockRate);
			// A fixed volume of 15 is written for every packet.
			packet.Volume = 15;
			packet.End = currentEnd;

			// The start flag was captured before the queue was updated, so the first slice of a
			// tone carries the marker.
			DoRaisePacket(packet, currentStart, synchronizationSource, timestamp);

			return true;
		}

		private void DoRaisePacket(Packet packet, bool start, long synchronizationSource, long timestamp)
		{
			// create buffer and write packet data
			VALMEBEX.IceLink.DataBuffer dataBuffer = VALMEBEX.IceLink.DataBufferPool.Instance.Take(packet.GetLength());
			try
			{
				packet.WriteTo(dataBuffer);

				// process the packet now for local consistency
				this.ProcessPacket(packet);

				// write additional end packets
				if (packet.End)
				{
					// A follow-up packet with event code -1 maps to an empty tone, so a
					// tone-change event reports the tone has ended.
					this.ProcessPacket(new Packet() { EventCode = -1, End = true, Duration = 0, Volume = 0 });
				}

				// create buffer
				VALMEBEX.IceLink.PacketizedAudioBuffer audioBuffer = new PacketizedAudioBuffer(dataBuffer, this.OutputFormat, new RtpPacketHeader() { Marker = start });

				// create a dummy frame
				VALMEBEX.IceLink.AudioFrame audioFrame = new AudioFrame(-1, audioBuffer) { SynchronizationSource = synchronizationSource, Timestamp = timestamp };

				// raise it on out
				this.RaiseFrame(audioFrame);

				// send end packets
				if (packet.End)
				{
					// The end packet is sent three times in total so the far end still sees the
					// end if some copies are lost.
					this.RaiseFrame(audioFrame);
					this.RaiseFrame(audioFrame);
				}
			}
			finally
			{
				// The buffer came from the pool and is returned here even if raising the frame
				// throws.
				dataBuffer.Free();
			}
		}

		private void ProcessPacket(Packet packet)
		{
			// save tone and raise change event
			Tone oldTone = this.Tone;
			this.Tone = VALMEBEX.IceLink.Dtmf.Tone.FromPacket(packet, this.Config.ClockRate);
			// A change event fires only when the value changes, while the tone event fires for
			// every packet.
			if (this.Tone.Value != oldTone.Value)
			{
				this.RaiseToneChange(this.Tone);
			}

			// always raise tone event
			this.RaiseTone(this.Tone);
		}

		private void RaiseTone(Tone tone)
		{
			VALMEBEX.IceLink.Action1<VALMEBEX.IceLink.Dtmf.Tone> onToneMethod = this.OnTone;
			if (onToneMethod != null)
			{
				onToneMethod(tone);
			}
		}

		private void RaiseToneChange(Tone tone)
		{
			VALMEBEX.IceLink.Action1<VALMEBEX.IceLink.Dtmf.Tone> onToneChangeMethod = this.OnToneChange;
			if (onToneChangeMethod != null)
			{
				onToneChangeMethod(tone);
			}
		}

		/// <summary>
		/// Raises the frame.
		/// </summary>
		protected override void DoProcessFrame(AudioFrame frame, AudioBuffer inputBuffer)
		{
			// just raise the frame
			this.RaiseFrame(frame);
		}

		/// <summary>
		/// Perform pipe destruction.
		/// </summary>
		protected override void DoDestroy()
		{
		}
	}
}
