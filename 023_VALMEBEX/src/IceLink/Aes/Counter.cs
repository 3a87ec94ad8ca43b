using System;

namespace VALMEBEX.IceLink.Aes
{
    /// <summary>
    /// Implements AES128 in CTR mode. Defined in RFC 3711's secure RTP protocol.
    /// </summary>
    internal class Counter
    {
        /// <summary>
        /// Key and Salt are kept so Generate can build a fresh context per call without disturbing
        /// the shared Context used by Encrypt.
        /// </summary>
        private DataBuffer Key;
        private DataBuffer Salt;
        /// <summary>
        /// Built lazily on the first Encrypt; bytes 4 to 7 hold salt XOR the SSRC of each call.
        /// </summary>
        private byte[] CounterData;
        private byte[] Offset;
        private byte[] SSRCBytes;
        private CounterContext Context;
        private byte[] PacketIndexBytes;
        private DataBuffer Output;

        /// <summary>
        /// After Clear, Encrypt and Decrypt fail on the null Context; only Generate, which makes
        /// its own context, still works.
        /// </summary>
        public void Clear()
        {
            if (this.Context != null)
            {
                this.Context.Clear();
                this.Context = null;
            }
        }

        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="key">AES128 key.</param>
        /// <param name="salt">AES128 salt.</param>
        public Counter(DataBuffer key, DataBuffer salt)
            : this(key, salt, 65536)
        {
        }

        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="key">AES128 key.</param>
        /// <param name="salt">AES128 salt.</param>
        /// <param name="maxOutputSize">Maximum output buffer size.</param>
        public Counter(DataBuffer key, DataBuffer salt, int maxOutputSize)
        {
            // AES128 needs exactly 16 key bytes; the 14-byte salt fills Offset bytes 0 to 13 and
            // leaves the last two as the block counter.
            if (key.Length != 16)
            {
                throw new Exception("Invalid key length.");
            }

            if (salt.Length != 14)
            {
                throw new Exception("Invalid salt length.");
            }

            Key = key;
            Salt = salt;
            Context = new CounterContext(key);
            Offset = new byte[16];
            SSRCBytes = new byte[4];
            PacketIndexBytes = new byte[6];

            // Output is reused by every non-pooled Encrypt, so each result is overwritten by the
            // next call; inputs longer than maxOutputSize (rounded up to 16) cannot fit.
            Output = DataBuffer.Allocate(maxOutputSize);

            for (var i = 0; i < Offset.Length; i++)
            {
                Offset[i] = 0;
            }

            // Offset = salt shifted left 16 bits: bytes 0..13 are salt, bytes 14..15 stay zero for
            // the per-block counter.
            for (var i = 0; i < Salt.Length; i++)
            {
                Offset[i] = (byte)(Salt.Read8(i));
            }
        }

        /// <summary>
        /// Gets the specified number of key expansion bytes using the specified label.
        /// </summary>
        /// <param name="label">An 8-bit label, as specified in RFC 3711.</param>
        /// <param name="length">The number of bytes to returns, as specified in RFC 3711.</param>
        public DataBuffer Generate(byte label, int length)
        {
            // Key derivation input: label at byte 7 XOR salt, all other bytes salt alone, as the
            // label sits 48 bits above the low end of the 112-bit salt field.
            var counter = new byte[16];
            for (var i = 0; i < counter.Length; i++)
            {
                counter[i] = 0;
            }

            counter[7] = label;

            var ask = new byte[16];
            for (var i = 0; i < ask.Length; i++)
            {
                ask[i] = (byte)(Offset[i] ^ counter[i]);
            }

            // Rounds length up to whole 16-byte blocks, e.g. 14 becomes 16 and 30 becomes 32; the
            // extra bytes are trimmed by Subset at the end.
            var len = (length / ask.Length) * ask.Length;
            if (len < length)
            {
                len += ask.Length;
            }

            var output = DataBuffer.Allocate(len);

            CounterContext newContext = null;

            // A separate context so key derivation never advances or clears the shared encryption
            // Context.
            try
            {
                newContext = new CounterContext(Key);
            }
            catch (Exception)
            {
                // Failure is reported as an empty buffer rather than an exception; callers must
                // check the length.
                return DataBuffer.Empty;
            }

            try
            {
                if (!newContext.GenerateKeystream(output, len, ask))
                {
                    return DataBuffer.Empty;
                }
            }
            finally
            {
                if (newContext != null)
                {
                    newContext.Clear();
                }
            }

            return output.Subset(0, length);
        }

        /// <summary>
        /// Encrypts the input buffer with AES128.
        /// </summary>
        /// <param name="buffer">Buffer to encrypt.</param>
        /// <param name="ssrc">Synchronization source ID.</param>
        /// <param name="packetIndex">Packet ID.</param>
        /// <returns>The result.</returns>
        /// <exception cref="Exception">If there is a problem encrypting the input buffer.</exception>
        public DataBuffer Encrypt(DataBuffer buffer, long ssrc, long packetIndex)
        {
            return Encrypt(buffer, ssrc, packetIndex, false);
        }

        /// <summary>
        /// Encrypts the input buffer with AES128.
        /// </summary>
        /// <param name="buffer">Buffer to encrypt.</param>
        /// <param name="ssrc">Synchronization source ID.</param>
        /// <param name="packetIndex">Packet ID.</param>
        /// <param name="usePool">Whether or not the instance data buffer pool should be used.</param>
        /// <returns>The result.</returns>
        /// <exception cref="Exception">If there is a problem encrypting the input buffer.</exception>
        public DataBuffer Encrypt(DataBuffer buffer, long ssrc, long packetIndex, bool usePool)
        {
            if (CounterData == null)
            {
                CounterData = new byte[16];
                // Bytes 0 to 3 are the salt alone; SSRC is XORed into bytes 4 to 7.
                for (var i = 0; i < 4; ++i)
                {
                    CounterData[i] = Offset[i];
                }
            }

            Binary.ToBytes32(ssrc, false, SSRCBytes, 0);
            for (int i = 0, j = 4; i < SSRCBytes.Length; ++i, ++j)
            {
                CounterData[j] = (byte)((Offset[j]) ^ (SSRCBytes[i]));
            }
            // Only the low 48 bits of packetIndex are used, big-endian in bytes 8 to 13; e.g.
            // index 0x0102 XORs 0x01 into byte 12 and 0x02 into byte 13.
            CounterData[8] = (byte)((Offset[8]) ^ ((byte)(BitAssistant.RightShiftLong((packetIndex & 0x0000FF0000000000L), 40))));
            CounterData[9] = (byte)((Offset[9]) ^ ((byte)(BitAssistant.RightShiftLong((packetIndex & 0x000000FF00000000L), 32))));
            CounterData[10] = (byte)((Offset[10]) ^ ((byte)(BitAssistant.RightShiftLong((packetIndex & 0x00000000FF000000L), 24))));
            CounterData[11] = (byte)((Offset[11]) ^ ((byte)(BitAssistant.RightShiftLong((packetIndex & 0x0000000000FF0000L), 16))));
            CounterData[12] = (byte)((Offset[12]) ^ ((byte)(BitAssistant.RightShiftLong((packetIndex & 0x000000000000FF00L), 8))));
            CounterData[13] = (byte)((Offset[13]) ^ ((byte)(BitAssistant.RightShiftLong((packetIndex & 0x00000000000000FFL), 0))));
            // Bytes 14 and 15 reset to the salt's zeros each packet, so the block counter restarts
            // at 0 for every packet.
            CounterData[14] = Offset[14];
            CounterData[15] = Offset[15];

            // buffer length has to be multiple of block size (128 bits/8 = 16 bytes).
            var len = (buffer.Length / 16) * 16;
            if (len < buffer.Length)
            {
                len += 16;
            }

            // Pooled buffers come from DataBufferPool; with usePool false the shared Output is
            // returned, so the caller must copy it before the next call.
            var newBuffer = usePool ? DataBufferPool.Instance.Take(len) : Output;
            if (Context.GenerateKeystream(newBuffer, len, CounterData))
            {
                var subset = newBuffer.Subset(0, buffer.Length);
                var subsetData = subset.Data;
                var subsetIndex = subset.Index;

                var otherData = buffer.Data;
                var otherIndex = buffer.Index;

                // XORs the keystream in place, so the returned subset holds the result and the
                // input buffer is left unchanged.
                for (var i = 0; i < subset.Length; i++)
                {
                    subsetData[subsetIndex] = (byte)(subsetData[subsetIndex] ^ otherData[otherIndex]);
                    subsetIndex++;
                    otherIndex++;
                }
                return subset;
            }

            return DataBuffer.Empty;
        }

        /// <summary>
        /// Decrypts the input buffer with AES128.
        /// </summary>
        /// <param name="buffer">Buffer to decrypt.</param>
        /// <param name="ssrc">Synchronization source ID.</param>
        /// <param name="packetIndex">Packet ID.</param>
        /// <returns>The result.</returns>
        /// <exception cref="Exception">If there is a problem decrypting the input buffer.</exception>
        public DataBuffer Decrypt(DataBuffer buffer, long ssrc, long packetIndex)
        {
            return Decrypt(buffer, ssrc, packetIndex, false);
        }

        /// <summary>
        /// Decrypts the input buffer with AES128.
        /// </summary>
        /// <param name="buffer">Buffer to decrypt.</param>
        /// <param name="ssrc">Synchronization source ID.</param>
        /// <param name="packetIndex">Packet ID.</param>
        /// <param name="usePool">Whether or not the instance data buffer pool should be used.</param>
        /// <returns>The result.</returns>
        /// <exception cref="Exception">If there is a problem decrypting the input buffer.</exception>
        public DataBuffer Decrypt(DataBuffer buffer, long ssrc, long packetIndex, bool usePool)
        {
            // CTR mode is symmetric: XOR with the same keystream undoes encryption, so decryption
            // is the same operation.
            return Encrypt(buffer, ssrc, packetIndex, usePool);
        }
    }
}
