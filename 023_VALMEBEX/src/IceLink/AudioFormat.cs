using System;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Represents an audio format.
    /// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
    public class AudioFormat
        : MediaFormat<AudioFormat>
    {
        #region Statics

        /// <summary>
        /// Gets the name for the Pcm format.
        /// </summary>
        public static string PcmName
        {
            get { return "PCM"; }
        }

        /// <summary>
        /// Gets the name for the Pcmu format.
        /// </summary>
        public static string PcmuName
        {
            get { return "PCMU"; }
        }

        /// <summary>
        /// Gets the name for the Pcma format.
        /// </summary>
        public static string PcmaName
        {
            get { return "PCMA"; }
        }

        /// <summary>
        /// Gets the name for the G722 format.
        /// </summary>
        public static string G722Name
        {
            get { return "G722"; }
        }

        /// <summary>
        /// Gets the name for the Opus format.
        /// </summary>
        public static string OpusName
        {
            get { return "opus"; }
        }

        /// <summary>
        /// Gets the name for the telephone-event (DTMF) format.
        /// </summary>
        public static string DtmfName
        {
            get { return "telephone-event"; }
        }

        #endregion

        /// <summary>
        /// Gets whether the format is compressed.
        /// </summary>
        public override bool IsCompressed
        {
            // Every name except PCM counts as compressed, including telephone-event.
            get { return !IsPcm; }
        }

        /// <summary>
        /// Gets whether this format is Pcm.
        /// </summary>
        public bool IsPcm
        {
            // Name comparisons ignore case, so "pcm" and "PCM" both match.
            get { return Name.Equals(PcmName, StringComparison.OrdinalIgnoreCase); }
        }

        /// <summary>
        /// Gets whether this format is Pcmu.
        /// </summary>
        public bool IsPcmu
        {
            get { return Name.Equals(PcmuName, StringComparison.OrdinalIgnoreCase); }
        }

        /// <summary>
        /// Gets whether this format is Pcma.
        /// </summary>
        public bool IsPcma
        {
            get { return Name.Equals(PcmaName, StringComparison.OrdinalIgnoreCase); }
        }

        /// <summary>
        /// Gets whether this format is G722.
        /// </summary>
        public bool IsG722
        {
            get { return Name.Equals(G722Name, StringComparison.OrdinalIgnoreCase); }
        }

        /// <summary>
        /// Gets whether this format is Opus.
        /// </summary>
        public bool IsOpus
        {
            get { return Name.Equals(OpusName, StringComparison.OrdinalIgnoreCase); }
        }

        /// <summary>
        /// Gets whether this format is DTMF (telephone event).
        /// </summary>
        public bool IsDtmf
        {
            get { return Name.Equals(DtmfName, StringComparison.OrdinalIgnoreCase); }
        }

        /// <summary>
        /// Gets or sets whether this format is little-endian. Otherwise, big-endian.
        /// </summary>
        public bool LittleEndian
        {
            get;
            set;
        }

        /// <summary>
        /// Gets the parameters. See RFC 3550 for parameter syntax.
        /// </summary>
        public override string Parameters
        {
            get
            {
                // A single channel gives no parameter at all (null), and any other count is
                // written as its decimal number, for example 2 gives "2".
                var channelCount = ChannelCount;
                if (channelCount == 1)
                {
                    return null;
                }
                else
                {
                    return channelCount.ToString();
                }
            }
        }

        /// <summary>
        /// Gets or sets the channel count.
        /// </summary>
        public int ChannelCount
        {
            get;
            set;
        }

        /// <summary>
        /// Gets the format info.
        /// </summary>
        public override FormatInfo Info
        {
            // A new info object is built on every read, so it reflects the current field values.
            get { return new FormatInfo(this); }
        }

        /// <summary>
        /// Creates an audio format.
        /// </summary>
        protected AudioFormat()
            : base()
        {
        }

        /// <summary>
        /// Creates an audio format.
        /// </summary>
        /// <param name="name">Name.</param>
        /// <param name="config">Config.</param>
        public AudioFormat(string name, AudioConfig config)
            : base(name, config.ClockRate)
        {
            ChannelCount = config.ChannelCount;
        }

        /// <summary>
        /// Creates an audio format.
        /// </summary>
        /// <param name="name">Name.</param>
        /// <param name="clockRate">Clock rate.</param>
        /// <param name="channelCount">Channel count.</param>
        public AudioFormat(string name, int clockRate, int channelCount)
            : base(name, clockRate)
        {
            ChannelCount = channelCount;
        }

        /// <summary>
        /// Creates a clone of this format.
        /// </summary>
        /// <returns></returns>
        public override AudioFormat Clone()
        {
            // The base clone makes the instance through CreateInstance and copies the shared
            // fields, and the audio-only fields are copied here.
            var clone = base.Clone();
            clone.ChannelCount = ChannelCount;
            clone.LittleEndian = LittleEndian;
            return clone;
        }

        protected override AudioFormat CreateInstance()
        {
            return new AudioFormat();
        }

        /// <summary>
        /// Gets the config.
        /// </summary>
        public AudioConfig Config
        {
            // Built fresh on each read from the clock rate and channel count, so changing the
            // config object has no effect on the format.
            get { return new AudioConfig(ClockRate, ChannelCount); }
        }

        public override bool IsEquivalent(AudioFormat format, bool ignoreIsPacketized)
        {
            // Two formats with the same codec but different channel counts are not equivalent.
            return base.IsEquivalent(format, ignoreIsPacketized) &&
                ChannelCount == format.ChannelCount;
        }

        /// <summary>
        /// Converts the current instance to JSON.
        /// </summary>
        /// <returns></returns>
        public string ToJson()
        {
            return AudioFormat.ToJson(this);
        }

        /// <summary>
        /// Converts a AudioFormat instance to JSON.
        /// </summary>
        /// <param name="audioFormat"></param>
        /// <returns></returns>
        public static string ToJson(AudioFormat audioFormat)
        {
            // The keys written here must match the cases in FromJson, or the value is dropped on
            // the round trip.
            return JsonSerializer.SerializeObject(audioFormat, (obj, jsonObject) =>
            {
                jsonObject["channelCount"] = JsonSerializer.SerializeInteger(audioFormat.ChannelCount);
                jsonObject["littleEndian"] = JsonSerializer.SerializeBoolean(audioFormat.LittleEndian);

                jsonObject["name"] = JsonSerializer.SerializeString(audioFormat.Name);
                jsonObject["clockRate"] = JsonSerializer.SerializeInteger(audioFormat.ClockRate);
                jsonObject["isPacketized"] = JsonSerializer.SerializeBoolean(audioFormat.IsPacketized);
                jsonObject["isEncrypted"] = JsonSerializer.SerializeBoolean(audioFormat.IsEncrypted);
                jsonObject["registeredPayloadType"] = JsonSerializer.SerializeInteger(audioFormat.RegisteredPayloadType);
                jsonObject["staticPayloadType"] = JsonSerializer.SerializeInteger(audioFormat.StaticPayloadType);
            });
        }

        /// <summary>
        /// Converts JSON to an AudioFormat instance.
        /// </summary>
        /// <param name="audioFormatJson"></param>
        /// <returns></returns>
        public static AudioFormat FromJson(string audioFormatJson)
        {
            // Uses the protected constructor, so any field missing from the JSON keeps its default
            // value, and unknown keys are ignored.
            return JsonSerializer.DeserializeObject(audioFormatJson, () => new AudioFormat(), (audioFormat, name, valueJson) =>
            {
                switch (name)
                {
                    case "channelCount":
                        // .Value throws if the JSON value is null instead of a number.
                        audioFormat.ChannelCount = JsonSerializer.DeserializeInteger(valueJson).Value;
                        break;
                    case "littleEndian":
                        audioFormat.LittleEndian = JsonSerializer.DeserializeBoolean(valueJson).Value;
                        break;

                    case "name":
                        audioFormat.Name = JsonSerializer.DeserializeString(valueJson);
                        break;
                    case "clockRate":
                        audioFormat.ClockRate = JsonSerializer.DeserializeInteger(valueJson).Value;
                        break;
                    case "isPacketized":
                        audioFormat.IsPacketized = JsonSerializer.DeserializeBoolean(valueJson).Value;
                        break;
                    case "isEncrypted":
                        audioFormat.IsEncrypted = JsonSerializer.DeserializeBoolean(valueJson).Value;
                        break;
                    case "registeredPayloadType":
                        audioFormat.RegisteredPayloadType = JsonSerializer.DeserializeInteger(valueJson).Value;
                        break;
                    case "staticPayloadType":
                        audioFormat.StaticPayloadType = JsonSerializer.DeserializeInteger(valueJson).Value;
                        break;
                }
            });
        }

        public override bool IsCompatible(AudioFormat format)
        {
            if (!base.IsCompatible(format))
            {
                return false;
            }
            // The channel count must match exactly; the base checks the remaining fields.
            if (ChannelCount != format.ChannelCount)
            {
                return false;
            }
            return true;
        }
    }
}
