// Stand-in for Aurigma GraphicsMill: bitmaps are System.Drawing bitmaps; the PSD reader reads the file header only, not its layers.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.IO;

namespace Aurigma.GraphicsMill
{
    public enum PixelFormat { Format32bppArgb }

    public struct Color
    {
        private readonly System.Drawing.Color m_Color;

        public Color(System.Drawing.Color color) { m_Color = color; }

        public bool IsTransparent { get { return m_Color.A == 0; } }

        public System.Drawing.Color ToGdiPlusColor() { return m_Color; }
    }

    public class Bitmap
    {
        private readonly System.Drawing.Bitmap m_Bitmap;

        public Bitmap(int width, int height, PixelFormat format)
        {
            m_Bitmap = new System.Drawing.Bitmap(width, height, System.Drawing.Imaging.PixelFormat.Format32bppArgb);
        }

        public int Width { get { return m_Bitmap.Width; } }
        public int Height { get { return m_Bitmap.Height; } }

        public Color GetPixel(int x, int y) { return new Color(m_Bitmap.GetPixel(x, y)); }

        /// <summary>
        /// Always writes PNG, whatever the file name's extension, whereas GraphicsMill picks the
        /// format from the extension.
        /// </summary>
        public void Save(string fileName) { m_Bitmap.Save(fileName, System.Drawing.Imaging.ImageFormat.Png); }

        public void Draw(Bitmap source, int x, int y, Transforms.CombineMode mode)
        {
            using (var g = Graphics.FromImage(m_Bitmap))
            {
                g.CompositingMode = CompositingMode.SourceCopy;
                g.DrawImageUnscaled(source.m_Bitmap, x, y);
            }
        }
    }
}

namespace Aurigma.GraphicsMill.Transforms
{
    public enum CombineMode { Copy }
}

namespace Aurigma.GraphicsMill.Codecs.Psd
{
    public enum TextJustification { Left, Right, Center, JustifyAll }

    public class PsdFont
    {
        public string Name { get; internal set; }
        public bool Bold { get; internal set; }
        public bool Italic { get; internal set; }
        public int Weight { get; internal set; }
    }

    public class PsdFrame
    {
        internal Bitmap m_Bitmap;

        public int Index { get; internal set; }
        public string Name { get; internal set; }
        public int X { get; internal set; }
        public int Y { get; internal set; }
        public int Width { get; internal set; }
        public int Height { get; internal set; }
        public bool IsVisible { get; internal set; }
        public bool IsLocked { get; internal set; }
        public float Opacity { get; internal set; }

        public Bitmap GetBitmap() { return m_Bitmap; }
    }

    public class PsdGroupFrame : PsdFrame
    {
        public List<PsdFrame> Frames { get; } = new List<PsdFrame>();
    }

    public class PsdTextFrame : PsdFrame
    {
        public string Text { get; internal set; }
        public PsdFont Font { get; internal set; }
        public float FontSize { get; internal set; }
        public float Leading { get; internal set; }
        public float DpiX { get; internal set; }
        public TextJustification Justification { get; internal set; }
        public bool Underline { get; internal set; }
        public bool Strikeout { get; internal set; }
        public Color Color { get; internal set; }
        public RectangleF TextBox { get; internal set; }
    }

    public class PsdReader
    {
        private readonly int m_Width, m_Height;

        /// <summary>
        /// Reads only the 22-byte header for the width and height, whereas GraphicsMill's reader
        /// also reads the layers.
        /// </summary>
        public PsdReader(string fileName)
        {
            using (var r = new BinaryReader(File.OpenRead(fileName)))
            {
                // Header: "8BPS", version, 6 reserved bytes, channels, then height and width (big-endian).
                var h = r.ReadBytes(22);
                if (h.Length < 22 || h[0] != '8' || h[1] != 'B' || h[2] != 'P' || h[3] != 'S')
                    throw new InvalidDataException("Not a PSD file");
                m_Height = h[14] << 24 | h[15] << 16 | h[16] << 8 | h[17];
                m_Width = h[18] << 24 | h[19] << 16 | h[20] << 8 | h[21];
            }
        }

        public int Width { get { return m_Width; } }
        public int Height { get { return m_Height; } }

        // Layer records are not read by this stand-in.
        public IEnumerable<PsdFrame> Frames { get { throw new NotSupportedException("PSD layers are not read by this stand-in"); } }
        /// <summary>
        /// Returns Frames, so it throws just as Frames does. In GraphicsMill, both properties
        /// enumerate the file's layers.
        /// </summary>
        public IEnumerable<PsdFrame> GroupedFrames { get { return Frames; } }
    }
}
