/*
 * Keeps an integer average of the most recent values in a fixed ring of lookback slots. Average is
 * -1 until the first Add.
 */
using System;

namespace VALMEBEX.IceLink.Rtp
{
	internal class MovingAverage
	{
		private int _ValuesLookback;
		private int[] _Values;
		private long _ValuesSum;
		private int _ValuesIndex;
		private int _ValuesDivisor;

		public int Average { get; private set; }

		public MovingAverage(int lookback)
		{
			if (lookback < 1)
			{
				throw new Exception("Lookback must be a positive integer.");
			}
			Average = -1;
			_ValuesLookback = lookback;
			_Values = new int[lookback];
			for (int i = 0; i < _Values.Length; i++)
			{
				_Values[i] = 0;
			}
		}

		public void Add(int value)
		{
			// Subtracts the value being overwritten, so the running sum covers only the ring's
			// contents.
			_ValuesSum -= _Values[_ValuesIndex];
			_Values[_ValuesIndex] = value;
			_ValuesSum += value;
			_ValuesIndex = (_ValuesIndex + 1) % _ValuesLookback;
			// The divisor grows until the ring is full, so early averages use only the values
			// added so far: with lookback 3, adding 3 and 6 gives 4, then 9 gives 6, then 12
			// replaces 3 and gives 9.
			if (_ValuesDivisor < _ValuesLookback)
			{
				_ValuesDivisor++;
			}
			Average = (int)(_ValuesSum / _ValuesDivisor);
		}
	}
}
