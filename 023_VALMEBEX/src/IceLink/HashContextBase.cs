using System;
using System.Runtime.InteropServices;
using System.Security.Cryptography;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// A hash context base.
    /// </summary>
    [ComVisible(true)]
    public abstract class HashContextBase
    {
        /// <summary>
        /// Gets the hash type.
        /// </summary>
        public HashType Type { get; private set; }

        /// <summary>
        /// Constructs a hash context.
        /// </summary>
        /// <param name="type">The hash type.</param>
        public HashContextBase(HashType type)
        {
            Type = type;
        }

        /// <summary>
        /// Destroys the hash context.
        /// </summary>
        public void Destroy()
        {
            // The base holds no resources itself; releasing the algorithm is left to the subclass.
            DoDestroy();
        }

        /// <summary>
        /// Computes a cryptographic hash with the supplied parameters using the default algorithm.
        /// </summary>
        /// <param name="inputString">The string to hash.</param>
        /// <returns>The hash bytes.</returns>
        public DataBuffer Compute(string inputString)
        {
            // Text is hashed as its UTF-8 bytes, so Compute("abc") gives the same result as
            // Compute on a buffer holding bytes 0x61 0x62 0x63.
            return DoCompute(DataBuffer.Wrap(Utf8.Encode(inputString)));
        }

        /// <summary>
        /// Computes a cryptographic hash with the supplied parameters using the default algorithm.
        /// </summary>
        /// <param name="input">The buffer to hash.</param>
        /// <returns>The hash bytes.</returns>
        public DataBuffer Compute(DataBuffer input)
        {
            return DoCompute(input);
        }

        /// <summary>
        /// Computes a cryptographic hash with the supplied parameters using the default algorithm.
        /// </summary>
        /// <param name="type">The hash type.</param>
        /// <param name="inputString">The string to hash.</param>
        /// <returns>The hash bytes.</returns>
        public static DataBuffer Compute(HashType type, string inputString)
        {
            // A fresh context per call, so separate static calls share no hash state.
            var hashContext = new HashContext(type);
            var result = hashContext.Compute(inputString);
            // The result wraps its own array returned by ComputeHash, so clearing the algorithm
            // does not alter it.
            hashContext.Destroy();
            return result;
        }

        /// <summary>
        /// Computes a cryptographic hash with the supplied parameters using the default algorithm.
        /// </summary>
        /// <param name="type">The hash type.</param>
        /// <param name="input">The buffer to hash.</param>
        /// <returns>The hash bytes.</returns>
        public static DataBuffer Compute(HashType type, DataBuffer input)
        {
            // Same lifecycle as the string overload: one context, destroyed once the hash is
            // taken.
            var hashContext = new HashContext(type);
            var result = hashContext.Compute(input);
            hashContext.Destroy();
            return result;
        }

        /// <summary>
        /// Destroys the hash context.
        /// </summary>
        protected abstract void DoDestroy();

        /// <summary>
        /// Computes the hash.
        /// </summary>
        protected abstract DataBuffer DoCompute(DataBuffer input);
    }
}
