using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    [ComVisible(true)]
    public class CcmUtility
    {
        # region Public Methods

        /// <summary>
        /// Returns the difference in sequence numbers, taking into account wrap-around.
        /// </summary>
        /// <param name="sequenceNumber">The sequence number.</param>
        /// <param name="lastSequenceNumber">The last sequence number.</param>
        public static int GetSequenceNumberDelta(int sequenceNumber, int lastSequenceNumber)
        {
            // Sequence numbers are 8-bit. A raw difference outside ±128 is taken to have wrapped,
            // so it is shifted by 256. For example, 2 - 250 = -248 becomes 8. A difference of
            // exactly ±128 is kept as is.
            int delta = sequenceNumber - lastSequenceNumber;
            if (delta < -128)
            {
                delta = delta + 256;
            }
            else if (delta > 128)
            {
                delta = delta - 256;
            }
            return delta;
        }

        # endregion
    }
}
