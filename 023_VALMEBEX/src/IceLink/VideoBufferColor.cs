using System.Runtime.InteropServices;
using System.ServiceModel;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Represents a color in a <see cref="VideoBuffer" />.
    /// </summary>
    [ComVisible(true)]
    public class VideoBufferColor
    {
        /// <summary>
        /// Represents the color red with the factory(R: 255, G: 0, B: 0).
        /// </summary>
        public static VideoBufferColor Red
        {
            // Each accessor returns a new instance, so callers never share or alias the predefined
            // colours.
            get { return new VideoBufferColor(255, 0, 0); }
        }

        /// <summary>
        /// Represents the color green with the factory(R: 0, G: 255, B: 0).
        /// </summary>
        public static VideoBufferColor Green
        {
            get { return new VideoBufferColor(0, 255, 0); }
        }

        /// <summary>
        /// Represents the color blue with the factory(R: 0, G: 0, B: 255).
        /// </summary>
        public static VideoBufferColor Blue
        {
            get { return new VideoBufferColor(0, 0, 255); }
        }

        /// <summary>
        /// Represents the color white with the factory(R: 255, G: 255, B: 255).
        /// </summary>
        public static VideoBufferColor White
        {
            get { return new VideoBufferColor(255, 255, 255); }
        }

        /// <summary>
        /// Represents the color black with the factory(R: 0, G: 0, B: 0).
        /// </summary>
        public static VideoBufferColor Black
        {
            get { return new VideoBufferColor(0, 0, 0); }
        }

        /// <summary>
        /// Gets the color red component.
        /// </summary>
        public int R { get; private set; }

        /// <summary>
        /// Gets the color green component.
        /// </summary>
        public int G { get; private set; }

        /// <summary>
        /// Gets the color blue component.
        /// </summary>
        public int B { get; private set; }

        /// <summary>
        /// Initializes a new instance of a VideoBufferColor with the specified R, G and B
        /// component values.
        /// </summary>
        /// <param name="r">The red component.</param>
        /// <param name="g">The green component.</param>
        /// <param name="b">The blue component.</param>
        public VideoBufferColor(int r, int g, int b)
        {
            this.R = r;
            this.B = b;
            this.G = g;
        }

        /// <summary>
        /// Initializes a new instance of a VideoBufferColor with the specified R, G and B
        /// component values.
        /// </summary>
        /// <param name="hexColor">The color in hex.</param>
        public VideoBufferColor(int hexColor)
        {
            // Unpacks 0xRRGGBB. For example, 0x336699 gives R=0x33, G=0x66, B=0x99. Any bits above
            // bit 23 are masked off.
            this.R = BitAssistant.RightShiftInteger(hexColor, 16) & 255;
            this.G = BitAssistant.RightShiftInteger(hexColor, 8) & 255;
            this.B = hexColor & 255;
        }
    }
}
