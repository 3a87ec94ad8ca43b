/*
 * The profile byte values for H.264 profiles, used as the first byte of ProfileLevelId. For
 * example, Baseline is 0x42, which ProfileLevelId.Default carries.
 */
namespace VALMEBEX.IceLink.H264
{
    [System.Runtime.InteropServices.ComVisible(true)]
    public class ProfileIdc
    {
        public static int Baseline { get { return 0x42; } }
        public static int Main { get { return 0x4D; } }
        public static int ScalableBaseline { get { return 0x53; } }
        public static int ScalableHigh { get { return 0x56; } }
        public static int Extended { get { return 0x58; } }
        public static int High { get { return 0x64; } }
        public static int High10 { get { return 0x6E; } }
        public static int High422 { get { return 0x7A; } }
        public static int High444 { get { return 0x90; } }
        public static int Cavlc444 { get { return 0x2C; } }
    }
}
