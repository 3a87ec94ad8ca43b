/*
 * Caches a serialized string for derived types: assigning Serialized stores it, marks the object
 * serialized and clears IsDirty, while the constructor starts both flags false.
 */
using System;

namespace VALMEBEX
{
    [System.Serializable]
    [System.Runtime.InteropServices.ComVisible(true)]
    public abstract class Serializable
    {
        private string _Serialized;

        /// <summary>
        /// Only derived or same-assembly code sets this.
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
                IsSerialized = true;
                IsDirty = false;
            }
        }

        protected Serializable()
        {
            IsSerialized = false;
            IsDirty = false;
        }
    }
}
