/*
 * A media control frame that carries a stat frame type and a timestamp.
 */
using System;

namespace VALMEBEX.IceLink
{
    internal class StatControlFrame : MediaControlFrame
    {
        public StatControlFrameType Type
        {
            get;
            set;
        }

        public long Timestamp
        {
            get;
            set;
        }
    }
}
