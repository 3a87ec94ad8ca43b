/*
 * Holds the three bytes of an H.264 profile-level-id (profile, profile-iop and level) and converts
 * between them and hex text. The constructors accept the whole six-digit string, a four-digit
 * profile string with a two-digit level string, or the three numbers. ToString joins the bytes
 * back into hex, and Profile and Level cut fixed pieces from that string, which is how Format gets
 * its parameters. GetMaxEncoding maps the level onto a fixed table of bitrate, frame rate and
 * frame size.
 */
using System;
using System.Text;

namespace VALMEBEX.IceLink.H264
{
    [System.Runtime.InteropServices.ComVisible(true)]
    public class ProfileLevelId
    {
        /// <summary>
        /// Default is constrained baseline at level 31, the bytes 0x42, 0xE0 and 0x1F. Each static
        /// getter builds a new instance, so changing one returned object does not affect later
        /// ones.
        /// </summary>
        public static ProfileLevelId Default { get { return ConstrainedBaselineLevel31; } }
        public static ProfileLevelId BaselineLevel10 { get { return new ProfileLevelId(H264.ProfileIdc.Baseline, 0x00, 10); } }
        public static ProfileLevelId BaselineLevel31 { get { return new ProfileLevelId(H264.ProfileIdc.Baseline, 0x00, 31); } }
        public static ProfileLevelId ConstrainedBaselineLevel10 { get { return new ProfileLevelId(H264.ProfileIdc.Baseline, 0xE0, 10); } }
        public static ProfileLevelId ConstrainedBaselineLevel31 { get { return new ProfileLevelId(H264.ProfileIdc.Baseline, 0xE0, 31); } }
        public static ProfileLevelId MainLevel50 { get { return new ProfileLevelId(H264.ProfileIdc.Main, 0x00, 50); } }
        public static ProfileLevelId HighLevel50 { get { return new ProfileLevelId(H264.ProfileIdc.High, 0x00, 50); } }

        public int ProfileIdc { get; set; }
        public ProfileIop ProfileIop { get; set; }
        public int LevelIdc { get; set; }

        public ProfileLevelId()
        {
        }

        /// <summary>
        /// Expects the first four hex digits as profile and the last two as level, for example
        /// "42e0" and "1f". Null or wrong-length input throws. The first profile byte becomes
        /// ProfileIdc and the second becomes the profile-iop byte.
        /// </summary>
        public ProfileLevelId(string profile, string level)
        {
            if (profile == null)
            {
                throw new Exception("Cannot initialize with null profile.");
            }
            else if (level == null)
            {
                throw new Exception("Cannot initialize with null level.");
            }
            else if (profile.Length != 4)
            {
                throw new Exception(string.Format("Invalid profile. (Length was {0} and should be 4.)", profile.Length.ToString()));
            }
            else if (level.Length != 2)
            {
                throw new Exception(string.Format("Invalid level. (Length was {0} and should be 2.)", level.Length.ToString()));
            }
            var profileBytes = BitAssistant.GetHexBytes(profile);
            var levelBytes = BitAssistant.GetHexBytes(level);

            ProfileIdc = profileBytes[0];
            ProfileIop = new ProfileIop(profileBytes[1]);
            LevelIdc = levelBytes[0];
        }

        /// <summary>
        /// Splits the six digits into pairs. For example, "4d001f" gives ProfileIdc 0x4D,
        /// profile-iop 0x00 and LevelIdc 31.
        /// </summary>
        public ProfileLevelId(string profileLevelId)
        {
            if (profileLevelId == null)
            {
                throw new Exception("Cannot initialize with null profile level ID.");
            }
            else if (profileLevelId.Length != 6)
            {
                throw new Exception(string.Format("Invalid profile level ID. (Length was {0} and should be 6.)", profileLevelId.Length.ToString()));
            }
            var profile = BitAssistant.GetHexBytes(profileLevelId.Substring(0, 2));
            var profileIop = BitAssistant.GetHexBytes(profileLevelId.Substring(2, 2));
            var level = BitAssistant.GetHexBytes(profileLevelId.Substring(4, 2));

            ProfileIdc = profile[0];
            ProfileIop = new ProfileIop(profileIop[0]);
            LevelIdc = level[0];
        }

        /// <summary>
        /// profileIop is cut to a byte here. profileIdc and levelIdc are stored as given and are
        /// only cut to a byte by ToString, so a level of 300 would print as 2c.
        /// </summary>
        public ProfileLevelId(int profileIdc, int profileIop, int levelIdc)
        {
            ProfileIdc = profileIdc;
            ProfileIop = new ProfileIop((byte)profileIop);
            LevelIdc = levelIdc;
        }

        /// <summary>
        /// Profile and Level take characters 0-3 and 4-5 of this string, which relies on two hex
        /// digits per byte.
        /// </summary>
        public override string ToString()
        {
            return BitAssistant.GetHexString(new byte[] { (byte)ProfileIdc, (byte)ProfileIop.DataBuffer.Read8(0), (byte)LevelIdc });
        }

        public string Profile
        {
            get
            {
                return ToString().Substring(0, 4);
            }
        }

        public string Level
        {
            get
            {
                return ToString().Substring(4, 2);
            }
        }

        /// <summary>
        /// Compares the two-digit hex Level without regard to case, so each level number appears
        /// here in hex. For example, LevelIdc 31 prints as 1f and selects the 1280x720 entry. A
        /// level that matches no branch gets the same values as 0a.
        /// </summary>
        public EncodingInfo GetMaxEncoding()
        {
            // LevelIdc 10, as in BaselineLevel10 and ConstrainedBaselineLevel10, prints as 0a and
            // lands here.
            if (String.Equals(Level, "0a", StringComparison.OrdinalIgnoreCase))
            {
                return new EncodingInfo()
                {
                    Bitrate = 0x40,
                    FrameRate = 15.0,
                    Size = new Size(176, 144)
                };
            }
            else if (String.Equals(Level, "0b", StringComparison.OrdinalIgnoreCase))
            {
                return new EncodingInfo()
                {
                    Bitrate = 0xC0,
                    FrameRate = 7.5,
                    Size = new Size(352, 288)
                };
            }
            else if (String.Equals(Level, "0c", StringComparison.OrdinalIgnoreCase))
            {
                return new EncodingInfo()
                {
                    Bitrate = 0x180,
                    FrameRate = 15.2,
                    Size = new Size(352, 288)
                };
            }
            else if (String.Equals(Level, "0d", StringComparison.OrdinalIgnoreCase))
            {
                return new EncodingInfo()
                {
                    Bitrate = 0x300,
                    FrameRate = 30.0,
                    Size = new Size(352, 288)
                };
            }
            else if (String.Equals(Level, "14", StringComparison.OrdinalIgnoreCase))
            {
                return new EncodingInfo()
                {
                    Bitrate = 0x07D0,
                    FrameRate = 30.0,
                    Size = new Size(352, 288)
                };
            }
            else if (String.Equals(Level, "15", StringComparison.OrdinalIgnoreCase))
            {
                return new EncodingInfo()
                {
                    Bitrate = 0x0FA0,
                    FrameRate = 25.0,
                    Size = new Size(352, 576)
                };
            }
            else if (String.Equals(Level, "16", StringComparison.OrdinalIgnoreCase))
            {
                return new EncodingInfo()
                {
                    Bitrate = 0x0FA0,
                    FrameRate = 12.5,
                    Size = new Size(720, 576)
                };
            }
            else if (String.Equals(Level, "1e", StringComparison.OrdinalIgnoreCase))
            {
                return new EncodingInfo()
                {
                    Bitrate = 0x2710,
                    FrameRate = 25.0,
                    Size = new Size(720, 576)
                };
            }
            else if (String.Equals(Level, "1f", StringComparison.OrdinalIgnoreCase))
            {
                // BaselineLevel31 and Default both reach this entry, since 31 prints as 1f.
                return new EncodingInfo()
                {
                    Bitrate = 0x36B0,
                    FrameRate = 30.0,
                    Size = new Size(1280, 720)
                };
            }
            else if (String.Equals(Level, "20", StringComparison.OrdinalIgnoreCase))
            {
                return new EncodingInfo()
                {
                    Bitrate = 0x4E20,
                    FrameRate = 42.2,
                    Size = new Size(1280, 1024)
                };
            }
            else if (String.Equals(Level, "28", StringComparison.OrdinalIgnoreCase))
            {
                return new EncodingInfo()
                {
                    Bitrate = 0x4E20,
                    FrameRate = 30.0,
                    Size = new Size(2048, 1024)
                };
            }
            else if (String.Equals(Level, "29", StringComparison.OrdinalIgnoreCase))
            {
                return new EncodingInfo()
                {
                    Bitrate = 0xC350,
                    FrameRate = 30.0,
                    Size = new Size(2048, 1024)
                };
            }
            else if (String.Equals(Level, "2a", StringComparison.OrdinalIgnoreCase))
            {
                return new EncodingInfo()
                {
                    Bitrate = 0xC350,
                    FrameRate = 60.0,
                    Size = new Size(2048, 1080)
                };
            }
            else if (String.Equals(Level, "32", StringComparison.OrdinalIgnoreCase))
            {
                // MainLevel50 and HighLevel50 carry LevelIdc 50, which prints as 32 and lands
                // here.
                return new EncodingInfo()
                {
                    Bitrate = 0x20F58,
                    FrameRate = 26.7,
                    Size = new Size(3672, 1536)
                };
            }
            else if (String.Equals(Level, "33", StringComparison.OrdinalIgnoreCase))
            {
                return new EncodingInfo()
                {
                    Bitrate = 0x3A980,
                    FrameRate = 26.7,
                    Size = new Size(4096, 2304)
                };
            }
            else if (String.Equals(Level, "34", StringComparison.OrdinalIgnoreCase))
            {
                return new EncodingInfo()
                {
                    Bitrate = 0x3A980,
                    FrameRate = 56.3,
                    Size = new Size(4096, 2304)
                };
            }
            else if (String.Equals(Level, "3c", StringComparison.OrdinalIgnoreCase))
            {
                return new EncodingInfo()
                {
                    Bitrate = 0x3A980,
                    FrameRate = 30.2,
                    Size = new Size(8192, 4320)
                };
            }
            else if (String.Equals(Level, "3d", StringComparison.OrdinalIgnoreCase))
            {
                return new EncodingInfo()
                {
                    Bitrate = 0x75300,
                    FrameRate = 60.4,
                    Size = new Size(8192, 4320)
                };
            }
            else if (String.Equals(Level, "3e", StringComparison.OrdinalIgnoreCase))
            {
                return new EncodingInfo()
                {
                    Bitrate = 0xC3500,
                    FrameRate = 120.9,
                    Size = new Size(8192, 4320)
                };
            }
            // Reached by levels that no branch lists, for example LevelIdc 9 (printed as 09).
            return new EncodingInfo()
            {
                Bitrate = 0x40,
                FrameRate = 15.0,
                Size = new Size(176, 144)
            };
        }
    }
}
