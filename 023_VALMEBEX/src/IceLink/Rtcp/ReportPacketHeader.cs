/*
 * Keeps the fixed RTCP report header as plain properties and converts it to and from a DataBuffer.
 * ReadFrom parses a new instance, WriteTo lays the fields out at a given offset, and Clone copies
 * all six fields.
 */
using System;

namespace VALMEBEX.IceLink.Rtcp
{
    internal class ReportPacketHeader
    {
        #region Variables/Accessors

        /// <summary>
        /// Four bytes of bit fields, payload type and length, then the four-byte SSRC at offset 4.
        /// </summary>
        public static int FixedHeaderLength
        {
            get
            {
                return 8;
            }
        }

        /// <summary>
        /// SHOULD BE 2
        /// </summary>
        public int Version
        {
            get;
            set;
        }

        public bool Padding
        {
            get;
            set;
        }

        public int ReportBlockCount
        {
            get;
            set;
        }

        public int PayloadType
        {
            get;
            set;
        }

        public int Length
        {
            get;
            set;
        }

        /// <summary>
        /// SSRC
        /// </summary>
        public long SynchronizationSource
        {
            get;
            set;
        }

        #endregion

        #region Constructors

        public ReportPacketHeader()
        {
            Version = 2;
            // A value of -1 marks a field that has not been set; only Version starts with a usable
            // value.
            ReportBlockCount = -1;
            PayloadType = -1;
            Length = -1;
            SynchronizationSource = -1;
        }

        #endregion

        #region Methods

        public ReportPacketHeader Clone()
        {
            return new ReportPacketHeader()
            {
                Version = this.Version,
                Padding = this.Padding,
                ReportBlockCount = this.ReportBlockCount,
                PayloadType = this.PayloadType,
                Length = this.Length,
                SynchronizationSource = this.SynchronizationSource
            };
        }

        /// <summary>
        /// Byte 0 holds Version from bit index 0, Padding at bit 2 and ReportBlockCount from bit 3.
        /// Byte 1 is PayloadType, bytes 2-3 are Length unscaled, and bytes 4-7 are the SSRC.
        /// </summary>
        public void WriteTo(DataBuffer buffer, int offset)
        {
            buffer.Write2(Version, offset, 0);
            buffer.Write1(Padding, offset, 2);
            buffer.Write5(ReportBlockCount, offset, 3);
            buffer.Write8(PayloadType, offset + 1);
            buffer.Write16(Length, offset + 2);
            buffer.Write32(SynchronizationSource, offset + 4);
        }

        /// <summary>
        /// Always reads from offset 0, so the buffer must start at the header. A buffer under 8
        /// bytes gives null.
        /// </summary>
        public static ReportPacketHeader ReadFrom(DataBuffer buffer)
        {
            if (buffer.Length < FixedHeaderLength)
            {
                return null;
            }
            return new ReportPacketHeader()
            {
                Version = buffer.Read2(0, 0),
                Padding = buffer.Read1(0, 2),
                ReportBlockCount = buffer.Read5(0, 3),
                PayloadType = buffer.Read8(1),
                Length = buffer.Read16(2),
                SynchronizationSource = buffer.Read32(4)
            };
        }

        #endregion
    }
}
