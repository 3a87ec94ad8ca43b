using System;
using System.Runtime.InteropServices;
using System.Text;

namespace VALMEBEX.IceLink.Sdp
{
    /// <summary>
    /// Represents bandwidth information for a session or media.
    /// </summary>
    [ComVisible(true)]
    public class Bandwidth
    {
        /// <summary>
        /// The bandwidth type.
        /// </summary>
        public string BandwidthType { get; private set; }

        /// <summary>
        /// The bandwidth value.
        /// </summary>
        public long Value { get; private set; }

        /// <summary>
        /// Creates an instance of the Bandwidth class.
        /// </summary>
        /// <param name="bandwidthType"></param>
        /// <param name="value"></param>
        public Bandwidth(string bandwidthType, long value)
        {
            this.BandwidthType = bandwidthType;
            this.Value = value;
        }

        /// <summary>
        /// Returns a string representation of this bandwidth.
        /// </summary>
        public override string ToString()
        {
            StringBuilder sb = new StringBuilder();
            sb.Append("b=");
            sb.Append(this.BandwidthType);
            sb.Append(":");
            sb.Append(this.Value.ToString());
            return sb.ToString();
        }

        /// <summary>
        /// Parses a bandwidth.
        /// </summary>
        /// <param name="s"></param>
        /// <returns></returns>
        public static Bandwidth Parse(string s)
        {
            // Expects "b=TYPE:VALUE", for example "b=AS:256", which gives the type "AS" and the
            // value 256. A missing colon makes split[1] throw, and any text after a second colon
            // is ignored.
            s = s.Substring(2);
            string[] split = s.Split(':');
            string type = split[0];
            // The value is a long, so a bandwidth larger than int range still round-trips.
            long value = ParseAssistant.ParseLongValue(split[1]);
            return new Bandwidth(type, value);
        }
    }
}
