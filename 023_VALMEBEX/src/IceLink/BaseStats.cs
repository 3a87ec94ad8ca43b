/*
 * Holds the id and timestamp shared by stats reports and moves them to and from JSON through
 * virtual hooks that subclasses extend. Serialization fills a dictionary of key to JSON text, and
 * deserialization takes one key and its JSON value at a time, ignoring keys it does not know.
 */
using System;
using System.Collections.Generic;

namespace VALMEBEX.IceLink
{
    [System.Runtime.InteropServices.ComVisible(true)]
    public abstract class BaseStats
    {
        #region Properties

        public String Id
        {
            get;
            internal set;
        }

        public DateTime Timestamp
        {
            get;
            internal set;
        }

        #endregion

        #region JSON Methods

        /// <summary>
        /// Id is written only when set, but the timestamp is always written as Unix milliseconds,
        /// so even an unset DateTime produces a value.
        /// </summary>
        protected virtual void SerializeProperties(Dictionary<String, String> jsonObject)
        {
            if (Id != null)
            {
                jsonObject["id"] = JsonSerializer.SerializeString(Id);
            }

            jsonObject["timestamp"] = JsonSerializer.SerializeLong((long)UnixTimestamp.DateTimeToUnixMillis(Timestamp));
        }

        protected virtual void DeserializeProperties(String key, String valueJson)
        {
            switch (key)
            {
                case "id":
                    Id = JsonSerializer.DeserializeString(valueJson);
                    break;
                case "timestamp":
                    // Requires a numeric timestamp: .Value on the nullable result throws if it has
                    // no value.
                    Timestamp = UnixTimestamp.UnixMillisToDateTime(JsonSerializer.DeserializeLong(valueJson).Value);
                    break;
                default:
                    break;
            }
        }

        #endregion
    }
}
