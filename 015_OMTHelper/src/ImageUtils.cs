/*
 * Paints a checkerboard used behind thumbnails, and checks whether a received frame's raw bytes
 * hold anything other than empty or fully opaque blocks. Both helpers work on System.Drawing types
 * and unmanaged memory, and the caller owns and must dispose the bitmap that is returned.
 */
using System;
using System.Drawing;
using System.Runtime.InteropServices;

namespace OMTHelper
{
    class ImageUtils
    {
        const Int64 OPAQUE = unchecked((Int64)0xFF000000FF000000);
        /// <summary>
        /// Fills the image row by row with 8-pixel squares. Toggle flips once per row, so each row
        /// starts on the opposite colour to the row above, and the first row starts dark. Squares
        /// past the right or bottom edge are clipped, so 160x90 gives 20 columns and 12 rows, the
        /// last only 2 pixels tall.
        /// </summary>
        public static Bitmap CreateGrid(Size sz)
        {
            using (var lightBrush = new SolidBrush(Color.White))
            using (var darkBrush = new SolidBrush(Color.LightGray))
            {
                bool dark = false;
                bool toggle = false;
                Bitmap bmp = new Bitmap(sz.Width, sz.Height);
                using (Graphics g = Graphics.FromImage(bmp))
                {
                    int x = 0;
                    int y = 0;
                    int len = 8;
                    while (y < sz.Height)
                    {
                        toggle = !toggle;
                        dark = toggle;
                        while (x < sz.Width)
                        {
                            if (dark)
                                g.FillRectangle(darkBrush, new Rectangle(x, y, len, len));
                            else
                                g.FillRectangle(lightBrush, new Rectangle(x, y, len, len));
                            x += len;
                            dark = !dark;
                           
                        }
                        
                        y += len;
                        x = 0;
                    }
                }
                return bmp;
            }
        }

        /// <summary>
        /// Reads the buffer in 8-byte blocks and reports blank only if every block is zero or
        /// equals OPAQUE. A null buffer or non-positive stride counts as blank. Stride 640 and
        /// height 360 give 230400 bytes, so 28800 reads; any bytes past the last whole block are
        /// not read.
        /// </summary>
        public static bool IsBlank(libomtnet.OMTMediaFrame frame)
        {
            if (frame.Data != System.IntPtr.Zero && frame.Stride > 0)
            {
                int lines = (frame.Stride * frame.Height) >> 3; // divide by 8
                for (int i = 0; i < lines; i++)
                {
                    Int64 pixels = Marshal.ReadInt64(frame.Data, i * 8);
                    if (pixels != 0 && pixels != OPAQUE)
                    {
                        return false;
                    }
                }

            }
            return true;
        }
    }
}
