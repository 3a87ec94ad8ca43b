/*
 * Keeps recently sent RTP packets in a fixed-size ring, slotted by sequence number modulo its
 * length, so they can be fetched again by sequence number. Write stores each header and data
 * buffer from a frame's last packetized buffer, replacing the slot's earlier packet, while Read
 * returns a slot only when its stored sequence number matches. One lock guards the array for both.
 */
using System.Threading;
using VALMEBEX.IceLink;
using VALMEBEX.IceLink.Sdp;

namespace VALMEBEX.IceLink.Rtp
{
	internal class SendBuffer<TFrame, TBuffer, TBufferCollection, TFormat>
		where TFrame : MediaFrame<TBuffer, TBufferCollection, TFormat, TFrame>
		where TBuffer : MediaBuffer<TFormat, TBuffer>
		where TBufferCollection : MediaBufferCollection<TBuffer, TBufferCollection, TFormat>
		where TFormat : MediaFormat<TFormat>
	{
		public string Name { get; private set; }

		private PacketPair[] _RtpPacketCache;

		public int Length
		{
			get
			{
				return _RtpPacketCache.Length;
			}
		}

		public SendBuffer(string name, int size)
		{
			Name = name;
			_RtpPacketCache = new PacketPair[size];
		}

		private object _IoLock = new object();
		public bool Write(TFrame frame)
		{
			bool returnValue = false;
			Monitor.Enter(_IoLock); //lock
			try
			{
				// Scans from the last buffer backward, so the loop leaves index one below the
				// packetized buffer; that is why index + 1 is used below (a match at 2 leaves 1).
				var index = frame.Buffers.Length - 1;
				DataBuffer[] dataBuffers = null;
				PacketPair rtpPacket = null;
				while (dataBuffers == null && index >= 0)
				{
					var buffer = frame.Buffers[index];
					if (buffer.Format.IsPacketized)
					{
						dataBuffers = buffer.DataBuffers;
					}
					index--;
				}
				if (dataBuffers != null)
				{
					for (var i = 0; i < dataBuffers.Length; i++)
					{
						dataBuffers[i].Keep();
						rtpPacket = new PacketPair(frame.Buffers[index + 1].RtpHeaders[i], dataBuffers[i]);
						var cacheIndex = rtpPacket.Header.SequenceNumber;
						// Sequence 1030 with Length 1024 lands in slot 6, and the evicted packet's
						// payload is freed to balance the Keep it got when stored.
						var cachedRtpPacket = _RtpPacketCache[cacheIndex % Length];
						if (cachedRtpPacket != null)
						{
							cachedRtpPacket.Payload.Free();
						}
						_RtpPacketCache[cacheIndex % Length] = rtpPacket;
						returnValue = true;
					}
				}
				else
				{
					returnValue = false;
				}
			}
			finally
			{
				Monitor.Exit(_IoLock); //unlock
			}
			return returnValue;
		}

		public PacketPair Read(int rtpSequenceNumber)
		{
			PacketPair packetPair = null;
			Monitor.Enter(_IoLock); //lock
			try
			{
				packetPair = _RtpPacketCache[rtpSequenceNumber % Length];
			}
			finally
			{
				Monitor.Exit(_IoLock); //unlock
			}

			// A packet that shares the slot but has another sequence number, such as 6 against
			// 1030, gives null.
			if (packetPair != null && packetPair.Header.SequenceNumber != rtpSequenceNumber)
				return null;

			return packetPair;
		}
	}
}
