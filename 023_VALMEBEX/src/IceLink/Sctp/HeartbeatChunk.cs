/*
 * Builds and reads an SCTP HEARTBEAT chunk, whose value is a single heartbeat-info parameter after
 * the 4-byte header. GetBytes writes type, flags and the parameter, then inserts the length.
 * ParseBytes returns null with offsetPlus 0 on any exception, including a cast failure when the
 * parsed parameter is not heartbeat info.
 */
using System;
using System.Collections.Generic;
using System.Text;

namespace VALMEBEX.IceLink.Sctp
{
    internal class HeartbeatChunk : ControlChunk
    {
		public TlvParameter HeartbeatInfo { get; set; }

		public HeartbeatChunk(TlvParameter heartbeatInfo)
		{
			Type = ChunkType.Heartbeat;

			HeartbeatInfo = heartbeatInfo;

			CanBundleWithDataAndSackChunks = false;

			Unrecognized = false;
		}

        public override byte[] GetBytes()
        {
            return GetBytes(this);
        }

        public static byte[] GetBytes(HeartbeatChunk chunk)
        {
            var bytes = new ByteCollection();

            bytes.Add(chunk.Type);
            bytes.Add(0); // Flags ignored

            var heartbeatParameter = chunk.HeartbeatInfo;
            bytes.AddRange(heartbeatParameter.GetBytes());

			// Count holds type, flags and the parameter, and the 2 added covers the length field
			// inserted at index 2. An 8-byte parameter gives 2 + 10 = 12.
			int length = 2 + bytes.Count;

			bytes.InsertRange(2, Binary.ToBytes16(length, false));

            return bytes.ToArray();
        }

		public static HeartbeatChunk ParseBytes(byte[] bytes, out int offsetPlus)
		{
			try
			{
				// Length
				int length = Binary.FromBytes16(bytes, 2, false);

				// Chunk value
				int offset = 4;
				if (length < 4)
				{
					offsetPlus = offset;
					Log.Debug("SCTP received improperly formatted Heartbeat chunk");
					return null;
				}

				// Heartbeat Info (optional)
				var heartbeatInfo = (HeartbeatInfoChunkParameter)TlvParameter.ParseBytes(bytes, offset, out offsetPlus);
				// The total returned is the 4-byte header plus whatever size the parameter parse
				// reported.
				offset += offsetPlus;

				offsetPlus = offset;

				return new HeartbeatChunk(heartbeatInfo);
			}
			catch (Exception)
			{
				offsetPlus = 0;
				Log.Warn("Could not process SCTP Heartbeat chunk");
				return null;
			}
		}
	}
}
