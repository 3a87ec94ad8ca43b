using System.Linq;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Vp8
{
    /// <summary>
    /// Video utility methods for VP8.
    /// </summary>
    [ComVisible(true)]
    public class Utility
    {
        #region Methods
        
        /// <summary>
        /// Derives the width from VP8 buffer (pulls from keyframes only).
        /// </summary>
        /// <param name="buffer">The buffer.</param>
        /// <returns></returns>
        public static int DeriveWidth(DataBuffer buffer)
        {
            return (GetDimension(buffer, 6));
        }

        /// <summary>
        /// Derives the height from VP8 buffer (pulls from keyframes only).
        /// </summary>
        /// <param name="buffer">The buffer.</param>
        public static int DeriveHeight(DataBuffer buffer)
        {
            return (GetDimension(buffer, 8));
        }

        /// <summary>
        /// Width is at offset 6 and height at 8, each stored as 14 bits little-endian with a 2-bit
        /// scale code on top. Scale codes 1 to 3 multiply the value by 2, 5/4 and 5/3, using
        /// integer division. Example: 320 with code 1 gives 640.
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
            // Bit 0 of the first byte is 0 for a key frame, and key frames carry the 3-byte start
            // code at bytes 3 to 5. Ten bytes also covers the width and height fields.
            return (buffer != null && buffer.Length >= 10 &&
                (buffer.Read8(0) & 0x01) == 0 && //(1 bit frame type)
                buffer.Read8(3) == (byte)0x9d &&
                buffer.Read8(4) == (byte)0x01 &&
                buffer.Read8(5) == (byte)0x2a);
        }

        #endregion
    }
}
