using System;
using System.Linq;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Performs common calculations.
    /// </summary>
    [ComVisible(true)]
    public class MathAssistant
    {
        /// <summary>
        /// The mathematical constant value for Pi.
        /// </summary>
        public static double Pi
        {
            get { return Math.PI; }
        }

        /// <summary>
        /// The mathematical constant value for E.
        /// </summary>
        public static double E
        {
            get { return Math.E; }
        }

        /// <summary>
        /// Calculates the absolute value of an integer.
        /// </summary>
        /// <param name="intValue">The integer.</param>
        /// <returns>The absolute value.</returns>
        public static int Abs(int intValue)
        {
            // Math.Abs throws OverflowException for int.MinValue, because +2147483648 does not fit
            // in an int.
            return Math.Abs(intValue);
        }

        /// <summary>
        /// Calculates the absolute value of a long.
        /// </summary>
        /// <param name="longValue">The long.</param>
        /// <returns>The absolute value.</returns>
        public static long Abs(long longValue)
        {
            // Math.Abs throws OverflowException for long.MinValue as well.
            return Math.Abs(longValue);
        }

        /// <summary>
        /// Calculates the absolute value of a float.
        /// </summary>
        /// <param name="floatValue">The float.</param>
        /// <returns>The absolute value.</returns>
        public static float Abs(float floatValue)
        {
            return Math.Abs(floatValue);
        }

        /// <summary>
        /// Calculates the absolute value of a double.
        /// </summary>
        /// <param name="doubleValue">The double.</param>
        /// <returns>The absolute value.</returns>
        public static double Abs(double doubleValue)
        {
            return Math.Abs(doubleValue);
        }

        /// <summary>
        /// Calculates the acos of a double.
        /// </summary>
        /// <param name="value">The value.</param>
        /// <returns>The acos value.</returns>
        public static double Acos(double value)
        {
            return Math.Acos(value);
        }

        /// <summary>
        /// Calculates the asin of a double.
        /// </summary>
        /// <param name="value">The value.</param>
        /// <returns>The asin value.</returns>
        public static double Asin(double value)
        {
            return Math.Asin(value);
        }

        /// <summary>
        /// Calculates the atan of a double.
        /// </summary>
        /// <param name="value">The value.</param>
        /// <returns>The atan value.</returns>
        public static double Atan(double value)
        {
            return Math.Atan(value);
        }

        /// <summary>
        /// Calculates the atan2 of two doubles where y is the numerator and x
        /// denominator and atan2 finds the corresponding angle.
        /// </summary>
        /// <param name="y">The numerator.</param>
        /// <param name="x">The denominator.</param>
        /// <returns>The angle of the given y and x.</returns>
        public static double Atan2(double y, double x)
        {
            return Math.Atan2(y, x);
        }

        /// <summary>
        /// Calculates the ceiling of a double.
        /// </summary>
        /// <param name="value">The value.</param>
        /// <returns>The ceiled value.</returns>
        public static double Ceil(double value)
        {
            // This rounds toward positive infinity. Example: -1.5 gives -1.
            return Math.Ceiling(value);
        }

        /// <summary>
        /// Calculates the cosine of a double.
        /// </summary>
        /// <param name="value">The value.</param>
        /// <returns>The cosine value.</returns>
        public static double Cos(double value)
        {
            return Math.Cos(value);
        }

        /// <summary>
        /// Calculates the hyperbolic cosine of a double.
        /// </summary>
        /// <param name="value">The value.</param>
        /// <returns>The hyperbolic cosine value.</returns>
        public static double Cosh(double value)
        {
            return Math.Cosh(value);
        }

        /// <summary>
        /// Calculates e raised to the power of a double.
        /// </summary>
        /// <param name="value">The value.</param>
        /// <returns>The exponential value.</returns>
        public static double Exp(double value)
        {
            return Math.Exp(value);
        }

        /// <summary>
        /// Calculates the floor of a double.
        /// </summary>
        /// <param name="value">The value.</param>
        /// <returns>The floored value.</returns>
        public static double Floor(double value)
        {
            // This rounds toward negative infinity. Example: -1.5 gives -2.
            return Math.Floor(value);
        }

        /// <summary>
        /// Calculates the log of a double.
        /// </summary>
        /// <param name="value">The value.</param>
        /// <returns>The log value.</returns>
        public static double Log(double value)
        {
            // This is the natural log (base e). Zero gives negative infinity and a negative value
            // gives NaN.
            return Math.Log(value);
        }

        /// <summary>
        /// Calculates the base-10 log of a double.
        /// </summary>
        /// <param name="value">The value.</param>
        /// <returns>The base-10 log value.</returns>
        public static double Log10(double value)
        {
            return Math.Log10(value);
        }

        /// <summary>
        /// Calculates the max of two integers.
        /// </summary>
        /// <param name="intValue1">The first integer.</param>
        /// <param name="intValue2">The second integer.</param>
        /// <returns>The larger value of the two.</returns>
        public static int Max(int intValue1, int intValue2)
        {
            return Math.Max(intValue1, intValue2);
        }

        /// <summary>
        /// Calculates the max of two longs.
        /// </summary>
        /// <param name="longValue1">The first long.</param>
        /// <param name="longValue2">The second long.</param>
        /// <returns>The larger value of the two.</returns>
        public static long Max(long longValue1, long longValue2)
        {
            return Math.Max(longValue1, longValue2);
        }

        /// <summary>
        /// Calculates the max of two floats.
        /// </summary>
        /// <param name="floatValue1">The first float.</param>
        /// <param name="floatValue2">The second float.</param>
        /// <returns>The larger value of the two.</returns>
        public static float Max(float floatValue1, float floatValue2)
        {
            return Math.Max(floatValue1, floatValue2);
        }

        /// <summary>
        /// Calculates the max of two doubles.
        /// </summary>
        /// <param name="doubleValue1">The first double.</param>
        /// <param name="doubleValue2">The second double.</param>
        /// <returns>The larger value of the two.</returns>
        public static double Max(double doubleValue1, double doubleValue2)
        {
            return Math.Max(doubleValue1, doubleValue2);
        }

        /// <summary>
        /// Calculates the min of two integers.
        /// </summary>
        /// <param name="intValue1">The first integer.</param>
        /// <param name="intValue2">The second integer.</param>
        /// <returns>The smaller value of the two.</returns>
        public static int Min(int intValue1, int intValue2)
        {
            return Math.Min(intValue1, intValue2);
        }

        /// <summary>
        /// Calculates the min of two longs.
        /// </summary>
        /// <param name="longValue1">The first long.</param>
        /// <param name="longValue2">The second long.</param>
        /// <returns>The smaller value of the two.</returns>
        public static long Min(long longValue1, long longValue2)
        {
            return Math.Min(longValue1, longValue2);
        }

        /// <summary>
        /// Calculates the min of two floats.
        /// </summary>
        /// <param name="floatValue1">The first float.</param>
        /// <param name="floatValue2">The second float.</param>
        /// <returns>The smaller value of the two.</returns>
        public static float Min(float floatValue1, float floatValue2)
        {
            return Math.Min(floatValue1, floatValue2);
        }

        /// <summary>
        /// Calculates the min of two doubles.
        /// </summary>
        /// <param name="doubleValue1">The first double.</param>
        /// <param name="doubleValue2">The second double.</param>
        /// <returns>The smaller value of the two.</returns>
        public static double Min(double doubleValue1, double doubleValue2)
        {
            return Math.Min(doubleValue1, doubleValue2);
        }

        /// <summary>
        /// Calculates x raised to the power of y.
        /// </summary>
        /// <param name="x">The base.</param>
        /// <param name="y">The power.</param>
        /// <returns>The exponentiated value.</returns>
        public static double Pow(double x, double y)
        {
            return Math.Pow(x, y);
        }

        /// <summary>
        /// Rounds the specified double to the nearest integer.
        /// </summary>
        /// <param name="value">The value.</param>
        /// <returns>The rounded value.</returns>
        public static double Round(double value)
        {
            // Midpoints round to the even neighbour. Example: 2.5 gives 2, 3.5 gives 4.
            return Math.Round(value);
        }

        /// <summary>
        /// Calculates the sine of a double.
        /// </summary>
        /// <param name="value">The value.</param>
        /// <returns>The sine value.</returns>
        public static double Sin(double value)
        {
            return Math.Sin(value);
        }

        /// <summary>
        /// Calculates the hyperbolic sine of a double.
        /// </summary>
        /// <param name="value">The value.</param>
        /// <returns>The hyperbolic sine value.</returns>
        public static double Sinh(double value)
        {
            return Math.Sinh(value);
        }

        /// <summary>
        /// Calculates the square root of a given double.
        /// </summary>
        /// <param name="value">The value.</param>
        /// <returns>The square rooted value.</returns>
        public static double Sqrt(double value)
        {
            // A negative input gives NaN, not an exception.
            return Math.Sqrt(value);
        }

        /// <summary>
        /// Calculates the tangent of a double.
        /// </summary>
        /// <param name="value">The value.</param>
        /// <returns>The tangent value.</returns>
        public static double Tan(double value)
        {
            return Math.Tan(value);
        }

        /// <summary>
        /// Calculates the hyperbolic tangent of a double.
        /// </summary>
        /// <param name="value">The value.</param>
        /// <returns>The hyperbolic tangent value.</returns>
        public static double Tanh(double value)
        {
            return Math.Tanh(value);
        }
    }
}
