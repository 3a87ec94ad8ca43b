/*
 * Gives derived argument types a string-keyed bag of extra values, guarded by one lock object. The
 * DynamicProperties property hands out and takes in entry-by-entry copies, so callers of that
 * property do not hold the live dictionary. GetDynamicValue, SetDynamicValue and UnsetDynamicValue
 * act on the dictionary in place under the same lock.
 */
using System;
using System.Collections.Generic;

namespace VALMEBEX
{
    [System.Serializable]
    [System.Runtime.InteropServices.ComVisible(true)]
    public abstract class Dynamic : Serializable
    {
        private Dictionary<string, object> _DynamicProperties = new Dictionary<string, object>();
        private object _DynamicPropertiesLock = new object();

        public Dictionary<string, object> DynamicProperties
        {
            get
            {
                // The copy is filled while locked, so a caller may change the returned dictionary
                // without affecting this object.
                var copy = new Dictionary<string, object>();
                lock (_DynamicPropertiesLock)
                {
                    foreach (string key in _DynamicProperties.Keys)
                        copy[key] = _DynamicProperties[key];
                }
                return copy;
            }
            set
            {
                // Assigning null empties the bag rather than storing null; the copy is built
                // outside the lock and swapped in with one assignment.
                if (value == null)
                    value = new Dictionary<string, object>();
                var copy = new Dictionary<string, object>();
                foreach (string key in value.Keys)
                    copy[key] = value[key];
                lock (_DynamicPropertiesLock)
                {
                    _DynamicProperties = copy;
                }
            }
        }

        public object GetDynamicValue(string key)
        {
            object value;
            lock (_DynamicPropertiesLock)
            {
                // A missing key yields null, the same as a key stored with a null value.
                if (_DynamicProperties.TryGetValue(key, out value))
                    return value;
            }
            return null;
        }

        public void SetDynamicValue(string key, object value)
        {
            lock (_DynamicPropertiesLock)
            {
                _DynamicProperties[key] = value;
            }
        }

        public bool UnsetDynamicValue(string key)
        {
            lock (_DynamicPropertiesLock)
            {
                // Returns false when the key was not present.
                return _DynamicProperties.Remove(key);
            }
        }

        protected Dynamic()
        {
        }
    }
}
