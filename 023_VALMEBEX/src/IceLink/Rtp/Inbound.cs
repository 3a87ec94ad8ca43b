using System;

namespace VALMEBEX.IceLink.Rtp
{
	/// <summary>
	/// An RTP packet as it arrives from the bundle transport.
	/// </summary>
	internal class InboundRtp
	{
		public RtpPacketHeader Header { get; set; }

		public DataBuffer Buffer { get; set; }

		public long NetworkSystemTimestamp { get; set; }

		public long TransportSystemTimestamp { get; set; }
	}

	/// <summary>
	/// The control frames of an RTCP compound packet as they arrive from the bundle transport.
	/// </summary>
	internal class InboundRtcp
	{
		public MediaControlFrame[] Frames { get; set; }

		public long NetworkSystemTimestamp { get; set; }

		public long TransportSystemTimestamp { get; set; }
	}

	/// <summary>
	/// The NTP time of the last sender report and when it arrived, for DLSR in receiver reports.
	/// </summary>
	internal class LastSenderReportInfo
	{
		public long NtpTimestamp { get; set; }

		public long TransportSystemTimestamp { get; set; }
	}

	/// <summary>
	/// A sequence number the jitter buffer is still waiting for.
	/// </summary>
	internal class MissingFrame
	{
		private long _CreatedTimestamp = -1;
		private long _LastNackTimestamp = -1;

		public long SequenceNumber { get; private set; }

		public int NackCount { get; private set; }

		public MissingFrame(long sequenceNumber)
		{
			SequenceNumber = sequenceNumber;
		}

		/// <summary>
		/// A frame may be NACKed when it has not expired yet and no NACK for it is younger than
		/// one round trip.
		/// </summary>
		public bool Nackable(long systemTimestamp, long roundTripTimeTicks, long expiryTicks)
		{
			if (_CreatedTimestamp == -1)
			{
				_CreatedTimestamp = systemTimestamp;
			}
			if (systemTimestamp - _CreatedTimestamp > expiryTicks)
			{
				return false;
			}
			return _LastNackTimestamp == -1 || systemTimestamp - _LastNackTimestamp >= roundTripTimeTicks;
		}

		public void Nacked(long systemTimestamp)
		{
			_LastNackTimestamp = systemTimestamp;
			NackCount++;
		}
	}

	/// <summary>
	/// The difference between the arrival spacing and the RTP timestamp spacing of consecutive
	/// frames.
	/// </summary>
	internal class InterFrameDelay
	{
		private int _ClockRate;
		private long _LastRtpTimestamp = -1;
		private long _LastSystemTimestamp = -1;

		public InterFrameDelay(int clockRate)
		{
			_ClockRate = clockRate;
		}

		/// <summary>
		/// Returns the delay in milliseconds of this frame against the previous one; 0 for the
		/// first frame.
		/// </summary>
		public int CalculateDelayMillis(long rtpTimestamp, long systemTimestamp)
		{
			int delay = 0;
			if (_LastRtpTimestamp != -1 && _ClockRate > 0)
			{
				long rtpDeltaMillis = (rtpTimestamp - _LastRtpTimestamp) * 1000 / _ClockRate;
				long systemDeltaMillis = (systemTimestamp - _LastSystemTimestamp) / Constants.TicksPerMillisecond;
				delay = (int)(systemDeltaMillis - rtpDeltaMillis);
			}
			_LastRtpTimestamp = rtpTimestamp;
			_LastSystemTimestamp = systemTimestamp;
			return delay;
		}
	}

	/// <summary>
	/// Estimates network jitter from inter-frame delays, smoothed with gain 1/16 as in RFC 3550
	/// (6.4.1); frames larger than the running average size count their delay in proportion.
	/// </summary>
	internal class JitterEstimator
	{
		private string _LogScope;
		private double _Jitter;
		private double _AverageSize = -1;

		public JitterEstimator(string logScope)
		{
			_LogScope = logScope;
		}

		/// <summary>
		/// The current jitter estimate in milliseconds.
		/// </summary>
		public int JitterEstimate
		{
			get { return (int)Math.Round(_Jitter); }
		}

		public void UpdateEstimate(int frameDelayMillis, int frameSize)
		{
			if (_AverageSize < 0)
			{
				_AverageSize = frameSize;
			}
			_AverageSize += (frameSize - _AverageSize) / 16.0;
			double delay = Math.Abs(frameDelayMillis);
			if (_AverageSize > 0 && frameSize > _AverageSize)
			{
				delay = delay * _AverageSize / frameSize;
			}
			_Jitter += (delay - _Jitter) / 16.0;
		}
	}

	/// <summary>
	/// What a header extension registry is built from: the stream direction and the policy and
	/// direction of each extension.
	/// </summary>
	internal class HeaderExtensionRegistryArgs
	{
		public StreamDirection StreamDirection { get; set; }

		public MediaHeaderExtensionPolicy AbsoluteSenderTimePolicy { get; set; }

		public StreamDirection AbsoluteSenderTimeDirection { get; set; }

		public MediaHeaderExtensionPolicy SdesMidPolicy { get; set; }

		public StreamDirection SdesMidDirection { get; set; }

		public MediaHeaderExtensionPolicy SdesRtpStreamIdPolicy { get; set; }

		public StreamDirection SdesRtpStreamIdDirection { get; set; }

		public MediaHeaderExtensionPolicy SdesRepairedRtpStreamIdPolicy { get; set; }

		public StreamDirection SdesRepairedRtpStreamIdDirection { get; set; }
	}
}
