/*
 * Checks two helpers: CreateGrid draws a checkerboard of 8-pixel squares, and Sanitize keeps only
 * the letters and digits of a source address.
 */
using System;
using System.Drawing;
using Xunit;

namespace OMTHelper.Tests
{
    public class OMTHelperTests
    {
        [Fact]
        public void GridIsACheckerboardOfEightPixelSquares()
        {
            using (Bitmap grid = ImageUtils.CreateGrid(new Size(160, 90)))
            {
                Assert.Equal(Color.LightGray.ToArgb(), grid.GetPixel(0, 0).ToArgb());
                Assert.Equal(Color.White.ToArgb(), grid.GetPixel(8, 0).ToArgb());
                Assert.Equal(Color.White.ToArgb(), grid.GetPixel(0, 8).ToArgb());
                // Pixel (159, 89) lies in square (19, 11); 19 + 11 is even, like square (0, 0), so
                // it is light gray too.
                Assert.Equal(Color.LightGray.ToArgb(), grid.GetPixel(159, 89).ToArgb());
            }
        }

        [Fact]
        public void ThumbnailNamesKeepOnlyLettersAndDigits()
        {
            Assert.Equal("omthost6400Cam1", StringUtils.Sanitize("omt://host:6400/Cam 1"));
        }
    }
}
