using System;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
	/// <summary>
	/// Represents a report block that may be included in an RTCP reception and sender report.
	/// </summary>
	[ComVisible(true)]
	public class ReportBlock : ControlFrameEntry
	{
		/// <summary>
		/// Total bytes required for buffer.
		/// </summary>
		public static int FixedPayloadLength
		{
			// The 24 bytes are laid out as SSRC 0-3, fraction lost 4, cumulative lost 5-7,
			// extended highest sequence 8-11, jitter 12-15, last SR 16-19, and delay since last SR
			// 20-23.
			get { return 24; }
		}
		
		/// <summary>
		/// <see cref="DataBuffer"/> for the ReportBlock.
		/// </summary>
		public DataBuffer DataBuffer
		{
			get;
			set;
		}

		/// <summary>
		/// Gets the synchronization source identifier for the originator of this report block.
		/// </summary>
		public override long SynchronizationSource
		{
			get { return this.DataBuffer.Read32(0); }
			set { this.DataBuffer.Write32(value, 0); }
		}

		/// <summary>
		/// Gets the fraction lost, as an 8-bit fixed-point value.
		/// </summary>
		public int FractionLost
		{
			// A single byte, so stored values range from 0 to 255.
			get { return this.DataBuffer.Read8(4); }
			set { this.DataBuffer.Write8(value, 4); }
		}

		/// <summary>
		/// Gets the percent of RTP packets lost to the original source.
		/// </summary>
		public double PercentLost
		{
			// Divides by 255, so the result runs from 0.0 to 1.0, not 0 to 100. For example, 64
			// gives about 0.251.
			get { return ((double)this.FractionLost) / 255F; }
		}

		/// <summary>
		/// Gets the cumulative number of packets lost.
		/// </summary>
		public int CumulativeNumberOfPacketsLost
		{
			// Read as signed 24-bit, so the value can be negative, within -8388608 to 8388607.
			get { return this.DataBuffer.Read24Signed(5); }
			set { this.DataBuffer.Write24(value, 5); }
		}

		/// <summary>
		/// Gets the extended highest sequence number received. Contains a sequence-number cycle count
		/// in the 16 bits above and the highest sequence number received in the 16 bits below.
		/// </summary>
		public long ExtendedHighestSequenceNumberReceived
		{
			// For example, 2 cycles with highest sequence 100 give 2 * 65536 + 100 = 131172.
			get { return this.DataBuffer.Read32(8); }
			set { this.DataBuffer.Write32(value, 8); }
		}

		/// <summary>
		/// Gets the interarrival jitter.
		/// </summary>
		public long InterarrivalJitter
		{
			get { return this.DataBuffer.Read32(12); }
			set { this.DataBuffer.Write32(value, 12); }
		}

		/// <summary>
		/// Gets the last sender report.
		/// </summary>
		public long LastSenderReportTimestamp
		{
			get { return this.DataBuffer.Read32(16); }
			set { this.DataBuffer.Write32(value, 16); }
		}

		/// <summary>
		/// Gets the delay since last sender report.
		/// </summary>
		public long DelaySinceLastSenderReport
		{
			get { return this.DataBuffer.Read32(20); }
			set { this.DataBuffer.Write32(value, 20); }
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="ReportBlock"/> class.
		/// </summary>
		public ReportBlock() :
			this(DataBuffer.Allocate(FixedPayloadLength))
		{ }

		/// <summary>
		/// Initializes a new instance of the <see cref="ReportBlock"/> class.
		/// </summary>
		/// <param name="dataBuffer">The data buffer representing this <see cref="ReportBlock"/>.</param>
		public ReportBlock(DataBuffer dataBuffer)
		{
			// A null or short buffer is rejected up front, so every accessor offset up to byte 23
			// stays in range. Longer buffers are accepted, and the extra bytes are ignored.
			if (dataBuffer == null)
			{
				throw new Exception("DataBuffer cannot be null.");
			}
			if (dataBuffer.Length < FixedPayloadLength)
			{
				throw new Exception("ReportBlock DataBuffer must be at least " + FixedPayloadLength.ToString() + " bytes.");
			}

			this.DataBuffer = dataBuffer;
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="ReportBlock"/> class.
		/// </summary>
		/// <param name="fractionLost">Fraction lost.</param>
		/// <param name="cumulativeNumberOfPacketsLost">Cumulative number of packets lost.</param>
		/// <param name="extendedHighestSequenceNumberReceived">Extended highest sequence number received.</param>
		/// <param name="interarrivalJitter">Interarrival jitter.</param>
		/// <param name="lastSenderReportTimestamp">Last sender report timestamp.</param>
		/// <param name="delaySinceLastSenderReport">Delay since last sender report.</param>
		public ReportBlock(int fractionLost, int cumulativeNumberOfPacketsLost, long extendedHighestSequenceNumberReceived, long interarrivalJitter, long lastSenderReportTimestamp, long delaySinceLastSenderReport)
			: this()
		{
			// This overload never writes the SSRC, which is left as the newly allocated buffer
			// holds it.
			FractionLost = fractionLost;
			CumulativeNumberOfPacketsLost = cumulativeNumberOfPacketsLost;
			ExtendedHighestSequenceNumberReceived = extendedHighestSequenceNumberReceived;
			InterarrivalJitter = interarrivalJitter;
			LastSenderReportTimestamp = lastSenderReportTimestamp;
			DelaySinceLastSenderReport = delaySinceLastSenderReport;
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="ReportBlock"/> class.
		/// </summary>
		/// <param name="synchronizationSource">Synchronization source.</param>
		/// <param name="fractionLost">Fraction lost.</param>
		/// <param name="cumulativeNumberOfPacketsLost">Cumulative number of packets lost.</param>
		/// <param name="extendedHighestSequenceNumberReceived">Extended highest sequence number received.</param>
		/// <param name="interarrivalJitter">Interarrival jitter.</param>
		/// <param name="lastSenderReportTimestamp">Last sender report timestamp.</param>
		/// <param name="delaySinceLastSenderReport">Delay since last sender report.</param>
		public ReportBlock(long synchronizationSource, int fractionLost, int cumulativeNumberOfPacketsLost, long extendedHighestSequenceNumberReceived, long interarrivalJitter, long lastSenderReportTimestamp, long delaySinceLastSenderReport)
			: this()
		{
			SynchronizationSource = synchronizationSource;
			FractionLost = fractionLost;
			CumulativeNumberOfPacketsLost = cumulativeNumberOfPacketsLost;
			ExtendedHighestSequenceNumberReceived = extendedHighestSequenceNumberReceived;
			InterarrivalJitter = interarrivalJitter;
			LastSenderReportTimestamp = lastSenderReportTimestamp;
			DelaySinceLastSenderReport = delaySinceLastSenderReport;
		}

		/// <summary>
		/// Get a description of this report block.
		/// </summary>
		/// <returns>
		/// A string representation of this object.
		/// </returns>
		public override string ToString()
		{
			return string.Format("SSRC: {0}, Fraction Lost: {1}, Cumulative Packets Lost: {2}, EHSN Received: {3}, Jitter: {4}, Last SR: {5}, Delay Since Last SR: {6}",
				this.SynchronizationSource.ToString(),
				this.FractionLost.ToString(),
				this.CumulativeNumberOfPacketsLost.ToString(),
				this.ExtendedHighestSequenceNumberReceived.ToString(),
				this.InterarrivalJitter.ToString(),
				this.LastSenderReportTimestamp.ToString(),
				this.DelaySinceLastSenderReport.ToString());
		}
	}
}
