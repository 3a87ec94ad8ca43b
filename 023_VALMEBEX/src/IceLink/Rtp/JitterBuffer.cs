/*
 * Reorders incoming media frames by sequence number and hands them to the pop callback in order.
 * Push delivers the next expected frame at once and then drains any held frames that follow it.
 * Frames that arrive ahead of a gap are held in a sorted list, and the skipped numbers are
 * recorded as missing. When the timestamp span from the last delivered frame to the newest held
 * one exceeds ExpiryTicks, the gap is given up: its missing numbers are counted lost and delivery
 * resumes at the first held frame. With NACK enabled, each Push also returns the missing numbers
 * that are due for retransmission requests.
 */
using System;
using System.Collections.Generic;

namespace VALMEBEX.IceLink.Rtp
{
	internal class JitterBuffer<TFrame, TBuffer, TBufferCollection, TFormat>
		where TFrame : MediaFrame<TBuffer, TBufferCollection, TFormat, TFrame>
		where TBuffer : MediaBuffer<TFormat, TBuffer>
		where TBufferCollection : MediaBufferCollection<TBuffer, TBufferCollection, TFormat>
		where TFormat : MediaFormat<TFormat>
	{
		private int _ClockRate;
		/// <summary>
		/// Receives each delivered frame; after the first, every frame has a higher sequence number
		/// than the one before.
		/// </summary>
		private Action1<TFrame> _Pop;
		/// <summary>
		/// Kept sorted ascending by sequence number with no duplicates, so the head is always the
		/// next candidate for delivery.
		/// </summary>
		private List<TFrame> _HeldFrames = new List<TFrame>();
		private List<MissingFrame> _MissingFrames = new List<MissingFrame>();
		/// <summary>
		/// -1 means nothing has been delivered yet; Push then delivers the first frame whatever its
		/// number.
		/// </summary>
		private long _LastPoppedSequenceNumber = -1;
		private long _LastPoppedTimestamp = -1;
		private long _LateCount;
		private long _DuplicateCount;
		private long _FoundCount;
		private long _LostCount;

		public bool Holding
		{
			get
			{ 
				return _HeldFrames.Count != 0; 
			}
		}

		public int HeldCount
		{
			get
			{
				return _HeldFrames.Count;
			}
		}

		public long[] HeldSequenceNumbers
		{
			get
			{
				var list = new List<long>();
				foreach (var frame in _HeldFrames)
				{
					list.Add(frame.SequenceNumber);
				}
				return Utility.ToLongArray(list);
			}
		}

		public int MissingCount
		{
			get
			{
				return _MissingFrames.Count;
			}
		}

		public MissingFrame[] MissingFrames
		{
			get
			{
				return _MissingFrames.ToArray();
			}
		}

		public long[] MissingSequenceNumbers
		{
			get
			{
				var list = new List<long>();
				foreach (var frame in _MissingFrames)
				{
					list.Add(frame.SequenceNumber);
				}
				return Utility.ToLongArray(list);
			}
		}

		public long LateCount
		{
			get
			{
				return _LateCount;
			}
		}

		public long DuplicateCount
		{
			get
			{
				return _DuplicateCount;
			}
		}

		public long FoundCount
		{
			get
			{
				return _FoundCount;
			}
		}

		public long LostCount
		{
			get
			{
				return _LostCount;
			}
		}

		public bool NackEnabled { get; set; }

		public long AverageFrameDurationTicks { get; set; }

		public int AverageFrameDurationMillis
		{
			get
			{
				return (int)(AverageFrameDurationTicks / Constants.TicksPerMillisecond);
			}
			set
			{
				AverageFrameDurationTicks = value * Constants.TicksPerMillisecond;
			}
		}

		public long RoundTripTimeTicks { get; set; }

		public int RoundTripTimeMillis
		{
			get
			{
				return (int)(RoundTripTimeTicks / Constants.TicksPerMillisecond);
			}
			set
			{
				RoundTripTimeTicks = value * Constants.TicksPerMillisecond;
			}
		}

		public long JitterEstimateTicks { get; set; }

		public int JitterEstimateMillis
		{
			get
			{
				return (int)(JitterEstimateTicks / Constants.TicksPerMillisecond);
			}
			set
			{
				JitterEstimateTicks = value * Constants.TicksPerMillisecond;
			}
		}

		public long MinExpiryTicks { get; set; }

		public int MinDurationMillis
		{
			get
			{
				return (int)(MinExpiryTicks / Constants.TicksPerMillisecond);
			}
			set
			{
				MinExpiryTicks = value * Constants.TicksPerMillisecond;
			}
		}

		public long MaxExpiryTicks { get; set; }

		public int MaxDurationMillis
		{
			get
			{
				return (int)(MaxExpiryTicks / Constants.TicksPerMillisecond);
			}
			set
			{
				MaxExpiryTicks = value * Constants.TicksPerMillisecond;
			}
		}

		public long ExpiryTicks
		{
			get
			{
				// For example, a jitter of 20 ms plus a frame duration of 33 ms gives 53 ms, or
				// 153 ms with NACK and a 100 ms round trip, before clamping; a bound of -1 is
				// skipped.
				long expiryTicks = JitterEstimateTicks + AverageFrameDurationTicks;
				if (NackEnabled)
				{
					expiryTicks += RoundTripTimeTicks;
				}
				long minExpiryTicks = MinExpiryTicks;
				if (minExpiryTicks != -1)
				{
					expiryTicks = MathAssistant.Max(expiryTicks, minExpiryTicks);
				}
				long maxExpiryTicks = MaxExpiryTicks;
				if (maxExpiryTicks != -1)
				{
					expiryTicks = MathAssistant.Min(expiryTicks, maxExpiryTicks);
				}
				return expiryTicks;
			}
		}

		public int ExpiryMillis
		{
			get
			{
				return (int)(ExpiryTicks / Constants.TicksPerMillisecond);
			}
		}

		public JitterBuffer(int clockRate, Action1<TFrame> pop)
		{
			_ClockRate = clockRate;
			_Pop = pop;
			// -1 turns off the minimum and maximum clamps in ExpiryTicks.
			MinExpiryTicks = -1;
			MaxExpiryTicks = -1;
		}

		private TFrame Head
		{
			get
			{
				if (_HeldFrames.Count == 0)
				{
					return default(TFrame);
				}
				return _HeldFrames[0];
			}
		}

		private TFrame Tail
		{
			get
			{
				if (_HeldFrames.Count == 0)
				{
					return default(TFrame);
				}
				return _HeldFrames[_HeldFrames.Count - 1];
			}
		}

		public long[] Push(TFrame frame, long systemTimestamp)
		{
			//first frame
			if (_LastPoppedSequenceNumber == -1)
			{
				Pop(frame);
				return null;
			}

			long distance = frame.SequenceNumber - _LastPoppedSequenceNumber;
			// Frames at or before the last delivered number are counted and dropped, neither held
			// nor delivered.
			if (distance <= 0) //late frame!!
			{
				_LateCount++;
			}
			else if (distance == 1) //next frame
			{
				// Removes the number from the missing list if it is there, then delivers this
				// frame and drains the consecutive held frames.
				TryFound(frame.SequenceNumber);
				Pop(frame);
				while (TryPopHead()) ;
			}
			else //frames are missing or this frame arrived out of order 
			{
				if (TryHold(frame))
				{
					// Keep retains the buffer while the frame waits; Free releases it once the
					// frame is delivered from the held list.
					frame.Buffer.Keep();
				}
			}
			
			// Runs on every push, late ones included, so an expired gap is released even when the
			// arriving frame changes nothing.
			TryPopGap();

			//update expiries
			return TryGetNackSequenceNumbers(systemTimestamp);
		}

		private void Pop(TFrame frame)
		{
			_LastPoppedSequenceNumber = frame.SequenceNumber;
			_LastPoppedTimestamp = frame.Timestamp;
			_Pop(frame);
		}

		private bool TryPopHead()
		{
			var head = Head;
			if (head == null)
			{
				return false;
			}
			// Only the frame numbered one past the last delivered can leave the head.
			if (head.SequenceNumber - _LastPoppedSequenceNumber != 1)
			{
				return false;
			}

			TryUnhold(head.SequenceNumber);
			Pop(head);
			head.Buffer.Free();
			return true;
		}

		private bool TryPopGap()
		{
			var head = Head;
			var tail = Tail;
			if (head == null || tail == null)
			{
				return false;
			}
			while (head != null && tail != null)
			{
				// Converts the RTP timestamp span to ticks; with a 90000 Hz clock, a span of 9000
				// is one tenth of TicksPerSecond.
				long gapTicks = (tail.Timestamp - _LastPoppedTimestamp) * Constants.TicksPerSecond / _ClockRate;

				// Past the expiry, the numbers between the last delivered frame and the head are
				// counted lost, the head is delivered across the gap, and the loop repeats on the
				// next gap.
				if (gapTicks > ExpiryTicks)
				{
					//lose missing packets
					TryLost(_LastPoppedSequenceNumber + 1, head.SequenceNumber);

					//pop gap
					TryUnhold(head.SequenceNumber);
					Pop(head);
					head.Buffer.Free();

					//pop frames in sequence
					while (TryPopHead()) ;

					//prepare for next iteration
					head = Head;
					tail = Tail;
				}
				else
				{
					// Clearing both locals ends the loop once the remaining gap is within the
					// expiry.
					head = default(TFrame);
					tail = default(TFrame);
				}
			}
			return true;
		}

		private long[] TryGetNackSequenceNumbers(long systemTimestamp)
		{
			// Returns null rather than an empty array when nothing is held, when NACK is off, or
			// when no missing frame is due.
			if (!Holding || !NackEnabled)
			{
				return null;
			}

			List<long> sequenceNumbers = null;
			for (int i = 0; i < _MissingFrames.Count; i++)
			{
				var missingFrame = _MissingFrames[i];
				if (missingFrame.Nackable(systemTimestamp, RoundTripTimeTicks, ExpiryTicks))
				{
					if (sequenceNumbers == null)
					{
						sequenceNumbers = new List<long>();
					}
					sequenceNumbers.Add(missingFrame.SequenceNumber);
					missingFrame.Nacked(systemTimestamp);
				}
			}

			if (sequenceNumbers == null)
			{
				return null;
			}
			return Utility.ToLongArray(sequenceNumbers);
		}

		private bool TryHold(TFrame frame)
		{
			// Starts from the last delivered number, so a frame appended to an empty list marks
			// the whole gap missing: with 10 delivered, pushing 13 holds it and marks 11 and 12.
			long previousSequenceNumber = _LastPoppedSequenceNumber;
			for (int i = 0; i < _HeldFrames.Count; i++)
			{
				long heldSequenceNumber = _HeldFrames[i].SequenceNumber;
				if (heldSequenceNumber == frame.SequenceNumber)
				{
					_DuplicateCount++;
					return false;
				}
				// Inserting before a larger held number means this frame fills a gap recorded
				// earlier, so it is taken off the missing list.
				if (heldSequenceNumber > frame.SequenceNumber)
				{
					_HeldFrames.Insert(i, frame);
					TryFound(frame.SequenceNumber);
					return true;
				}
				previousSequenceNumber = heldSequenceNumber;
			}
			_HeldFrames.Add(frame);
			if (frame.SequenceNumber - previousSequenceNumber > 1)
			{
				Missing(previousSequenceNumber + 1, frame.SequenceNumber); //missing frames in middle of list
			}
			return true;
		}

		private bool TryUnhold(long sequenceNumber)
		{
			for (int i = 0; i < _HeldFrames.Count; i++)
			{
				if (_HeldFrames[i].SequenceNumber == sequenceNumber)
				{
					_HeldFrames.RemoveAt(i);
					return true;
				}
			}
			return false;
		}

		private bool TryFound(long sequenceNumber)
		{
			// With nothing held there is no gap waiting on this number, so the missing list is not
			// searched.
			if (_HeldFrames.Count == 0)
			{
				return false; //finding with no held frames would indicate late arrival
			}
			for (int i = 0; i < _MissingFrames.Count; i++)
			{
				if (_MissingFrames[i].SequenceNumber == sequenceNumber)
				{
					_MissingFrames.RemoveAt(i);
					_FoundCount++;
					return true;
				}
			}
			return false;
		}

		private bool TryLost(long fromSequenceNumberInclusive, long toSequenceNumberExclusive)
		{
			for (int i = 0; i < _MissingFrames.Count; i++)
			{
				// Removes a count equal to the range width at the same index, taking the entries
				// after the match to be the following numbers; returns false if the first number
				// is not listed.
				if (_MissingFrames[i].SequenceNumber == fromSequenceNumberInclusive)
				{
					for (long sequenceNumber = fromSequenceNumberInclusive; sequenceNumber < toSequenceNumberExclusive; sequenceNumber++)
					{
						_MissingFrames.RemoveAt(i);
						_LostCount++;
					}
					return true;
				}
			}
			return false;
		}

		private void Missing(long fromSequenceNumberInclusive, long toSequenceNumberExclusive)
		{
			for (long sequenceNumber = fromSequenceNumberInclusive; sequenceNumber < toSequenceNumberExclusive; sequenceNumber++)
			{
				// Adds one entry per number in the half-open range, so 11 to 13 adds 11 and 12.
				_MissingFrames.Add(new MissingFrame(sequenceNumber));
			}
		}
	}
}
