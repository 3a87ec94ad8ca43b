/*
 * Serializes and parses an SCTP packet: a common header followed by chunks, with a CRC32c checksum
 * stored in bytes 8 to 11. GetBytes joins the header and chunk bytes, zeroes the checksum field,
 * computes the CRC over the whole packet and writes it back in. VerifyCRC32cChecksum repeats that
 * calculation on received bytes. ParseBytes copies the requested range, reads the header, then
 * reads chunks one after another until the bytes run out, a chunk cannot be read, or an
 * unrecognized chunk says to stop.
 */
using System;
using System.Collections.Generic;

namespace VALMEBEX.IceLink.Sctp
{
    internal class Packet
    {
        /// <summary>
        /// Set only by ParseBytes. It is an empty array, not null, when nothing needs reporting.
        /// </summary>
        public Chunk[] UnrecognizedChunksThatShouldBeReportedToSender { get; private set; }
        public CommonHeader Header { get; set; }
        public Chunk[] Chunks { get; set; }

        public Packet(CommonHeader header, Chunk[] chunks)
        {
            Header = header;
            Chunks = chunks;
        }

        public Byte[] GetBytes()
        {
            return GetBytes(this);
        }

        private static Byte[] GetBytes(Packet packet)
        {
            ByteCollection writer = new ByteCollection();
            byte[] headerBytes = packet.Header.GetBytes();
            writer.AddRange(headerBytes);

            // A chunk whose serialization throws is logged and left out, and the packet is still
            // built from the others.
            for (int i = 0; i < packet.Chunks.Length; i++)
            {
                try
                {
                    byte[] chunkBytes = packet.Chunks[i].GetBytes();
                    writer.AddRange(chunkBytes);
                }
                catch (Exception)
                {
                    Log.Warn("SCTP could not process chunk.");
                }
            }
            //The checksum in the SCTP common header is at offset 8 and is computed over the whole packet with that field set to zero
            Byte[] bytes = writer.ToArray();
            //set dummy bytes
            bytes[8] = 0;
            bytes[9] = 0;
            bytes[10] = 0;
            bytes[11] = 0;
            //compute the crc32c checksum for the entire loaded packet and convert this into Bytes
            byte[] checksumBytes = Binary.ToBytes32(ComputeCRC32cForSCTP(bytes, 0, bytes.Length), false);
            bytes[8] = checksumBytes[0];
            bytes[9] = checksumBytes[1];
            bytes[10] = checksumBytes[2];
            bytes[11] = checksumBytes[3];
            //return the byte array for this entire SCTP packet with the common header, all chunks and the correct checksum
            return bytes;
        }

        /// <summary>
        /// Works on a private copy of the range, so chunk offsets start at 0 within the packet.
        /// </summary>
        public static Packet ParseBytes(Byte[] value, int startIndex, int length)
        {
            try
            {
                Byte[] bytes = new Byte[length];
                BitAssistant.Copy(value, startIndex, bytes, 0, length);
                int sctpPacketReadPosition = 0;
                int offsetPlus;
                CommonHeader commonHeader = CommonHeader.ParseBytes(bytes, out offsetPlus);
                if (commonHeader == null)
                {
                    return null;
                }
                else
                {
                    sctpPacketReadPosition += offsetPlus;
                    List<Chunk> chunkList = new List<Chunk>();
                    List<Chunk> unrecognizedChunkList = new List<Chunk>();
                    Boolean continueProcessingChunks = true;
                    // Each chunk's offsetPlus moves the read position forward. A chunk that cannot
                    // be read ends the loop, but the chunks parsed before it are kept.
                    while (sctpPacketReadPosition < length && continueProcessingChunks)
                    {
                        Chunk chunk = Chunk.ParseBytes(bytes, sctpPacketReadPosition, out offsetPlus);
                        if (chunk == null)
                        {
                            Log.Error("SCTP: could not parse chunk.");
                            continueProcessingChunks = false;
                        }
                        else
                        {
                            sctpPacketReadPosition += offsetPlus;
                            if (chunk.Unrecognized)
                            {
                                if (chunk.ReportToSenderIfItIsNotRecognized && continueProcessingChunks)
                                {
                                    unrecognizedChunkList.Add(chunk);
                                }
                                if (chunk.DoNotProcessFurtherChunksIfItIsNotRecognized)
                                {
                                    continueProcessingChunks = false;
                                }
                            }
                            // Unrecognized chunks are still added to the chunk list, along with
                            // being queued for reporting.
                            chunkList.Add(chunk);
                        }
                    }
                    Chunk[] chunks = null; 
                    // A packet with a valid header but no readable chunks is returned as null.
                    if (chunkList != null && chunkList.Count > 0)
                    {
                        chunks = chunkList.ToArray();
                        Packet packet = new Packet(commonHeader, chunks);
                        packet.UnrecognizedChunksThatShouldBeReportedToSender = unrecognizedChunkList.ToArray();
                        return packet;
                    }
                    else
                    {
                        return null;
                    }
                }
            }
            catch (Exception)
            {
                Log.Debug("SCTP Error: could not read SCTP packet.");
                return null;
            }
        }

        public static Packet ParseBytes(Byte[] value)
        {
            return ParseBytes(value, 0, value.Length);
        }

        /// <summary>
        /// Zeroes the checksum field inside the caller's array, so after this call the buffer no
        /// longer holds the received checksum. Any exception, such as a buffer too short, yields
        /// false.
        /// </summary>
        public static Boolean VerifyCRC32cChecksum(Byte[] sctpBytes, int offset, int len)
        {
            try
            {
                long theirChecksum = Binary.FromBytes32(sctpBytes, 8 + offset, false);
                //receiver sets the checksum value to zeros for calculation purposes
                sctpBytes[8 + offset] = 0;
                sctpBytes[9 + offset] = 0;
                sctpBytes[10 + offset] = 0;
                sctpBytes[11 + offset] = 0;
                return (ComputeCRC32cForSCTP(sctpBytes, offset, len) == theirChecksum);
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// The CRC value is turned into bytes, reversed and read back, so the number returned has
        /// its byte order swapped relative to what the CRC object computed.
        /// </summary>
        public static long ComputeCRC32cForSCTP(byte[] bytes, int offset, int len)
        {
            byte[] bytes1 = Binary.ToBytes32(_Crc32c.Compute(bytes, offset, len), false);
            BitAssistant.Reverse(bytes1);//reverse the byte order
            return Binary.FromBytes32(bytes1, 0, false);
        }

        /// <summary>
        /// A single instance is shared by every packet and every call.
        /// </summary>
        private static Crc32 _Crc32c = new Crc32(Crc32.Crc32cPolynomial);
    }
}
