using System.Linq;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Vp9
{
    /// <summary>
    /// Video utility methods for VP9.
    /// </summary>
    [ComVisible(true)]
    public class Utility
    {
        #region Methods

        /// <summary>
        /// Derives the width from VP9 buffer (pulls from keyframes only).
        /// </summary>
        /// <param name="buffer">The buffer.</param>
        /// <returns></returns>
        public static int DeriveWidth(DataBuffer buffer)
        {
            return (GetDimension(buffer, 6));
        }

        /// <summary>
        /// Derives the height from VP9 buffer (pulls from keyframes only).
        /// </summary>
        /// <param name="buffer">The buffer.</param>
        /// <returns></returns>
        public static int DeriveHeight(DataBuffer buffer)
        {
            return (GetDimension(buffer, 8));
        }

        /// <summary>
        /// The offset selects the 16-bit field: 6 for width, 8 for height. The top 2 bits are a
        /// scale code and the low 14 bits, stored little-endian, hold the value. Example: bytes
        /// 0x80 0x02 give 640, and scale code 2 gives 640*5/4 = 800. The result is 0 for non-key
        /// frames or buffers shorter than 10 bytes.
        /// </summary>
        private static int GetDimension(DataBuffer buffer, int offset)
        {
            if (IsKeyFrame(buffer) && buffer.Length >= 10)
            {
                var expScale = ((buffer.Read8(offset + 1) >> 6) & 3);
                var firstByte = (buffer.Read8(offset) & 0xff);
                var secondByte = ((buffer.Read8(offset + 1) & 0x3f));
                int reportedValue = (secondByte << 8) + firstByte;
                if (expScale == 0)
                    return reportedValue;
                else if (expScale == 1)
                    return reportedValue * 2;
                else if (expScale == 2)
                    return reportedValue * 5 / 4;
                else if (expScale == 3)
                    return reportedValue * 5 / 3;
            }
            return 0;
        }

        /// <summary>
        /// Determines whether the specified buffer is key frame.
        /// </summary>
        /// <param name="buffer">The buffer.</param>
        /// <returns></returns>
        public static bool IsKeyFrame(DataBuffer buffer)
        {
            // https://tools.ietf.org/html/draft-ietf-payload-vp9-05 
            if (buffer != null && buffer.Length > 2)
            {
                int b = 0, o = 0;
                var byte1 = buffer.Read2(b, o);
                o += 2;

                var fieldP = buffer.Read1(b, o++);
                var fieldF = buffer.Read1(b, o++);
                if (fieldP && fieldF)
                    o++;
                var fieldV = buffer.Read1(b, o++);
                if (fieldV)
                    return false; //expect by default

                // Turns a bit position of 8 or more into the following byte.
                while (o >= 8)
                {
                    b++;
                    o -= 8;
                }

                var fieldZ = buffer.Read1(b, o);
                // A clear Z bit is treated as a key frame here.
                return !fieldZ; //non-reference frame indicates keyframe
            }

            return false;
        }

        #endregion
    }
}
