using System.Text;
using System.Collections.Generic;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Media stream information.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class MediaStreamInfo : StreamInfo
    {
        /// <summary>
        /// -1 marks the bandwidth as unset. SerializeProperties skips -1, so an unset value writes
        /// no "localBandwidth" or "remoteBandwidth" key and reads back as -1. A real 0 is still
        /// written.
        /// </summary>
        private int _LocalBandwidth = -1;
        private int _RemoteBandwidth = -1;

        /// <summary>
        /// Gets or sets the send muted state.
        /// </summary>
        public bool SendMuted { get; set; }

        /// <summary>
        /// Gets or sets the send disabled state.
        /// </summary>
        public bool SendDisabled { get; set; }

        /// <summary>
        /// Gets or sets the receive disabled state.
        /// </summary>
        public bool ReceiveDisabled { get; set; }

        /// <summary>
        /// Gets or sets the send formats.
        /// </summary>
        public FormatInfo[] SendFormats { get; set; }

        /// <summary>
        /// Gets or sets the receive formats.
        /// </summary>
        public FormatInfo[] ReceiveFormats { get; set; }

        /// <summary>
        /// Gets or sets the send encodings.
        /// </summary>
        public EncodingInfo[] SendEncodings { get; set; }

        /// <summary>
        /// Gets or sets the receive encodings.
        /// </summary>
        public EncodingInfo[] ReceiveEncodings { get; set; }

        /// <summary>
        /// Gets or sets the direction.
        /// </summary>
        public string Direction { get { return StreamDirectionHelper.SetReceiveDisabled(StreamDirectionHelper.SetSendDisabled("inactive", SendDisabled), ReceiveDisabled); } set { SendDisabled = StreamDirectionHelper.IsSendDisabled(value); ReceiveDisabled = StreamDirectionHelper.IsReceiveDisabled(value); } }

        /// <summary>
        /// Gets or sets the local bandwidth.
        /// </summary>
        public int LocalBandwidth { get { return _LocalBandwidth; } set { _LocalBandwidth = value; } }

        /// <summary>
        /// Gets or sets the remote bandwidth.
        /// </summary>
        public int RemoteBandwidth { get { return _RemoteBandwidth; } set { _RemoteBandwidth = value; } }

        /// <summary>
        /// Gets or sets the maximum frame width.
        /// </summary>
        public int MaxFrameWidth { get; set; }

        /// <summary>
        /// Gets or sets the maximum frame height.
        /// </summary>
        public int MaxFrameHeight { get; set; }

        #region Json

        /// <summary>
        /// Converts to JSON.
        /// </summary>
        public string ToJson()
        {
            return ToJson(this);
        }

        /// <summary>
        /// Converts to JSON.
        /// </summary>
        public static string ToJson(MediaStreamInfo mediaStreamInfo)
        {
            return JsonSerializer.SerializeObject(mediaStreamInfo, delegate(MediaStreamInfo info, Dictionary<string, string> dict)
            {
                info.SerializeProperties(dict);
            });
        }

        /// <summary>
        /// Converts from JSON.
        /// </summary>
        public static MediaStreamInfo FromJson(string mediaStreamInfoJson)
        {
            // Each key of the JSON object is passed to DeserializeProperties on a new instance.
            // Properties missing from the JSON keep their defaults: -1 for the bandwidths, false
            // for the flags and 0 for the frame limits.
            return JsonSerializer.DeserializeObject(mediaStreamInfoJson, delegate()
            {
                return new MediaStreamInfo();
            }, delegate(MediaStreamInfo info, string key, string value)
            {
                info.DeserializeProperties(key, value);
            });
        }

        /// <summary>
        /// Converts to JSON.
        /// </summary>
        public static string ToJsonArray(MediaStreamInfo[] mediaStreamInfos)
        {
            return JsonSerializer.SerializeObjectArray(mediaStreamInfos, ToJson);
        }

        /// <summary>
        /// Converts from JSON.
        /// </summary>
        public static MediaStreamInfo[] FromJsonArray(string mediaStreamInfosJson)
        {
            // A null result from DeserializeObjectArray is returned as null, not as an empty
            // array.
            var list = JsonSerializer.DeserializeObjectArray(mediaStreamInfosJson, FromJson);
            if (list == null) { return null; }
            return list.ToArray();
        }

        #endregion

        #region Overrides

        /// <summary>
        /// Serializes the properties.
        /// </summary>
        protected override void SerializeProperties(Dictionary<string, string> jsonObject)
        {
            // Base keys are written first, so a key of the same name set below replaces the base
            // value.
            base.SerializeProperties(jsonObject);

            // The flags are written only when true. A missing key leaves the default false on
            // read, so a round trip keeps the same values.
            if (SendMuted)
            {
                jsonObject["sendMuted"] = JsonSerializer.SerializeBoolean(SendMuted);
            }
            // Direction has no field of its own and is derived from these two flags in both
            // directions. Writing the flags is what carries the direction through JSON.
            if (SendDisabled)
            {
                jsonObject["sendDisabled"] = JsonSerializer.SerializeBoolean(SendDisabled);
            }
            if (ReceiveDisabled)
            {
                jsonObject["receiveDisabled"] = JsonSerializer.SerializeBoolean(ReceiveDisabled);
            }
            // A null array writes no key and reads back as null. An empty array is still written.
            if (SendFormats != null)
            {
                jsonObject["sendFormats"] = FormatInfo.ToJsonArray(SendFormats);
            }
            if (ReceiveFormats != null)
            {
                jsonObject["receiveFormats"] = FormatInfo.ToJsonArray(ReceiveFormats);
            }
            if (SendEncodings != null)
            {
                jsonObject["sendEncodings"] = EncodingInfo.ToJsonArray(SendEncodings);
            }
            if (ReceiveEncodings != null)
            {
                jsonObject["receiveEncodings"] = EncodingInfo.ToJsonArray(ReceiveEncodings);
            }
            if (LocalBandwidth != -1)
            {
                jsonObject["localBandwidth"] = JsonSerializer.SerializeInteger(LocalBandwidth);
            }
            if (RemoteBandwidth != -1)
            {
                jsonObject["remoteBandwidth"] = JsonSerializer.SerializeInteger(RemoteBandwidth);
            }
            // Zero counts as unset for the frame limits. A zero width or height never appears in
            // the JSON and reads back as the default 0.
            if (MaxFrameWidth != 0)
            {
                jsonObject["maxFrameWidth"] = JsonSerializer.SerializeInteger(MaxFrameWidth);
            }
            if (MaxFrameHeight != 0)
            {
                jsonObject["maxFrameHeight"] = JsonSerializer.SerializeInteger(MaxFrameHeight);
            }
        }

        /// <summary>
        /// Deserializes the property.
        /// </summary>
        protected override void DeserializeProperties(string key, string valueJson)
        {
            // The base class sees every key first. Keys not listed in the switch are ignored here.
            base.DeserializeProperties(key, valueJson);

            switch (key)
            {
                // .Value throws InvalidOperationException when the JSON value deserializes to
                // null. A null for any boolean or integer key below therefore stops the read.
                case "sendMuted": SendMuted = JsonSerializer.DeserializeBoolean(valueJson).Value; break;
                case "sendDisabled": SendDisabled = JsonSerializer.DeserializeBoolean(valueJson).Value; break;
                case "receiveDisabled": ReceiveDisabled = JsonSerializer.DeserializeBoolean(valueJson).Value; break;
                case "sendFormats": SendFormats = FormatInfo.FromJsonArray(valueJson); break;
                case "receiveFormats": ReceiveFormats = FormatInfo.FromJsonArray(valueJson); break;
                case "sendEncodings": SendEncodings = EncodingInfo.FromJsonArray(valueJson); break;
                case "receiveEncodings": ReceiveEncodings = EncodingInfo.FromJsonArray(valueJson); break;
                case "localBandwidth": LocalBandwidth = JsonSerializer.DeserializeInteger(valueJson).Value; break;
                case "remoteBandwidth": RemoteBandwidth = JsonSerializer.DeserializeInteger(valueJson).Value; break;
                case "maxFrameWidth": MaxFrameWidth = JsonSerializer.DeserializeInteger(valueJson).Value; break;
                case "maxFrameHeight": MaxFrameHeight = JsonSerializer.DeserializeInteger(valueJson).Value; break;
            }
        }

        #endregion
    }
}
