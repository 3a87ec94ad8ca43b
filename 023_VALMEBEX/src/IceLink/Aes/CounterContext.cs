/*
 * Wraps an AES-128 encryptor set to ECB mode with no padding, and uses it to build a counter-mode
 * keystream. GenerateKeystream encrypts the caller's 16-byte counter block, writes the result into
 * the output, increments the counter in place, and repeats. The caller's counter array therefore
 * ends up advanced past every block it used. After Clear the encryptor is null, so a later
 * GenerateKeystream call throws inside its try and returns false.
 */
using System;
using System.Security.Cryptography;

namespace VALMEBEX.IceLink.Aes
{
    internal class CounterContext
    {
        private SymmetricAlgorithm Aes;
        private ICryptoTransform Encryptor;

        public CounterContext(DataBuffer key)
        {
            this.Aes = Crypto.Aes();
            this.Aes.BlockSize = 128;
            this.Aes.Key = key.ToArray();
            // ECB with no padding makes each TransformBlock call on one 16-byte block a single raw
            // AES encryption of that block, which is the step counter mode repeats.
            this.Aes.Mode = CipherMode.ECB;

            this.Aes.Padding = PaddingMode.None;

            var iv = new byte[this.Aes.BlockSize / 8];
            RandomNumberGenerator.Create().GetBytes(iv);
            this.Aes.IV = iv;

            Encryptor = Aes.CreateEncryptor();
        }

        public void Clear()
        {
            if (Encryptor != null)
            {
                Encryptor.Dispose();
                Encryptor = null;
            }

            if (this.Aes != null)
            {
                this.Aes.Clear();
                this.Aes = null;
            }
        }

        /// <summary>
        /// The loop steps by the counter length, so a length that is not a multiple rounds up:
        /// length 20 with a 16-byte counter writes blocks at 0 and 16, which is 32 bytes, and
        /// output must have room for them. Any exception is swallowed and reported as false.
        /// </summary>
        public bool GenerateKeystream(DataBuffer output, int length, byte[] counter)
        {
            try
            {
                for (var i = 0; i < length; i += counter.Length)
                {
                    Encryptor.TransformBlock(counter, 0, counter.Length, output.Data, output.Index + i);
                    IncrementCounter(counter);
                }
                return true;
            }
            catch (Exception)
            {
            }
            return false;
        }

        /// <summary>
        /// Treats the last two bytes as a 16-bit big-endian number and adds one, carrying from the
        /// last byte into the one before it. For example …01 FF becomes …02 00, and FF FF wraps to
        /// 00 00; earlier bytes are never touched.
        /// </summary>
        private static void IncrementCounter(byte[] counter)
        {
            var counterValue = BitAssistant.CastInteger(counter[counter.Length - 1]);
            if (counterValue == 255)
            {
                counter[counter.Length - 1] = 0;
                var counterValue2 = BitAssistant.CastInteger(counter[counter.Length - 2]);
                if (counterValue2 == 255)
                {
                    counter[counter.Length - 2] = 0;
                }
                else
                {
                    counter[counter.Length - 2] = (byte)(counterValue2 + 1);
                }
            }
            else
            {
                counter[counter.Length - 1] = (byte)(counterValue + 1);
            }
        }
    }
}
