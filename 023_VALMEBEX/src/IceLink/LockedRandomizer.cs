/*
 * Lets threads on different threads draw random values safely from one shared Randomizer, because
 * every method holds the same lock for its single call.
 */
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    [ComVisible(true)]
    public static class LockedRandomizer
    {
        /// <summary>
        /// This one instance is shared by all callers, and it is touched only under RandomLock.
        /// </summary>
        private static readonly Randomizer Randomizer = new Randomizer();

        private static readonly object RandomLock = new object();

        public static int Next()
        {
            lock (RandomLock)
            {
                return Randomizer.Next();
            }
        }


        public static long NextLong()
        {
            lock (RandomLock)
            {
                // Scales NextDouble by long.MaxValue and truncates. For example, a draw of 0.5
                // gives roughly long.MaxValue / 2.
                return (long)(Randomizer.NextDouble() * long.MaxValue);
            }
        }

        public static int Next(int maxValue)
        {
            lock (RandomLock)
            {
                return Randomizer.Next(maxValue);
            }
        }

        public static int Next(int minValue, int maxValue)
        {
            lock (RandomLock)
            {
                return Randomizer.Next(minValue, maxValue);
            }
        }

        public static void NextBytes(byte[] buffer)
        {
            lock (RandomLock)
            {
                Randomizer.NextBytes(buffer);
            }
        }

        public static double NextDouble()
        {
            lock (RandomLock)
            {
                return Randomizer.NextDouble();
            }
        }

        public static string RandomString(int size)
        {
            lock (RandomLock)
            {
                return Randomizer.RandomString(size);
            }
        }
    }
}
