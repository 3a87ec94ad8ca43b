namespace VALMEBEX.IceLink.Dtmf
{
	/// <summary>
	/// DTMF receiver.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]  
	public class Receiver : AudioPipe
	{
		/// <summary>
		/// Label.
		/// </summary>
		public override string Label
		{
			get
			{
				return "DTMF Receiver";
			}
		}

		private long LastTimestamp = 0;
		private long LastDuration = 0;

		/// <summary>
		/// Disabled.
		/// </summary>
		public override bool Disabled
		{
			get
			{
				// always active to process tones
				return false;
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
			return new Format(clockRate) { IsPacketized = true };
		}

		/// <summary>
		/// Constructor.
		/// </summary>
		public Receiver()
			: this((new Format()).ClockRate)
		{

		}

		/// <summary>
		/// Constructor.
		/// </summary>
		public Receiver(int clockRate)
			: base(CreateFormat(clockRate), CreateFormat(clockRate))
		{
			this.Tone = VALMEBEX.IceLink.Dtmf.Tone.Empty;
		}

		/// <summary>
		/// Perform audio frame processing.
		/// </summary>
		protected override void DoProcessFrame(AudioFrame frame, AudioBuffer inputBuffer)
		{
			// read the packet out of the buffer
			Packet packet = Packet.ReadFrom(inputBuffer.DataBuffer);
			if (packet == null)
			{
				Log.Error("Malformed telephone-event packet.");
				return;
			}

			// duplicates can be sent, so filter on timestamp
			if (frame.Timestamp != this.LastTimestamp || (frame.Timestamp == this.LastTimestamp && packet.Duration > this.LastDuration))
			{
				this.LastTimestamp = frame.Timestamp;
				this.LastDuration = packet.Duration;

				// extract vital data
				this.ProcessPacket(packet);

				// write additional end packets
				if (packet.End)
				{
					// An end packet is followed by an event code -1 packet, which maps to an empty
					// tone so listeners see the tone stop.
					this.ProcessPacket(new Packet() { EventCode = -1, End = true, Duration = 0, Volume = 0 });
				}

				// just raise the frame
				this.RaiseFrame(frame);
			}
		}

		private void ProcessPacket(Packet packet)
		{
			// save tone and raise change event
			Tone oldTone = this.Tone;
			this.Tone = VALMEBEX.IceLink.Dtmf.Tone.FromPacket(packet, this.Config.ClockRate);

			// raise tone change event
			if (this.Tone.Value != oldTone.Value)
			{
				// The change event carries a zero-duration copy, since only the new value matters
				// there.
				this.RaiseToneChange(this.Tone.Clone(0));
			}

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
		/// Perform pipe destruction.
		/// </summary>
		protected override void DoDestroy()
		{
		}
	}
}
