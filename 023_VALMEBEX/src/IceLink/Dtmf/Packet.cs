namespace VALMEBEX.IceLink.Dtmf
{
	/// <summary>
	/// DTMF packet.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]  
	public class Packet
	{
		/// <summary>
		/// Event code.
		/// </summary>
		public int EventCode { get; set; }
		/// <summary>
		/// End or not.
		/// </summary>
		public bool End { get; set; }
		/// <summary>
		/// Volume.
		/// </summary>
		public int Volume { get; set; }
		/// <summary>
		/// Duration.
		/// </summary>
		public int Duration { get; set; }

		/// <summary>
		/// Constructor.
		/// </summary>
		public Packet()
		{
			this.EventCode = 0;
			this.End = true;
			this.Volume = 0;
			// The default duration of 800 is in clock units, i.e. 100ms at 8000 Hz.
			this.Duration = 800;
		}

		/// <summary>
		/// Read a Packet from a data buffer.
		/// </summary>
		public static Packet ReadFrom(VALMEBEX.IceLink.DataBuffer dataBuffer)
		{
			// A telephone-event payload is 4 bytes; anything shorter cannot be read and null is
			// returned.
			if (dataBuffer.Length < 4)
			{
				return null;
			}

			// The layout is byte 0 the event code, byte 1 the end bit followed by 6 volume bits,
			// and bytes 2 to 3 the duration in clock units.
			return new Packet()
			{
				EventCode = dataBuffer.Read8(0),
				End = dataBuffer.Read1(1, 0),
				Volume = dataBuffer.Read6(1, 2),
				Duration = dataBuffer.Read16(2)
			};
		}

		/// <summary>
		/// Get length.
		/// </summary>
		public int GetLength()
		{
			// hard-coded at 4 bytes
			return 4;
		}

		/// <summary>
		/// Write to a data buffer.
		/// </summary>
		/// <param name="dataBuffer">Data buffer to write to.</param>
		public void WriteTo(VALMEBEX.IceLink.DataBuffer dataBuffer)
		{
			// Writes the same 4-byte layout ReadFrom reads; the buffer must hold at least
			// GetLength() bytes.
			dataBuffer.Write8(this.EventCode, 0);
			dataBuffer.Write1(this.End, 1, 0);
			dataBuffer.Write6(this.Volume, 1, 2);
			dataBuffer.Write16(this.Duration, 2);
		}
	}
}
