using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Layout frame.
    /// </summary>
    [ComVisible(true)]
    public class LayoutFrame
    {
        /// <summary>
        /// The X coordinate.
        /// </summary>
        public int X { get; set; }

        /// <summary>
        /// The Y coordinate.
        /// </summary>
        public int Y { get; set; }

        /// <summary>
        /// The width value.
        /// </summary>
        public int Width { get; set; }

        /// <summary>
        /// The height value.
        /// </summary>
        public int Height { get; set; }

        /// <summary>
        /// The view identifier, used for client-side rendering.
        /// </summary>
        public string ViewId { get; set; }

        /// <summary>
        /// Creates a layout frame.
        /// </summary>
        private LayoutFrame()
        {
        }

        /// <summary>
        /// Creates a layout frame.
        /// </summary>
        /// <param name="x">The X coordinate.</param>
        /// <param name="y">The Y coordinate.</param>
        /// <param name="width">The width value.</param>
        /// <param name="height">The height value.</param>
        public LayoutFrame(int x, int y, int width, int height)
        {
            // ViewId is not set here and stays null.
            X = x;
            Y = y;
            Width = width;
            Height = height;
        }
        
        /// <summary>
        /// Determines if the instance is equal to the specified instance.
        /// </summary>
        /// <param name="layoutFrame">An instance to compare.</param>
        public bool IsEquivalent(LayoutFrame layoutFrame)
        {
            // Only the geometry is compared, ViewId is ignored. A null argument throws.
            return layoutFrame.X == X && layoutFrame.Y == Y && layoutFrame.Width == Width && layoutFrame.Height == Height;
        }

        /// <summary>
        /// Serializes an object to JSON.
        /// </summary>
        public string ToJson()
        {
            return ToJson(this);
        }

        /// <summary>
        /// Serializes an object to JSON.
        /// </summary>
        /// <param name="layoutFrame">The object.</param>
        public static string ToJson(LayoutFrame layoutFrame)
        {
            return JsonSerializer.SerializeObject(layoutFrame, (r, jsonObject) =>
            {
                // ViewId is not written, so it does not survive a JSON round trip.
                jsonObject["x"] = r.X.ToString();
                jsonObject["y"] = r.Y.ToString();
                jsonObject["width"] = r.Width.ToString();
                jsonObject["height"] = r.Height.ToString();
            });
        }

        /// <summary>
        /// Deserializes an object from JSON.
        /// </summary>
        /// <param name="layoutFrameJson">The JSON string.</param>
        public static LayoutFrame FromJson(string layoutFrameJson)
        {
            return JsonSerializer.DeserializeObject(layoutFrameJson, () =>
            {
                // Parameterless constructor reserved for deserialization. Missing keys leave
                // coordinates at 0.
                return new LayoutFrame();
            }, (rectangle, key, valueJson) =>
            {
                switch (key)
                {
                    case "x":
                        rectangle.X = ParseAssistant.ParseIntegerValue(valueJson);
                        break;
                    case "y":
                        rectangle.Y = ParseAssistant.ParseIntegerValue(valueJson);
                        break;
                    // The short keys "w" and "h" are accepted as well, although ToJson writes only
                    // "width" and "height".
                    case "w":
                    case "width":
                        rectangle.Width = ParseAssistant.ParseIntegerValue(valueJson);
                        break;
                    case "h":
                    case "height":
                        rectangle.Height = ParseAssistant.ParseIntegerValue(valueJson);
                        break;
                }
            });
        }

        /// <summary>
        /// Returns a layout frame using the specified layout scale and size values.
        /// </summary>
        /// <param name="scale">The layout frame scale.</param>
        /// <param name="outerWidth">The outer width.</param>
        /// <param name="outerHeight">The outer height.</param>
        /// <param name="innerWidth">The inner width.</param>
        /// <param name="innerHeight">The inner height.</param>
        public static LayoutFrame GetScaledFrame(LayoutScale scale, int outerWidth, int outerHeight, int innerWidth, int innerHeight)
        {
            var x = 0;
            var y = 0;
            var width = outerWidth;
            var height = outerHeight;
            // This branch runs first so the ratio math below never divides by zero. Only an axis
            // with a zero dimension collapses, centred on the outer extent. Outer 640x480 with
            // inner 0x240 gives x 320, width 0 and height 480.
            if (outerWidth == 0 || outerHeight == 0 || innerWidth == 0 || innerHeight == 0)
            {
                if (outerWidth == 0 || innerWidth == 0)
                {
                    width = 0;
                    x = (outerWidth / 2);
                }
                if (outerHeight == 0 || innerHeight == 0)
                {
                    height = 0;
                    y = (outerHeight / 2);
                }
            }
            else if (scale == LayoutScale.Contain)
            {
                // Contain fits the whole inner area inside the outer one. Outer 640x360 with inner
                // 640x480 gives width (int)(360 × 1.3333) = 480 and x 80, so the frame is (80, 0,
                // 480, 360). Equal ratios keep the full outer frame.
                var outerRatio = ((float)outerWidth / (float)outerHeight);
                var innerRatio = ((float)innerWidth / (float)innerHeight);
                if (outerRatio > innerRatio)
                {
                    width = (int)(outerHeight * innerRatio);
                    x = ((outerWidth - width) / 2);
                }
                else if (outerRatio < innerRatio)
                {
                    height = (int)(outerWidth / innerRatio);
                    y = ((outerHeight - height) / 2);
                }
            }
            else if (scale == LayoutScale.Cover)
            {
                // Cover fills the outer area, so the frame can exceed it and start at a negative
                // offset. Outer 640x480 with inner 1280x720 gives width 853 and x = (640 - 853) /
                // 2 = -106, since integer division truncates toward zero.
                var outerRatio = ((float)outerWidth / (float)outerHeight);
                var innerRatio = ((float)innerWidth / (float)innerHeight);
                if (outerRatio < innerRatio)
                {
                    width = (int)(outerHeight * innerRatio);
                    x = ((outerWidth - width) / 2);
                }
                else if (outerRatio > innerRatio)
                {
                    height = (int)(outerWidth / innerRatio);
                    y = ((outerHeight - height) / 2);
                }
            }
            // Any other scale value returns the full outer frame.
            return new LayoutFrame(x, y, width, height);
        }
    }
}
