using System;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Represents the base class for MAC contexts.
    /// </summary>
    [ComVisible(true)]
    public abstract class MacContextBase
    {
        /// <summary>
        /// Gets the MAC type.
        /// </summary>
        /// <value>The MAC type.</value>
        public MacType Type { get; private set; }

        /// <summary>
        /// Initializes a new instance of the <see cref="MacContextBase" /> class.
        /// </summary>
        /// <param name="type">The type.</param>
        public MacContextBase(MacType type)
        {
            Type = type;
        }

        /// <summary>
        /// Destroys this instance.
        /// </summary>
        public void Destroy()
        {
            DoDestroy();
        }

        /// <summary>
        /// Compute with this instance.
        /// </summary>
        /// <param name="input">The input.</param>
        /// <returns>A data buffer.</returns>
        public DataBuffer Compute(DataBuffer input)
        {
            return DoCompute(input);
        }

        /// <summary>
        /// Computes the specified inputs.
        /// </summary>
        /// <param name="type">The type.</param>
        /// <param name="key">The key.</param>
        /// <param name="input">The input.</param>
        /// <returns>A data buffer.</returns>
        public static DataBuffer Compute(MacType type, DataBuffer key, DataBuffer input)
        {
            // Makes a one-time context for a single input. If Compute throws, Destroy is skipped.
            MacContext context = new MacContext(type, key);
            DataBuffer output = context.Compute(input);
            // The output is returned after Destroy, so DoCompute must not return memory that
            // DoDestroy releases.
            context.Destroy();
            return output;
        }

        /// <summary>
        /// Destroys this instance.
        /// </summary>
        protected abstract void DoDestroy();

        /// <summary>
        /// Computes with this instance.
        /// </summary>
        /// <param name="input">The input.</param>
        protected abstract DataBuffer DoCompute(DataBuffer input);
    }
}
