using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using VALMEBEX.IceLink.Sdp;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Codec format.
    /// </summary>
    [ComVisible(true)]
    public class FormatInfo : IEquivalent<FormatInfo>
    {
        /// <summary>
        /// The name of the codec having the format.
        /// </summary>
        [Obsolete]
        public string CodecName
        {
            get
            {
                // Obsolete alias. It reads and writes the same storage as Name.
                return Name;
            }
            set
            {
                Name = value;
            }
        }

        /// <summary>
        /// The name of the codec having the format.
        /// </summary>
        public string Name { get; set; }

        /// <summary>
        /// The clock rate of the codec encoding.
        /// </summary>
        public int ClockRate { get; set; }

        /// <summary>
        /// The channel count, if applicable.
        /// </summary>
        public int ChannelCount { get; set; }

        /// <summary>
        /// Creates an empty content format.
        /// </summary>
        public FormatInfo()
        {
        }

        /// <summary>
        /// Creates a content format using the specified codec name and clock rate.
        /// </summary>
        /// <param name="codecName">The name of the codec.</param>
        /// <param name="clockRate">The clock rate of the codec encoding.</param>
        public FormatInfo(string codecName, int clockRate)
            : this(codecName, clockRate, 0)
        {
        }

        /// <summary>
        /// Creates a content format using the specified codec name, clock rate and channel count.
        /// </summary>
        /// <param name="name">The name of the codec.</param>
        /// <param name="clockRate">The clock rate of the codec encoding.</param>
        /// <param name="channelCount">The channel count.</param>
        public FormatInfo(string name, int clockRate, int channelCount)
        {
            Name = name;
            ClockRate = clockRate;
            // A channel count of 0 means not applicable. ToJson omits it and ToString treats it
            // like 1.
            ChannelCount = channelCount;
        }

        /// <summary>
        /// The content format using the specified video format.
        /// </summary>
        /// <param name="videoFormat">The video format.</param>
        public FormatInfo(VideoFormat videoFormat)
            : this(videoFormat.Name, videoFormat.ClockRate)
        {
        }

        /// <summary>
        /// The content format using the specified audio format.
        /// </summary>
        /// <param name="audioFormat">The audio format.</param>
        public FormatInfo(AudioFormat audioFormat)
            : this(audioFormat.Name, audioFormat.ClockRate, audioFormat.ChannelCount)
        {
        }

        /// <summary>
        /// Serializes an object to JSON.
        /// </summary>
        public string ToJson()
        {
            return ToJson(this);
        }

        /// <summary>
        /// Serializes an object to JSON.
        /// </summary>
        /// <param name="formatInfo">The object.</param>
        public static string ToJson(FormatInfo formatInfo)
        {
            return JsonSerializer.SerializeObject(formatInfo, (info, dict) =>
            {
                // Name and clock rate are always written. A channel count of 0 or less is left out
                // and comes back as 0.
                dict["name"] = JsonSerializer.SerializeString(info.Name);
                dict["clockRate"] = JsonSerializer.SerializeInteger(info.ClockRate);
                if (info.ChannelCount > 0) dict["channelCount"] = JsonSerializer.SerializeInteger(info.ChannelCount);
            });
        }

        /// <summary>
        /// Deserializes an object from JSON.
        /// </summary>
        /// <param name="formatInfoJson">The JSON string.</param>
        public static FormatInfo FromJson(string formatInfoJson)
        {
            return JsonSerializer.DeserializeObject(formatInfoJson, () =>
            {
                return new FormatInfo();
            }, (info, key, value) =>
            {
                switch (key)
                {
                    case "name":
                        info.Name = JsonSerializer.DeserializeString(value);
                        break;
                    case "clockRate":
                        // .Value throws when the value deserializes to null.
                        info.ClockRate = JsonSerializer.DeserializeInteger(value).Value;
                        break;
                    case "channelCount":
                        info.ChannelCount = JsonSerializer.DeserializeInteger(value).Value;
                        break;
                }
            });
        }

        /// <summary>
        /// Serializes an object array to JSON.
        /// </summary>
        /// <param name="formatInfos">The object array.</param>
        public static string ToJsonArray(FormatInfo[] formatInfos)
        {
            return JsonSerializer.SerializeObjectArray(formatInfos, ToJson);
        }

        /// <summary>
        /// Deserializes an object array from JSON.
        /// </summary>
        /// <param name="formatInfosJson">The JSON string.</param>
        public static FormatInfo[] FromJsonArray(string formatInfosJson)
        {
            var list = JsonSerializer.DeserializeObjectArray(formatInfosJson, FromJson);
            // A null list is passed through as null rather than an empty array.
            return list == null ? null : list.ToArray();
        }

        /// <summary>
        /// Returns a string representation of the object.
        /// </summary>
        public override string ToString()
        {
            // Counts of 0 and 1 print the same. Name "n", rate 48000 and count 2 give "n/48000/2",
            // while count 1 gives "n/48000".
            if (ChannelCount > 1)
            {
                return string.Format("{0}/{1}/{2}", Name, ClockRate.ToString(), ChannelCount.ToString());
            }
            else
            {
                return string.Format("{0}/{1}", Name, ClockRate.ToString());
            }
        }

        /// <summary>
        /// Gets formats from an SDP media description.
        /// </summary>
        /// <param name="sdpMediaDescription">The SDP media description.</param>
        public static FormatInfo[] FromSdpMediaDescription(MediaDescription sdpMediaDescription)
        {
            // Null in, null out. A description without rtpmap attributes yields an empty array.
            if (sdpMediaDescription == null) return null;
            var formats = new List<FormatInfo>();
            var rtpMapAttribs = sdpMediaDescription.GetRtpMapAttributes();
            foreach (var rtpMapAttrib in rtpMapAttribs)
            {
                // Formats parsed here default to 1 channel, not the 0 used by the two-argument
                // constructor, so IsEquivalent treats the two as different.
                var channelCount = 1;
                if (!string.IsNullOrEmpty(rtpMapAttrib.FormatParameters))
                {
                    // The return value is ignored. An out argument is always assigned by the
                    // callee, so channelCount takes whatever the parser writes, even when parsing
                    // fails.
                    ParseAssistant.TryParseIntegerValue(rtpMapAttrib.FormatParameters, out channelCount);
                }
                formats.Add(new FormatInfo(rtpMapAttrib.FormatName, rtpMapAttrib.ClockRate, channelCount));
            }
            return formats.ToArray();
        }

        /// <summary>
        /// Determines if the objects are equivalent.
        /// </summary>
        /// <param name="name">The codec name.</param>
        /// <param name="clockRate">The clock rate.</param>
        /// <param name="channelCount">The channel count.</param>
        public bool IsEquivalent(string name, int clockRate, int channelCount)
        {
            // All three fields must match exactly. Name uses ordinal, case-sensitive string
            // equality, and two null names compare equal.
            return name == Name && clockRate == ClockRate && channelCount == ChannelCount;
        }

        /// <summary>
        /// Determines if the objects are equivalent.
        /// </summary>
        /// <param name="instance">The other object.</param>
        public bool IsEquivalent(FormatInfo instance)
        {
            // A null instance is never equivalent.
            return instance != null && IsEquivalent(instance.Name, instance.ClockRate, instance.ChannelCount);
        }
    }
}
