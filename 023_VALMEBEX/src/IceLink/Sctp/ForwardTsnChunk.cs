/*
 * Builds and reads an SCTP FORWARD TSN chunk: a new cumulative TSN ack followed by optional pairs
 * of stream number and stream sequence number, each pair held as a two-element int array. GetBytes
 * works out the exact size first, checks it against an optional size limit and writes the fields
 * into a pooled buffer. ParseBytes derives the pair count from the declared length and returns
 * null with offsetPlus 0 on any exception.
 */
using System;

namespace VALMEBEX.IceLink.Sctp
{
    internal class ForwardTsnChunk : ControlChunk
    {
		public long NewCumulativeTsnAck { get; set; }
		public int[][] StreamStreamSequencePairs { get; set; }
		/// <summary>
		/// Passing Unset as the size limit turns off the size check in GetBytes; the parameterless
		/// GetBytes does this.
		/// </summary>
		public static int Unset = -1;

		public ForwardTsnChunk(long newCumulativeTsnAck)
			:this(newCumulativeTsnAck, null)
		{
		}

		public ForwardTsnChunk(long newCumulativeTsnAck, int[][] streamStreamSequencePairs)
            : base()
        {
            Type = ChunkType.ForwardCumulativeTSN;

			NewCumulativeTsnAck = newCumulativeTsnAck;
            StreamStreamSequencePairs = streamStreamSequencePairs;

            CanBundleWithDataAndSackChunks = true;

			Unrecognized = false;
		}

        public override byte[] GetBytes()
        {
            return GetBytes(this, Unset);
        }

        public byte[] GetBytes(int sizeLimit)
        {
            return GetBytes(this, sizeLimit);
        }

        public static byte[] GetBytes(ForwardTsnChunk chunk, int sizeLimit)
        {
            int[][] streamStreamSequencePairs = chunk.StreamStreamSequencePairs;
            int numPairs = (streamStreamSequencePairs != null) ? streamStreamSequencePairs.Length : 0;
            // Eight bytes cover the header and the cumulative TSN, plus four bytes per pair, so
            // three pairs give 8 + 12 = 20.
            int length = 8 + (numPairs * 4);

            if (sizeLimit != Unset && length > sizeLimit)
            {
                throw new Exception("SCTP chunk limit is set too low and prevents SCTP Forward TSN chunk dispatching.");
            }

			// Fields are written at fixed offsets: type at 0, flags at 1, length at 2, cumulative
			// TSN at 4, and pairs from 8 as two 16-bit values each.
			var dataBuffer = DataBufferPool.Instance.Take(length);
			dataBuffer.Write8(chunk.Type, 0);
			dataBuffer.Write8(0, 1);
			dataBuffer.Write16(length, 2);
			dataBuffer.Write32(chunk.NewCumulativeTsnAck, 4);
			int offset = 8;
			for (int i = 0; i < numPairs; i++)
			{
				dataBuffer.Write16(streamStreamSequencePairs[i][0], offset);
				dataBuffer.Write16(streamStreamSequencePairs[i][1], offset + 2);
				offset += 4;
			}
			// The array is taken from the buffer before Free is called, and the buffer is not used
			// afterwards.
			byte[] bytes = dataBuffer.ToArray();
			dataBuffer.Free();
			return bytes;
        }

        public static ForwardTsnChunk ParseBytes(byte[] bytes, out int offsetPlus)
        {
            try
            {
                // Length
                int length = Binary.FromBytes16(bytes, 2, false);

                // Chunk value
                long newCumulativeTsnAck = Binary.FromBytes32(bytes, 4, false);
                int offset = 8;
                // Integer division drops any leftover bytes. A length of 22 gives (22 - 8) / 4 = 3
                // pairs, and offsetPlus ends at 20, not 22.
                int numPairs = (length - offset) / 4;
                var forwardTsnChunk = new ForwardTsnChunk(newCumulativeTsnAck);
                if (numPairs > 0)
                {
                    int[][] streamStreamSequencePairs = new int[numPairs][];
                    int stream = -1;
                    int streamSequence = -1;
                    for (int i = 0; i < numPairs; i++)
                    {
                        stream = Binary.FromBytes16(bytes, offset, false);
                        offset += 2;
                        streamSequence = Binary.FromBytes16(bytes, offset, false);
                        offset += 2;
                        streamStreamSequencePairs[i] = new int[] { stream, streamSequence };
                    }
                    forwardTsnChunk.StreamStreamSequencePairs = streamStreamSequencePairs;
                }

                offsetPlus = offset;

                return forwardTsnChunk;
            }
            catch (Exception)
            {
                offsetPlus = 0;
                return null;
            }
        }
    }
}
