/*
 * Copies pixel rows between System.Drawing bitmaps and VideoBuffer objects in both directions. The
 * public methods check that the bitmap's pixel format agrees with the buffer's byte order: BGR or
 * BGRA on little-endian platforms, RGB or ARGB on big-endian ones. They throw on a mismatch. The
 * private overloads create whichever side is missing, then pass both to the NoCheck methods. Those
 * methods compare dimensions, lock the bitmap bits, copy one row at a time with Marshal.Copy, and
 * unlock in a finally block.
 */
using System;
using System.Linq;
using VALMEBEX.IceLink;
using System.Drawing.Imaging;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Utility class for working with bitmaps.
    /// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public class ImageUtility
	{
        /// <summary>
        /// Converts a bitmap to an image buffer.
        /// </summary>
        /// <param name="bitmap">The bitmap.</param>
        public static VideoBuffer BitmapToBuffer(System.Drawing.Bitmap bitmap)
        {
            // Both 24-bit and 32-bit bitmaps are accepted here. The buffer is still given three
            // bytes per pixel, because the copy locks the bitmap as Format24bppRgb.
            if (bitmap.PixelFormat == System.Drawing.Imaging.PixelFormat.Format24bppRgb || bitmap.PixelFormat == System.Drawing.Imaging.PixelFormat.Format32bppArgb)
            {
                // Choosing Bgr on little-endian platforms and Rgb otherwise is exactly the pairing
                // the check in the public overload accepts.
                return BitmapToBuffer(bitmap, Platform.Instance.IsLittleEndian ? VideoFormat.Bgr : VideoFormat.Rgb);
            }
            throw new System.Exception("Unsupported bitmap format.");
        }

        private static VideoBuffer BitmapToBuffer(System.Drawing.Bitmap bitmap, VALMEBEX.IceLink.VideoFormat videoFormat)
        {
            var width = bitmap.Width;
            var height = bitmap.Height;
            if (width == 0 || height == 0)
            {
                throw new System.Exception("Invalid bitmap width/height.");
            }
            // Rows are packed at three bytes per pixel with no padding. For example, 640 by 480
            // gives a stride of 1920 and a pooled buffer of 921600 bytes.
            var stride = width * 3;
            var dataBuffer = DataBufferPool.Instance.Take(stride * height);
            var buffer = new VideoBuffer(width, height, dataBuffer, videoFormat);
            buffer.Stride = stride;
            BitmapToBuffer(bitmap, buffer);
            return buffer;
        }

        /// <summary>
        /// Converts a bitmap to an image buffer.
        /// </summary>
        /// <param name="bitmap">The bitmap.</param>
        /// <param name="buffer">The image buffer.</param>
        public static void BitmapToBuffer(System.Drawing.Bitmap bitmap, VideoBuffer buffer)
        {
            if (bitmap.PixelFormat == System.Drawing.Imaging.PixelFormat.Format24bppRgb || bitmap.PixelFormat == System.Drawing.Imaging.PixelFormat.Format32bppArgb)
            {
                // && binds tighter than ||, so this reads as (Bgr and little-endian) or (Rgb and
                // big-endian).
                if (buffer.IsBgr && Platform.Instance.IsLittleEndian || buffer.IsRgb && !Platform.Instance.IsLittleEndian)
                {
                    BitmapToBufferNoCheck(bitmap, buffer);
                    return;
                }
            }
            throw new System.Exception("Bitmap format does not match buffer format.");
        }

        private static void BitmapToBufferNoCheck(System.Drawing.Bitmap bitmap, VideoBuffer buffer)
        {
            var width = bitmap.Width;
            var height = bitmap.Height;
            var bitmapWidth = bitmap.Width;
            var bitmapHeight = bitmap.Height;
            // Dimensions are checked before LockBits, so a mismatch throws without leaving the
            // bitmap locked.
            if (bitmapWidth != buffer.Width || bitmapHeight != buffer.Height)
            {
                throw new System.Exception("Bitmap dimensions do not match buffer dimensions.");
            }

            var dataBuffer = buffer.DataBuffer;
            var bufferStride = buffer.Stride;
            var bufferRgbData = dataBuffer.Data;
            // Asking for Format24bppRgb makes GDI+ present the pixels as three-byte rows whatever
            // the bitmap's own format. A 32bpp source therefore arrives in the buffer's layout.
            var bitmapData = bitmap.LockBits(new System.Drawing.Rectangle(0, 0, bitmapWidth, bitmapHeight), System.Drawing.Imaging.ImageLockMode.ReadOnly, System.Drawing.Imaging.PixelFormat.Format24bppRgb);
            try
            {
                // The locked stride can be larger than the buffer stride because GDI+ pads rows to
                // four bytes. For example, width 3 gives 9 bytes of pixels but a stride of 12. For
                // this reason the source and destination positions advance separately.
                var bitmapStride = bitmapData.Stride;
                var bitmapScan0 = bitmapData.Scan0;

                // The destination starts at the data buffer's Index, as in BufferToBitmapNoCheck,
                // so buffers that are a subset of a larger array are written in the right place.
                var srcPos = 0;
                // Starting at Index writes into the right place when the data buffer is a subset
                // of a larger array.
                var destPos = dataBuffer.Index;

                for (int y = 0; y < height; y++)
                {
                    // Only bufferStride bytes are copied per row, so the bitmap's row padding is
                    // left out. The row address is built from a 64-bit integer so it stays correct
                    // for large addresses.
                    System.Runtime.InteropServices.Marshal.Copy(new IntPtr(bitmapScan0.ToInt64() + srcPos), bufferRgbData, destPos, bufferStride);
                    srcPos += bitmapStride;
                    destPos += bufferStride;
                }
            }
            finally
            {
                // Unlocking in finally keeps the bitmap usable even if a row copy throws.
                bitmap.UnlockBits(bitmapData);
            }
        }

        /// <summary>
        /// Converts an image buffer to a bitmap.
        /// </summary>
        /// <param name="buffer">The image buffer.</param>
        public static System.Drawing.Bitmap BufferToBitmap(VideoBuffer buffer)
        {
            // Three-byte buffers map to Format24bppRgb and four-byte buffers map to
            // Format32bppArgb, each only in the byte order native to the platform.
            if (buffer.IsBgr && Platform.Instance.IsLittleEndian || buffer.IsRgb && !Platform.Instance.IsLittleEndian)
            {
                return BufferToBitmap(buffer, System.Drawing.Imaging.PixelFormat.Format24bppRgb);
            }
            else if (buffer.IsBgra && Platform.Instance.IsLittleEndian || buffer.IsArgb && !Platform.Instance.IsLittleEndian)
            {
                return BufferToBitmap(buffer, System.Drawing.Imaging.PixelFormat.Format32bppArgb);
            }
            throw new System.Exception("Unsupported buffer format.");
        }

        private static System.Drawing.Bitmap BufferToBitmap(VideoBuffer buffer, PixelFormat pixelFormat)
        {
            var width = buffer.Width;
            var height = buffer.Height;
            if (width == 0 || height == 0)
            {
                throw new System.Exception("Invalid buffer width/height.");
            }
            // The new bitmap takes the buffer's dimensions, so the dimension check in
            // BufferToBitmapNoCheck passes.
            var bitmap = new System.Drawing.Bitmap(buffer.Width, buffer.Height, pixelFormat);
            BufferToBitmap(buffer, bitmap);
            return bitmap;
        }

        /// <summary>
        /// Converts an image buffer to a bitmap.
        /// </summary>
        /// <param name="buffer">The image buffer.</param>
        /// <param name="bitmap">The bitmap.</param>
        public static void BufferToBitmap(VideoBuffer buffer, System.Drawing.Bitmap bitmap)
        {
            // The bitmap's pixel size and the buffer's byte layout must agree. For example, a Bgra
            // buffer with a 24bpp bitmap is rejected.
            if ((bitmap.PixelFormat == System.Drawing.Imaging.PixelFormat.Format24bppRgb && ((buffer.IsBgr && Platform.Instance.IsLittleEndian || buffer.IsRgb && !Platform.Instance.IsLittleEndian)))
                || (bitmap.PixelFormat == System.Drawing.Imaging.PixelFormat.Format32bppArgb && ((buffer.IsBgra && Platform.Instance.IsLittleEndian || buffer.IsArgb && !Platform.Instance.IsLittleEndian))))
            {
                BufferToBitmapNoCheck(buffer, bitmap);
                return;
            }
            throw new System.Exception("Buffer format does not match bitmap format.");
        }

        private static void BufferToBitmapNoCheck(VideoBuffer buffer, System.Drawing.Bitmap bitmap)
        {
            var width = buffer.Width;
            var height = buffer.Height;
            var bitmapWidth = bitmap.Width;
            var bitmapHeight = bitmap.Height;
            if (width != bitmapWidth || height != bitmapHeight)
            {
                throw new System.Exception("Buffer dimensions do not match bitmap dimensions.");
            }

            var dataBuffer = buffer.DataBuffer;
            // When Stride is zero or negative, rows are taken as three bytes per pixel. For
            // example, width 100 gives 300 bytes.
            var stride = buffer.Stride > 0 ? buffer.Stride : width * 3;
            var rgbData = dataBuffer.Data;
            // The bitmap is locked ReadWrite in its own format, so each copy writes straight into
            // its pixel memory.
            var bitmapData = bitmap.LockBits(new System.Drawing.Rectangle(0, 0, bitmapWidth, bitmapHeight), System.Drawing.Imaging.ImageLockMode.ReadWrite, bitmap.PixelFormat);

            try
            {
                var bitmapStride = bitmapData.Stride;
                var bitmapScan0 = bitmapData.Scan0;

                var srcPos = dataBuffer.Index;
                var destPos = 0;

                for (int y = 0; y < height; y++)
                {
                    // Each row copies stride bytes from the buffer into the bitmap, then skips
                    // ahead by bitmapStride, leaving any row padding untouched.
                    System.Runtime.InteropServices.Marshal.Copy(rgbData, srcPos, new IntPtr(bitmapScan0.ToInt64() + destPos), stride);
                    srcPos += stride;
                    destPos += bitmapStride;
                }
            }
            finally
            {
                bitmap.UnlockBits(bitmapData);
            }
        }
	}
}
