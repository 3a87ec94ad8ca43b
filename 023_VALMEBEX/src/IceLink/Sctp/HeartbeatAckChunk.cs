/*
 * Builds and reads an SCTP HEARTBEAT ACK chunk, whose value is a single heartbeat-info parameter
 * after the 4-byte header. GetBytes returns null when no parameter is set. ParseBytes returns null
 * with offsetPlus 0 on any exception, including a cast failure when the parsed parameter is not
 * heartbeat info.
 */
using System;
using System.Collections.Generic;
using System.Text;

namespace VALMEBEX.IceLink.Sctp
{
    internal class HeartbeatAckChunk : ControlChunk
    {
		public TlvParameter HeartbeatInfo { get; set; }

		public HeartbeatAckChunk(TlvParameter heartbeatInfo)
		{
			Type = ChunkType.HeartbeatAck;

			HeartbeatInfo = heartbeatInfo;

			CanBundleWithDataAndSackChunks = false;

			Unrecognized = false;
		}

		public override byte[] GetBytes()
		{
			return GetBytes(this);
		}

		public static byte[] GetBytes(HeartbeatAckChunk chunk)
		{
			var bytes = new ByteCollection();

			bytes.Add(chunk.Type);
			bytes.Add(0); // Flags ignored

			var heartbeatParameter = chunk.HeartbeatInfo;
			if(heartbeatParameter == null)
			{
				return null;
			}
			else
			{
				bytes.AddRange(heartbeatParameter.GetBytes());

				// Count holds type, flags and the parameter, and the 2 added covers the length
				// field inserted at index 2. A 12-byte parameter gives 2 + 14 = 16.
				int length = 2 + bytes.Count;

				bytes.InsertRange(2, Binary.ToBytes16(length, false));

				return bytes.ToArray();
			}
		}

		public static HeartbeatAckChunk ParseBytes(byte[] bytes, out int offsetPlus)
		{
			try
			{
				// Length
				int length = Binary.FromBytes16(bytes, 2, false);

				// Chunk value
				int offset = 4;
				// A declared length below the 4-byte header size is rejected before any parameter
				// is read.
				if (length < 4)
				{
					offsetPlus = offset;
					Log.Debug("SCTP received improperly formatted Heartbeat Ack chunk");
					return null;
				}

				// Heartbeat Info (optional)
				var heartbeatInfo = (HeartbeatInfoChunkParameter)TlvParameter.ParseBytes(bytes, offset, out offsetPlus);
				offset += offsetPlus;

				offsetPlus = offset;

				return new HeartbeatAckChunk(heartbeatInfo);
			}
			catch (Exception)
			{
				offsetPlus = 0;
				Log.Warn("Could not process SCTP Heartbeat Ack chunk");
				return null;
			}
		}
	}
}
