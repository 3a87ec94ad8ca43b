using System.Linq;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Matroska
{
    /// <summary>
    /// Represents a Matroska video.
    /// </summary>
    [ComVisible(true)]
    public class Video : Element
    {
        #region Local Storage

        #region IDs

        /// <summary>
        /// The ID for this element.
        /// </summary>
        public static byte[] EbmlId
        {
            get { return new byte[] { 0xE0 }; }
        }

        /// <summary>
        /// These are the element IDs matched by the constructor and written by GetInnerBytes.
        /// </summary>
        private static byte[] PixelWidthId = new byte[] { 0xB0 };
        private static byte[] PixelHeightId = new byte[] { 0xBA };
        private static byte[] PixelCropBottomId = new byte[] { 0x54, 0xAA };
        private static byte[] PixelCropTopId = new byte[] { 0x54, 0xBB };
        private static byte[] PixelCropLeftId = new byte[] { 0x54, 0xCC };
        private static byte[] PixelCropRightId = new byte[] { 0x54, 0xDD };
        private static byte[] DisplayWidthId = new byte[] { 0x54, 0xB0 };
        private static byte[] DisplayHeightId = new byte[] { 0x54, 0xBA };
        private static byte[] DisplayUnitId = new byte[] { 0x54, 0xB2 };

        #endregion

        #endregion

        #region Properties

        /// <summary>
        /// The ID for this element.
        /// </summary>
        public override byte[] Id
        {
            get { return EbmlId; }
        }

        /// <summary>
        /// Gets or sets the pixel width.
        /// </summary>
        public long PixelWidth { get; set; }

        /// <summary>
        /// Gets or sets the pixel height.
        /// </summary>
        public long PixelHeight { get; set; }

        /// <summary>
        /// Gets or sets the pixel crop bottom.
        /// </summary>
        public long PixelCropBottom { get; set; }

        /// <summary>
        /// Gets or sets the pixel crop top.
        /// </summary>
        public long PixelCropTop { get; set; }

        /// <summary>
        /// Gets or sets the pixel crop left.
        /// </summary>
        public long PixelCropLeft { get; set; }

        /// <summary>
        /// Gets or sets the pixel crop right.
        /// </summary>
        public long PixelCropRight { get; set; }

        /// <summary>
        /// Gets or sets the display width.
        /// </summary>
        public long? DisplayWidth { get; set; }

        /// <summary>
        /// Gets or sets the display height.
        /// </summary>
        public long? DisplayHeight { get; set; }

        /// <summary>
        /// Gets or sets the display unit.
        /// </summary>
        public long DisplayUnit { get; set; }

        #endregion

        #region Defaults

        /// <summary>
        /// The default value for the pixel crop bottom field.
        /// </summary>
        public static long DefaultPixelCropBottom { get { return 0; } }

        /// <summary>
        /// The default value for the pixel crop top field.
        /// </summary>
        public static long DefaultPixelCropTop { get { return 0; } }

        /// <summary>
        /// The default value for the pixel crop left field.
        /// </summary>
        public static long DefaultPixelCropLeft { get { return 0; } }

        /// <summary>
        /// The default value for the pixel crop right field.
        /// </summary>
        public static long DefaultPixelCropRight { get { return 0; } }

        /// <summary>
        /// The default value for the display unit field.
        /// </summary>
        public static long DefaultDisplayUnit { get { return VideoDisplayUnit.Pixels; } }

        #endregion

        #region Constructors

        /// <summary>
        /// Creates a video.
        /// </summary>
        public Video() : base()
        {
            // Crop values and display unit start at their defaults, so a parsed video missing them
            // reads as uncropped and in pixels.
            PixelCropBottom = DefaultPixelCropBottom;
            PixelCropTop = DefaultPixelCropTop;
            PixelCropLeft = DefaultPixelCropLeft;
            PixelCropRight = DefaultPixelCropRight;
            DisplayUnit = DefaultDisplayUnit;
        }

        /// <summary>
        /// Creates a video from the specified bytes.
        /// </summary>
        /// <param name="bytes">The bytes to use.</param>
        public Video(byte[] bytes)
            : this()
        {
            var position = 0;
            // Each pass consumes one ID and value pair, with position advanced through the out
            // parameters.
            while (position < bytes.Length)
            {
                var id = Element.ReadId(bytes, position, out position);
                var value = Element.ReadValue(bytes, position, out position);

                if (Element.Compare(id, PixelWidthId))
                {
                    PixelWidth = Element.ReadUnsignedInteger(value);
                }
                else if (Element.Compare(id, PixelHeightId))
                {
                    PixelHeight = Element.ReadUnsignedInteger(value);
                }
                else if (Element.Compare(id, PixelCropBottomId))
                {
                    PixelCropBottom = Element.ReadUnsignedInteger(value);
                }
                else if (Element.Compare(id, PixelCropTopId))
                {
                    PixelCropTop = Element.ReadUnsignedInteger(value);
                }
                else if (Element.Compare(id, PixelCropLeftId))
                {
                    PixelCropLeft = Element.ReadUnsignedInteger(value);
                }
                else if (Element.Compare(id, PixelCropRightId))
                {
                    PixelCropRight = Element.ReadUnsignedInteger(value);
                }
                else if (Element.Compare(id, DisplayWidthId))
                {
                    DisplayWidth = Element.ReadUnsignedInteger(value);
                }
                else if (Element.Compare(id, DisplayHeightId))
                {
                    DisplayHeight = Element.ReadUnsignedInteger(value);
                }
                else if (Element.Compare(id, DisplayUnitId))
                {
                    DisplayUnit = Element.ReadUnsignedInteger(value);
                }
                else
                {
                    // Unrecognized child IDs are logged and skipped, and parsing continues.
                    Log.Warn("Unrecognized ID in MatroskaVideo: " + BitAssistant.GetHexString(id));
                }
            }
        }

        #endregion

        #region Methods

        /// <summary>
        /// Gets the bytes that represent this element.
        /// </summary>
        protected override byte[] GetInnerBytes()
        {
            var stream = new ByteOutputStream();

            // Pixel width and height are always written, even when zero.
            WriteUnsignedInteger(PixelWidth, PixelWidthId, stream);
            WriteUnsignedInteger(PixelHeight, PixelHeightId, stream);
            // Crop values are written only when nonzero, unless WriteDefaultValues forces them
            // out.
            if (WriteDefaultValues || PixelCropBottom != DefaultPixelCropBottom)
            {
                WriteUnsignedInteger(PixelCropBottom, PixelCropBottomId, stream);
            }
            if (WriteDefaultValues || PixelCropTop != DefaultPixelCropTop)
            {
                WriteUnsignedInteger(PixelCropTop, PixelCropTopId, stream);
            }
            if (WriteDefaultValues || PixelCropLeft != DefaultPixelCropLeft)
            {
                WriteUnsignedInteger(PixelCropLeft, PixelCropLeftId, stream);
            }
            if (WriteDefaultValues || PixelCropRight != DefaultPixelCropRight)
            {
                WriteUnsignedInteger(PixelCropRight, PixelCropRightId, stream);
            }
            // When defaults are forced and no display width is set, it falls back to the pixel
            // width, for example 640 when PixelWidth is 640.
            if (WriteDefaultValues || DisplayWidth != null)
            {
                if (WriteDefaultValues)
                {
                    if (DisplayWidth == null)
                    {
                        // This assignment persists on the object, so later serializations write
                        // the same width even after defaults are turned off.
                        DisplayWidth = PixelWidth;
                    }
                }
                WriteUnsignedInteger(DisplayWidth.Value, DisplayWidthId, stream);
            }
            if (WriteDefaultValues || DisplayHeight != null)
            {
                if (WriteDefaultValues)
                {
                    if (DisplayHeight == null)
                    {
                        // When defaults are forced, display height likewise falls back to the
                        // pixel height and keeps that value afterwards.
                        DisplayHeight = PixelHeight;
                    }
                }
                WriteUnsignedInteger(DisplayHeight.Value, DisplayHeightId, stream);
            }
            // The display unit is written only when it is not pixels, unless defaults are forced.
            if (WriteDefaultValues || DisplayUnit != DefaultDisplayUnit)
            {
                WriteUnsignedInteger(DisplayUnit, DisplayUnitId, stream);
            }

            return stream.ToArray();
        }

        #endregion
    }
}
