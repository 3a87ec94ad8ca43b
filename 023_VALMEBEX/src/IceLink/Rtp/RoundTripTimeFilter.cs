using System.Linq;

namespace VALMEBEX.IceLink.Rtp
{
	internal class RoundTripTimeFilter
	{
		private const int MaxDriftJumpCount = 5;

		private static ILog _log = Log.GetLogger(typeof(RoundTripTimeFilter));

		private string _LogScope;

		private bool _GotNonZeroUpdate;
		private double _AvgRoundTripTime;
		private double _VarRoundTripTime;
		private int _MaxRoundTripTime;
		private int _FiltFactCount;
		private const int _FiltFactMax = 35;
		private const double _JumpStdDevs = 2.5; // Default value for Jump Threshold
		private const double _DriftStdDevs = 3.5; // Default value for Drift Threshold
		private int _JumpCount;
		private int _DriftCount;
		private const int _DetectThreshold = 5;
		private int[] _JumpBuffer = new int[MaxDriftJumpCount];
		private int[] _DriftBuffer = new int[MaxDriftJumpCount];

		public int RoundTripTime
		{
			get
			{
				return _MaxRoundTripTime;
			}
		}

		public RoundTripTimeFilter(string logScope)
		{
			_LogScope = logScope;
			Reset();
		}

		public void Reset()
		{
			_GotNonZeroUpdate = false;
			_AvgRoundTripTime = 0.0;
			_VarRoundTripTime = 0.0;
			_MaxRoundTripTime = 0;
			_FiltFactCount = 1;

			// Reset detection counters
			_JumpCount = 0;
			_DriftCount = 0;

			for (int i = 0; i < _JumpBuffer.Length; i++)
			{
				_JumpBuffer[i] = 0;
			}
			for (int i = 0; i < _DriftBuffer.Length; i++)
			{
				_DriftBuffer[i] = 0;
			}
		}

		public void Update(int roundTripTime)
		{
			if (!_GotNonZeroUpdate)
			{
				if (roundTripTime == 0)
				{
					return;
				}
				_GotNonZeroUpdate = true;
			}

			if (roundTripTime > 3000)
			{
				roundTripTime = 3000;
			}

			double factorUpd = 0.0;
			if (_FiltFactCount > 1)
			{
				factorUpd = (double)(_FiltFactCount - 1) / _FiltFactCount;
			}
			_FiltFactCount++;
			if (_FiltFactCount > _FiltFactMax)
			{
				_FiltFactCount = _FiltFactMax;
			}

			double avgOrg = _AvgRoundTripTime;
			double varOrg = _VarRoundTripTime;

			//Update average round trip time
			_AvgRoundTripTime = factorUpd * _AvgRoundTripTime + (1 - factorUpd) * roundTripTime;

			//Update variance and max
			_VarRoundTripTime = factorUpd * _VarRoundTripTime + (1 - factorUpd) * (roundTripTime - _AvgRoundTripTime) * (roundTripTime - _AvgRoundTripTime);
			_MaxRoundTripTime = MathAssistant.Max(roundTripTime, _MaxRoundTripTime);

			// If we have a large jump or drift of large rtt times, we ignore the updates above until we get confirmation of a new rtt.
			if (!JumpDetection(roundTripTime) || !DriftDetection(roundTripTime))
			{
				_AvgRoundTripTime = avgOrg;
				_VarRoundTripTime = varOrg;
			}
		}

		private bool JumpDetection(int roundTripTime)
		{
			double delta = _AvgRoundTripTime - roundTripTime;
			if (MathAssistant.Abs(delta) > _JumpStdDevs * MathAssistant.Sqrt(_VarRoundTripTime))
			{
				int sign = (delta >= 0) ? 1 : -1;
				int jitsign = (_JumpCount >= 0) ? 1 : -1;
				if (sign != jitsign)
				{
					_JumpCount = 0;
				}

				if (MathAssistant.Abs(_JumpCount) < _DetectThreshold)
				{
					// Store jumps to update rtt
					_JumpBuffer[MathAssistant.Abs(_JumpCount)] = roundTripTime;
					_JumpCount += sign;
				}

				if (MathAssistant.Abs(_JumpCount) >= _DetectThreshold)
				{
					// This is just done to speed up the RTT adaptation
					ShortRoundTripTimeFilter(_JumpBuffer, MathAssistant.Abs(_JumpCount));
					_FiltFactCount = 6;
					_JumpCount = 0;
					if (_log.IsVerboseEnabled)
					{
						_log.Verbose(_LogScope, "Detected a round-trip-time jump.");
					}
				}
				else
				{
					return false;
				}
			}
			else
			{
				_JumpCount = 0;
			}
			return true;
		}

		private bool DriftDetection(int roundTripTime)
		{
			if (_MaxRoundTripTime - _AvgRoundTripTime > _DriftStdDevs * MathAssistant.Sqrt(_VarRoundTripTime))
			{
				if (_DriftCount < _DetectThreshold)
				{
					// Update drift vector
					_DriftBuffer[_DriftCount] = roundTripTime;
					_DriftCount++;
				}

				if (_DriftCount >= _DetectThreshold)
				{
					// This is just done to speed up the RTT adaptation
					ShortRoundTripTimeFilter(_DriftBuffer, _DriftCount);
					_FiltFactCount = 6;
					_DriftCount = 0;
					if (_log.IsVerboseEnabled)
					{
						_log.Verbose(_LogScope, "Detected a round-trip-time drift.");
					}
				}
			}
			else
			{
				_DriftCount = 0;
			}
			return true;
		}

		/// <summary>
		/// Take a buffer of roundTripTime values and compute a short term average. We compute a short term average by
		/// iterating to find the maximum value and then compute an average of all values.
		/// </summary>
		/// <param name="buffer">The buffer of values used to compute the short term average.</param>
		/// <param name="length">The number of values to include when computing the average.</param>
		private void ShortRoundTripTimeFilter(int[] buffer, int length)
		{
			if (length == 0)
			{
				return;
			}

			_MaxRoundTripTime = 0;
			_AvgRoundTripTime = 0.0;

			for (int i = 0; i < length; i++)
			{
				if (buffer[i] > _MaxRoundTripTime)
				{
					_MaxRoundTripTime = buffer[i];
				}
				_AvgRoundTripTime += buffer[i];
			}
			_AvgRoundTripTime /= length;
		}
	}
}
