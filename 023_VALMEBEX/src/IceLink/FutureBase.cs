using System;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Represents the eventual result of an asynchronous computation.
    /// </summary>
    [ComVisibleAttribute(true)]
    public abstract class FutureBase<T> where T : class
    {
        /// <summary>
        /// The state of the future.
        /// </summary>
        public FutureState State { get; protected set; }

        /// <summary>
        /// The value of the future.
        /// </summary>
        public T Result { get; protected set; }

        /// <summary>
        /// The error of the future.
        /// </summary>
        public Exception Exception { get; protected set; }

        /// <summary>
        /// Only build on this class.
        /// </summary>
        protected FutureBase()
            : base()
        {
        }
    }
}
