using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Sdp
{
    /// <summary>
    /// Represents well known media types (max 17 characters).
    /// </summary>
    [ComVisible(true)]
    public static class MediaType
    {
        /// <summary>
        /// Audio
        /// </summary>
        public static string Audio
        {
            get { return "audio"; }
        }

        /// <summary>
        /// Video
        /// </summary>
        public static string Video
        {
            get { return "video"; }
        }

        /// <summary>
        /// Text
        /// </summary>
        public static string Text
        {
            get { return "text"; }
        }

        /// <summary>
        /// Application
        /// </summary>
        public static string Application
        {
            get { return "application"; }
        }

        /// <summary>
        /// Message
        /// </summary>
        public static string Message
        {
            get { return "message"; }
        }

        /// <summary>
        /// Converts a media type to a stream type.
        /// </summary>
        /// <param name="mediaType">The media type.</param>
        /// <returns>The stream type.</returns>
        public static StreamType ToStreamType(string mediaType)
        {
            // Plain string equality is used, so matching is case-sensitive: "Audio" is not matched
            // and falls through to Application.
            if (mediaType == Audio)
            {
                return StreamType.Audio;
            }
            else if (mediaType == Video)
            {
                return StreamType.Video;
            }
            else if (mediaType == Application)
            {
                return StreamType.Application;
            }
            else if (mediaType == Message)
            {
                return StreamType.Message;
            }
            else if (mediaType == Text)
            {
                return StreamType.Text;
            }
            else
            {
                // Any unrecognised or null media type maps to Application rather than failing.
                return StreamType.Application;
            }
        }

        /// <summary>
        /// Converts a stream type to a media type.
        /// </summary>
        /// <param name="streamType">The stream type.</param>
        /// <returns>The media type.</returns>
        public static string FromStreamType(StreamType streamType)
        {
            if (streamType == StreamType.Audio)
            {
                return MediaType.Audio;
            }
            else if (streamType == StreamType.Video)
            {
                return MediaType.Video;
            }
            else if (streamType == StreamType.Application)
            {
                return MediaType.Application;
            }
            else if (streamType == StreamType.Message)
            {
                return MediaType.Message;
            }
            else if (streamType == StreamType.Text)
            {
                return MediaType.Text;
            }
            else
            {
                // Any stream type not listed maps to "application", which mirrors ToStreamType.
                return MediaType.Application;
            }
        }
    }
}
