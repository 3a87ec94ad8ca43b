using System;

namespace VALMEBEX.IceLink.Rtp
{

    internal class HeaderAbsSendTime : HeaderExtensionElement
    {
        internal const string FormalName = "http://www.webrtc.org/experiments/rtp-hdrext/abs-send-time";

        /// <summary>
        /// Writes one byte of id and length nibbles, then 3 bytes of time, 4 bytes in all.
        /// </summary>
        internal override void FillBytes(DataBuffer buffer, int offset, out int bytesWritten)
        {
            buffer.Write4(Id, offset, 0);
            // The length nibble stores the data size minus one, so 2 means 3 data bytes.
            buffer.Write4(2, offset, 4);
            buffer.Write24(AbsSendTime24, offset + 1);
            bytesWritten = 4;
        }

        public override int Length
        {
            get
            {
                return 4;
            }
        }

        /// <summary>
        /// The send time in 24bits
        /// </summary>
        /// <remarks>
        /// Gets the 24 bit representation of the NTP timestamp which is the middle 24 bits of the Unix timestamp.
        /// </remarks>
        public int AbsSendTime24
        {
            get;
            private set;
        }
        private HeaderAbsSendTime()
        {
            // -1 marks an id not yet assigned.
            Id = -1;
            Type = HeaderExtensionType.AbsSendTime;
            Form = HeaderExtensionForm.OneByte;
        }

        /// <summary>
        /// Constructor from an RTP timestamp. Id will be added by the
        /// RtpEncoder.
        /// /// </summary>
        /// <param name="ntpTimestamp">The RTP timestamp to construct the header from.</param>
        public HeaderAbsSendTime(long ntpTimestamp)
            : this()
        {
            // Retains 24bits of a 64bit Unix timestamp
            // NTP timestamp 
            // Unix timestamp https://en.wikipedia.org/wiki/Unix_time
            AbsSendTime24 = (((int)BitAssistant.RightShiftLong(ntpTimestamp, 14)) & 0x00FFFFFF);
        }

        /// <summary>
        /// Constructor with all values.
        /// </summary>
        /// <param name="id">The RTP header identifier.</param>
        /// <param name="absSendTime24">The 24-bit NTP counter.</param>
        public HeaderAbsSendTime(int id, int absSendTime24)
          : this()
        {
            Id = id;
            AbsSendTime24 = absSendTime24;
        }

        public static HeaderAbsSendTime ParseBytes(DataBuffer buf, int offset, HeaderExtensionForm form, out int bytesRead)
        {
            // The two-byte form has a whole id byte and a length byte that counts the data bytes,
            // so 3 there matches the nibble 2.
            var headerBytes = form == HeaderExtensionForm.OneByte ? 1 : 2;
            var id = form == HeaderExtensionForm.OneByte ? buf.Read4(offset, 0) : buf.Read8(offset);
            var len = form == HeaderExtensionForm.OneByte ? buf.Read4(offset, 4) : buf.Read8(offset + 1) - 1;
            // Anything other than a length nibble of 2 is rejected, since the time field is always
            // 3 bytes.
            if (len != 2)
            {
                throw new Exception(String.Format("Could not parse abs-send-time RTP header. Declared length {0} does not match expected length of 3.", len.ToString()));
            }
            var time24 = buf.Read24(offset + headerBytes);
            bytesRead = headerBytes + 3;
            return new HeaderAbsSendTime(id, time24);
        }
    }
}
