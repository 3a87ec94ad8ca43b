using System;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Represents a serializable object.
    /// </summary>
    [Serializable]
    [System.Runtime.InteropServices.ComVisible(true)]
    public abstract class Serializable
    {
        private string _Serialized;

        /// <summary>
        /// Is the object dirty?
        /// </summary>
        protected internal bool IsDirty { get; set; }
        internal bool IsSerialized { get; set; }
        internal string Serialized
        {
            get
            {
                return _Serialized;
            }
            set
            {
                _Serialized = value;
                // Setting Serialized marks the object as serialized and clean. This holds even
                // when the value assigned is null.
                IsSerialized = true;
                IsDirty = false;
            }
        }

        /// <summary>
        /// Initializes a new serializable.
        /// </summary>
        protected Serializable()
        {
            IsSerialized = false;
            IsDirty = false;
        }
    }
}
