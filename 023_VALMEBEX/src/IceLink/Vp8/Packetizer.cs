using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Vp8
{
    /// <summary>
    /// A video packetizer for Vp8 streams.
    /// </summary>
    [ComVisible(true)]
    public class Packetizer : VideoPacketizer
    {
        #region Fields

        /// <summary>
        /// Gets the header padding.
        /// </summary>
        public static int HeaderPadding
        {
            get { return 20; }
        }

        #endregion

        #region Properties

        /// <summary>
        /// Gets the label.
        /// </summary>
        /// <value>The label.</value>
        public override string Label
        {
            get
            {
                return "VP8 Packetizer";
            }
        }

        #endregion

        #region Constructors

        /// <summary>
        /// Creates an instance of the Packetizer class.
        /// </summary>
        public Packetizer() :
            base(new Format())
        {
        }

        /// <summary>
        /// Creates an instance of the Packetizer class.
        /// </summary>
        /// <param name="input">An input.</param>
        public Packetizer(IVideoOutput input)
            : this()
        {
            //add input
            AddInput(input);
        }

        #endregion

        #region Methods

        /// <summary>
        /// Does the process frame.
        /// </summary>
        /// <param name="frame">The frame.</param>
        /// <param name="inputBuffer">The input buffer.</param>
        protected override void DoProcessFrame(VideoFrame frame, VideoBuffer inputBuffer)
        {
            var outputBuffer = Packetize(inputBuffer.DataBuffer, inputBuffer.Width, inputBuffer.Height);
            if (outputBuffer != null)
            {
                frame.AddBuffer(outputBuffer);
                RaiseFrame(frame);
            }
        }

        #endregion

        #region Packetization

        /// <summary>
        /// Gets the max packet size.
        /// </summary>
        /// <value>The max packet size.</value>
        public static int MaxPacketSize
        {
            get
            {
                // The budget covers the one-byte VP8 descriptor, leaving 1049 bytes of frame data
                // per packet.
                return 1050;
            }
        }

        private VideoBuffer Packetize(DataBuffer encodedBuffer, int width, int height)
        {
            var packets = new List<Packet>();

            //determine number of packets
            int maxPacketDataSize = MaxPacketSize - 1;
            int numPackets = (int)MathAssistant.Ceil((double)encodedBuffer.Length / maxPacketDataSize);
            if (numPackets == 0)
                numPackets = 1;

            if (numPackets == 1)
            {
                //add all data
                packets.Add(new Packet(encodedBuffer, true));
            }
            else
            {
                //determine how many packets to break file into to meet maximum payload requirement
                int sizePerPacket = encodedBuffer.Length / numPackets;
                // This is the remainder, not a size. The first `remainder` packets carry one extra
                // byte. Example: 2100 bytes in 3 packets gives 700 bytes each.
                int sizeLastPacket = encodedBuffer.Length - (numPackets * sizePerPacket);

                //break file up into individual packets
                int fileOffset = 0;
                for (int i = 0; i < numPackets; i++)
                {
                    int length = sizePerPacket;
                    if (i < sizeLastPacket)
                        length++;

                    // Each packet copies its slice into a new buffer with room for the descriptor.
                    // Only the first slice starts the partition.
                    packets.Add(new Packet(encodedBuffer.Subset(fileOffset, length), i == 0));
                    fileOffset += length;
                }
            }

            //collect packetized data
            var buffers = new DataBuffer[packets.Count];
            var rtpHeaders = new RtpPacketHeader[packets.Count];
            for (int i = 0; i < packets.Count; i++)
            {
                buffers[i] = packets[i].Buffer;
                rtpHeaders[i] = new RtpPacketHeader
                {
                    Marker = (i == packets.Count - 1)
                };
            }

            return new PacketizedVideoBuffer(width, height, buffers, OutputFormat, rtpHeaders);
        }

        #endregion

        #region Teardown

        /// <summary>
        /// Does the destroy.
        /// </summary>
        protected override void DoDestroy()
        {
        }

        #endregion
    }
}
