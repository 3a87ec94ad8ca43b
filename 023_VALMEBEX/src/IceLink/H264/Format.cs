/*
 * Builds H.264 video format descriptions by passing VideoFormat.H264Name and the chosen parameters
 * to the VideoFormat base constructors. Each constructor that takes a packetization mode hands it
 * over as its decimal string, so 1 becomes "1", which is the text that Packetizer and Depacketizer
 * parse back into a number.
 */
namespace VALMEBEX.IceLink.H264
{
    [System.Runtime.InteropServices.ComVisible(true)]
    public class Format : VideoFormat
    {
        public Format()
            : base(VideoFormat.H264Name)
        {
        }

        public Format(int clockRate)
            : base(VideoFormat.H264Name, clockRate)
        {
        }

        public Format(int clockRate, int packetizationMode)
            : base(VideoFormat.H264Name, clockRate, packetizationMode.ToString())
        {
        }

        public Format(int clockRate, ProfileLevelId profileLevelId, int packetizationMode)
            : base(VideoFormat.H264Name, clockRate, profileLevelId.Profile, profileLevelId.Level, packetizationMode.ToString())
        {
        }

        public Format(int clockRate, string profile, string level, int packetizationMode)
            : base(VideoFormat.H264Name, clockRate, profile, level, packetizationMode.ToString())
        {
        }

        /// <summary>
        /// The overloads without a clock rate fix it at 90000. This one also passes no
        /// packetization mode to the base.
        /// </summary>
        public Format(ProfileLevelId profileLevelId)
            : base(VideoFormat.H264Name, 90000, profileLevelId.Profile, profileLevelId.Level)
        {
        }

        public Format(ProfileLevelId profileLevelId, int packetizationMode)
            : base(VideoFormat.H264Name, 90000, profileLevelId.Profile, profileLevelId.Level, packetizationMode.ToString())
        {
        }

        public Format(string profile, string level, int packetizationMode)
            : base(VideoFormat.H264Name, 90000, profile, level, packetizationMode.ToString())
        {
        }
    }
}
