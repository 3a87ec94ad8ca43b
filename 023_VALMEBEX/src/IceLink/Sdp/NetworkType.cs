using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Sdp
{
    /// <summary>
    /// Represents well known network types (max 17 characters).
    /// </summary>
    [ComVisible(true)]
    public static class NetworkType
    {
        /// <summary>
        /// Internet
        /// </summary>
        public static string Internet
        {
            // "IN" is the only network type defined here; Origin uses it by default.
            get { return "IN"; }
        }
    }
}
