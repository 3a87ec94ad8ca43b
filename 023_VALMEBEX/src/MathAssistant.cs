/*
 * Static wrappers over System.Math constants and functions that hold no state; each member returns
 * what the matching Math call returns, with Ceil mapped to Math.Ceiling.
 */
using System;
using System.Linq;
using System.Runtime.InteropServices;

namespace VALMEBEX
{
	// Contains constants and methods useful in calculations.
	[ComVisible(true)]
	public class MathAssistant
	{
		public static double Pi { get { return Math.PI; } }
		public static double E { get { return Math.E; } }
		// Math.Abs
		public static int Abs(int intValue) { return Math.Abs(intValue); }
		public static long Abs(long longValue) { return Math.Abs(longValue); }
		public static float Abs(float floatValue) { return Math.Abs(floatValue); }
		public static double Abs(double doubleValue) { return Math.Abs(doubleValue); }
		/// <summary>
		/// Inputs outside -1 to 1 give NaN, here and in Asin; results are in radians.
		/// </summary>
		public static double Acos(double value) { return Math.Acos(value); }
		public static double Asin(double value) { return Math.Asin(value); }
		public static double Atan(double value) { return Math.Atan(value); }
		/// <summary>
		/// Takes y before x and returns the angle of the point (x, y) in radians, from -π to π.
		/// </summary>
		public static double Atan2(double y, double x) { return Math.Atan2(y, x); }
		public static double Ceil(double value) { return Math.Ceiling(value); }
		public static double Cos(double value) { return Math.Cos(value); }
		public static double Cosh(double value) { return Math.Cosh(value); }
		public static double Exp(double value) { return Math.Exp(value); }
		public static double Floor(double value) { return Math.Floor(value); }
		// Math.Log
		public static double Log(double value) { return Math.Log(value); }
		// Math.Log10
		public static double Log10(double value) { return Math.Log10(value); }
		// Math.Max
		public static int Max(int intValue1, int intValue2) { return Math.Max(intValue1, intValue2); }
		public static long Max(long longValue1, long longValue2) { return Math.Max(longValue1, longValue2); }
		/// <summary>
		/// For float and double, a NaN argument makes the result NaN, and the same holds for Min.
		/// </summary>
		public static float Max(float floatValue1, float floatValue2) { return Math.Max(floatValue1, floatValue2); }
		public static double Max(double doubleValue1, double doubleValue2) { return Math.Max(doubleValue1, doubleValue2); }
		// Math.Min
		public static int Min(int intValue1, int intValue2) { return Math.Min(intValue1, intValue2); }
		public static long Min(long longValue1, long longValue2) { return Math.Min(longValue1, longValue2); }
		public static float Min(float floatValue1, float floatValue2) { return Math.Min(floatValue1, floatValue2); }
		public static double Min(double doubleValue1, double doubleValue2) { return Math.Min(doubleValue1, doubleValue2); }
		public static double Pow(double x, double y) { return Math.Pow(x, y); }
		public static double Sin(double value) { return Math.Sin(value); }
		public static double Sinh(double value) { return Math.Sinh(value); }
		/// <summary>
		/// Negative input gives NaN.
		/// </summary>
		public static double Sqrt(double value) { return Math.Sqrt(value); }
		public static double Tan(double value) { return Math.Tan(value); }
		public static double Tanh(double value) { return Math.Tanh(value); }
	}
}
