using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Information base class. Used to maintain a record of local and remote streams.
    /// </summary>
    [ComVisible(true)]
    public abstract class Info
    {
        /// <summary>
        /// The unique stream identification value; used like a tag to identify an RTP stream.
        /// </summary>
        public string Id { get; set; }

        /// <summary>
        /// Serializes the properties.
        /// </summary>
        /// <param name="jsonObject">The target object.</param>
        protected virtual void SerializeProperties(Dictionary<string, string> jsonObject)
        {
            // id
            if (Id != null)
            {
                // Id is omitted when null, so it deserializes back as null.
                jsonObject["id"] = JsonSerializer.SerializeString(Id);
            }
        }

        /// <summary>
        /// Deserializes the properties.
        /// </summary>
        /// <param name="key">The source key.</param>
        /// <param name="valueJson">The source JSON string.</param>
        protected virtual void DeserializeProperties(string key, string valueJson)
        {
            // id
            switch (key)
            {
                case "id":
                    Id = JsonSerializer.DeserializeString(valueJson);
                    break;
            }
        }

        /// <summary>
        /// A boolean must differ, otherwise it is set to null.
        /// </summary>
        /// <param name="newValue">The updated value.</param>
        /// <param name="oldValue">The old value.</param>
        public static bool? ProcessBoolean(bool newValue, bool oldValue)
        {
            // The Process helpers return null for "unchanged since the last report" and the new
            // value otherwise. ProcessInteger(5, 5) gives null and ProcessInteger(6, 5) gives 6.
            return (newValue == oldValue) ? null : (bool?)newValue;
        }

        /// <summary>
        /// A number must differ, otherwise it is set to null.
        /// </summary>
        /// <param name="newValue">The updated value.</param>
        /// <param name="oldValue">The old value.</param>
        public static short? ProcessShort(short newValue, short oldValue)
        {
            return (newValue == oldValue) ? null : (short?)newValue;
        }

        /// <summary>
        /// A number must differ, otherwise it is set to null.
        /// </summary>
        /// <param name="newValue">The updated value.</param>
        /// <param name="oldValue">The old value.</param>
        public static int? ProcessInteger(int newValue, int oldValue)
        {
            return (newValue == oldValue) ? null : (int?)newValue;
        }

        /// <summary>
        /// A number must differ, otherwise it is set to null.
        /// </summary>
        /// <param name="newValue">The updated value.</param>
        /// <param name="oldValue">The old value.</param>
        public static long? ProcessLong(long newValue, long oldValue)
        {
            return (newValue == oldValue) ? null : (long?)newValue;
        }

        /// <summary>
        /// A float must differ, otherwise it is set to null.
        /// </summary>
        /// <param name="newValue">The updated value.</param>
        /// <param name="oldValue">The old value.</param>
        public static float? ProcessFloat(float newValue, float oldValue)
        {
            // Exact float equality. NaN never equals itself, so a NaN value is always reported as
            // changed.
            return (newValue == oldValue) ? null : (float?)newValue;
        }

        /// <summary>
        /// A double must differ, otherwise it is set to null.
        /// </summary>
        /// <param name="newValue">The updated value.</param>
        /// <param name="oldValue">The old value.</param>
        public static double? ProcessDouble(double newValue, double oldValue)
        {
            return (newValue == oldValue) ? null : (double?)newValue;
        }

        /// <summary>
        /// A string must differ, otherwise it is set to null.
        /// </summary>
        /// <param name="newValue">The updated value.</param>
        /// <param name="oldValue">The old value.</param>
        public static string ProcessString(string newValue, string oldValue)
        {
            // String == compares contents, not references. A change to null also yields null,
            // which reads the same as unchanged.
            return (newValue != oldValue) ? newValue : null;
        }

        /// <summary>
        /// An array must differ, otherwise it is set to null.
        /// </summary>
        /// <param name="newValues">The updated array.</param>
        /// <param name="oldValues">The old array.</param>
        public static bool[] ProcessBooleanArray(bool[] newValues, bool[] oldValues)
        {
            // object check
            if (newValues == oldValues) return null;
            // The same reference, including both null, counts as unchanged. When only one side is
            // null, newValues is returned as is, so a switch to null also gives null.
            if (newValues == null || oldValues == null) return newValues;

            // array comparison
            if (oldValues.Length == newValues.Length)
            {
                // Equal lengths are compared element by element. Any difference returns the whole
                // new array, not a delta. New {1,3} against old {1,2} returns {1,3}.
                for (var i = 0; i < newValues.Length; i++)
                {
                    if (newValues[i] != oldValues[i])
                    {
                        return newValues;
                    }
                }
                return null;
            }
            else
            {
                // A length change always counts as a change.
                return newValues;
            }
        }

        /// <summary>
        /// An array must differ, otherwise it is set to null.
        /// </summary>
        /// <param name="newValues">The updated array.</param>
        /// <param name="oldValues">The old array.</param>
        public static short[] ProcessShortArray(short[] newValues, short[] oldValues)
        {
            // object check
            if (newValues == oldValues) return null;
            if (newValues == null || oldValues == null) return newValues;

            // array comparison
            if (oldValues.Length == newValues.Length)
            {
                for (var i = 0; i < newValues.Length; i++)
                {
                    if (newValues[i] != oldValues[i])
                    {
                        return newValues;
                    }
                }
                return null;
            }
            else
            {
                return newValues;
            }
        }

        /// <summary>
        /// An array must differ, otherwise it is set to null.
        /// </summary>
        /// <param name="newValues">The updated array.</param>
        /// <param name="oldValues">The old array.</param>
        public static int[] ProcessIntegerArray(int[] newValues, int[] oldValues)
        {
            // object check
            if (newValues == oldValues) return null;
            if (newValues == null || oldValues == null) return newValues;

            // array comparison
            if (oldValues.Length == newValues.Length)
            {
                for (var i = 0; i < newValues.Length; i++)
                {
                    if (newValues[i] != oldValues[i])
                    {
                        return newValues;
                    }
                }
                return null;
            }
            else
            {
                return newValues;
            }
        }

        /// <summary>
        /// An array must differ, otherwise it is set to null.
        /// </summary>
        /// <param name="newValues">The updated array.</param>
        /// <param name="oldValues">The old array.</param>
        public static long[] ProcessLongArray(long[] newValues, long[] oldValues)
        {
            // object check
            if (newValues == oldValues) return null;
            if (newValues == null || oldValues == null) return newValues;

            // array comparison
            if (oldValues.Length == newValues.Length)
            {
                for (var i = 0; i < newValues.Length; i++)
                {
                    if (newValues[i] != oldValues[i])
                    {
                        return newValues;
                    }
                }
                return null;
            }
            else
            {
                return newValues;
            }
        }

        /// <summary>
        /// An array must differ, otherwise it is set to null.
        /// </summary>
        /// <param name="newValues">The updated array.</param>
        /// <param name="oldValues">The old array.</param>
        public static float[] ProcessFloatArray(float[] newValues, float[] oldValues)
        {
            // object check
            if (newValues == oldValues) return null;
            if (newValues == null || oldValues == null) return newValues;

            // array comparison
            if (oldValues.Length == newValues.Length)
            {
                for (var i = 0; i < newValues.Length; i++)
                {
                    if (newValues[i] != oldValues[i])
                    {
                        return newValues;
                    }
                }
                return null;
            }
            else
            {
                return newValues;
            }
        }

        /// <summary>
        /// An array must differ, otherwise it is set to null.
        /// </summary>
        /// <param name="newValues">The updated array.</param>
        /// <param name="oldValues">The old array.</param>
        public static double[] ProcessFloatArray(double[] newValues, double[] oldValues)
        {
            // object check
            if (newValues == oldValues) return null;
            // Overload for double arrays, chosen by argument type despite the name.
            if (newValues == null || oldValues == null) return newValues;

            // array comparison
            if (oldValues.Length == newValues.Length)
            {
                for (var i = 0; i < newValues.Length; i++)
                {
                    // Exact comparison, so arrays holding NaN always count as changed.
                    if (newValues[i] != oldValues[i])
                    {
                        return newValues;
                    }
                }
                return null;
            }
            else
            {
                return newValues;
            }
        }

        /// <summary>
        /// An object must differs, otherwise it is set to null.
        /// </summary>
        /// <param name="newValue">The updated object.</param>
        /// <param name="oldValue">The old object.</param>
        public static T ProcessObject<T>(T newValue, T oldValue) where T : class, IEquivalent<T>
        {
            // object check
            if (newValue == oldValue) return default(T);
            // The same reference counts as unchanged. A null on either side returns newValue
            // without calling IsEquivalent.
            if (newValue == null || oldValue == null) return newValue;

            // object comparison
            return newValue.IsEquivalent(oldValue) ? default(T) : newValue;
        }

        /// <summary>
        /// An object array must differ, otherwise it is set to null.
        /// </summary>
        /// <param name="newValues">The updated array.</param>
        /// <param name="oldValues">The old array.</param>
        public static T[] ProcessArray<T>(T[] newValues, T[] oldValues) where T : IEquivalent<T>
        {
            // object check
            if (newValues == oldValues) return null;
            // The arrays are compared by reference here, the elements by IsEquivalent below.
            if (newValues == null || oldValues == null) return newValues;

            // array comparison
            if (oldValues.Length == newValues.Length)
            {
                for (var i = 0; i < newValues.Length; i++)
                {
                    // Elements of newValues must be non-null, because the call is made on them.
                    // Only each new element's IsEquivalent decides, so an asymmetric
                    // implementation changes the result.
                    if (!newValues[i].IsEquivalent(oldValues[i]))
                    {
                        return newValues;
                    }
                }
                return null;
            }
            else
            {
                return newValues;
            }
        }
    }
}
