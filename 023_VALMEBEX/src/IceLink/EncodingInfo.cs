/*
 * Describes one encoding of a media stream: its identity (RTP stream ID, SSRC and a deactivated
 * flag) and its optional limits (bitrate, frame rate, size and scale). Unset numbers hold -1 and
 * unset references hold null, and the JSON writer, ToString, IsEmpty and the SDP builders all test
 * for those values. The internal SDP properties turn the limits into RID restrictions or SSRC
 * attributes and read them back through the private lookup and parse helpers. JSON work goes
 * through JsonSerializer, which calls back into SerializeProperties and DeserializeProperties.
 * Merge folds a list of encodings into one entry per SSRC or stream ID, and Extend widens each
 * limit to the larger value.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Represents an encoding.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class EncodingInfo : Info
    {
        /// <summary>
        /// The RTP stream ID.
        /// </summary>
        public string RtpStreamId
        {
            get;
            set;
        }

        /// <summary>
        /// -1 means no SSRC. FindEncoding only matches on SSRC when the value is 0 or more, and the
        /// JSON writer leaves the field out while it is -1.
        /// </summary>
        private long _SynchronizationSource = -1;

        /// <summary>
        /// The SSRC.
        /// </summary>
        public long SynchronizationSource
        {
            get { return _SynchronizationSource; }
            set { _SynchronizationSource = value; }
        }

        /// <summary>
        /// Name of the SSRC attribute that carries the deactivated flag. The SSRC getter writes it
        /// with the value "1", and ParseDeactivated treats only the integer 1 as true.
        /// </summary>
        private static string _PausedKey = "paused";

        /// <summary>
        /// Whether or not the stream has been deactivated.
        /// </summary>
        public bool Deactivated
        {
            get;
            set;
        }

        /// <summary>
        /// -1 means no bitrate limit. A value of 0 is still written to JSON because it is not -1,
        /// but the SDP getters leave it out because they need a value above 0.
        /// </summary>
        private int _Bitrate = -1;

        /// <summary>
        /// The maximum bitrate.
        /// </summary>
        public int Bitrate
        {
            get { return _Bitrate; }
            set { _Bitrate = value; }
        }

        /// <summary>
        /// -1 means no frame-rate limit. The same rules as Bitrate apply: JSON keeps 0, while SDP
        /// output needs a value above 0.
        /// </summary>
        private double _FrameRate = -1;

        /// <summary>
        /// The maximum frame rate.
        /// </summary>
        public double FrameRate
        {
            get { return _FrameRate; }
            set { _FrameRate = value; }
        }

        /// <summary>
        /// The resolution.
        /// </summary>
        public Size Size
        {
            get;
            set;
        }

        /// <summary>
        /// The resolution width.
        /// </summary>
        public int Width
        {
            get
            {
                // -1 stands for "no size", which matches the sentinel used by Extend and the SDP
                // getters.
                var size = Size;
                if (size == null)
                {
                    return -1;
                }
                return size.Width;
            }
        }

        /// <summary>
        /// The resolution height.
        /// </summary>
        public int Height
        {
            get
            {
                var size = Size;
                if (size == null)
                {
                    return -1;
                }
                return size.Height;
            }
        }

        /// <summary>
        /// -1 means no scale. ScaledSize and SdpRidRestrictions apply the scale only when it is
        /// above 0, so 0 and negative values leave the size as it is.
        /// </summary>
        private double _Scale = -1;

        /// <summary>
        /// The scaling factor.
        /// </summary>
        public double Scale
        {
            get { return _Scale; }
            set { _Scale = value; }
        }

        /// <summary>
        /// The size after scaling.
        /// </summary>
        public Size ScaledSize
        {
            get
            {
                // With no Size there is nothing to scale, so the result is null and ScaledWidth
                // and ScaledHeight report -1.
                var size = Size;
                if (size == null)
                {
                    return null;
                }
                var scale = Scale;
                if (scale > 0)
                {
                    // The cast truncates toward zero. Size 1280x720 with scale 0.5 gives 640x360,
                    // and width 1281 with scale 0.3 gives 384 (from 384.3).
                    return new Size((int)(size.Width * scale), (int)(size.Height * scale));
                }
                // With scale unset or not above 0, the same Size instance is returned rather than
                // a copy.
                return size;
            }
        }

        /// <summary>
        /// The width after scaling.
        /// </summary>
        public int ScaledWidth
        {
            get
            {
                var size = ScaledSize;
                if (size == null)
                {
                    return -1;
                }
                return size.Width;
            }
        }

        /// <summary>
        /// The height after scaling.
        /// </summary>
        public int ScaledHeight
        {
            get
            {
                var size = ScaledSize;
                if (size == null)
                {
                    return -1;
                }
                return size.Height;
            }
        }

        /// <summary>
        /// Whether or not the info is empty (has no restrictions).
        /// </summary>
        public bool IsEmpty
        {
            get
            {
                // Every field must still hold its unset value. A Bitrate of 0 or a Scale of 1
                // therefore makes the info count as not empty, even though neither limits anything
                // in SDP.
                return
                    RtpStreamId == null
                    && SynchronizationSource == -1
                    && !Deactivated
                    && Bitrate == -1
                    && FrameRate == -1
                    && Size == null
                    && Scale == -1;
            }
        }

        /// <summary>
        /// Wraps SdpSimulcastStreamId in a stream object. It follows the same null rule: no
        /// RtpStreamId means no stream.
        /// </summary>
        internal Sdp.Rtp.SimulcastStream SdpSimulcastStream
        {
            get
            {
                var sdpSimulcastStreamId = SdpSimulcastStreamId;
                if (sdpSimulcastStreamId == null)
                {
                    return null;
                }
                return new Sdp.Rtp.SimulcastStream(sdpSimulcastStreamId);
            }
        }

        internal Sdp.Rtp.SimulcastStreamId SdpSimulcastStreamId
        {
            get
            {
                var id = RtpStreamId;
                if (id == null)
                {
                    return null;
                }
                // The Deactivated flag travels as the stream ID's paused flag, so the setter below
                // can restore it.
                return new Sdp.Rtp.SimulcastStreamId(id, Deactivated);
            }
            set
            {
                // A null value clears both parts of the identity, which leaves the encoding with
                // no stream ID and active.
                if (value == null)
                {
                    RtpStreamId = null;
                    Deactivated = false;
                }
                else
                {
                    RtpStreamId = value.Id;
                    Deactivated = value.Paused;
                }
            }
        }

        internal Sdp.Rtp.RidRestriction[] SdpRidRestrictions
        {
            get
            {
                // Restrictions are added in a fixed order (bitrate, frame rate, width, height),
                // and only values above 0 are included. With nothing set the result is an empty
                // array, not null.
                var ridRestrictions = new List<Sdp.Rtp.RidRestriction>();
                var bitrate = Bitrate;
                if (bitrate > 0)
                {
                    // The stored bitrate is multiplied by 1000 for SDP, and ParseBitrate divides
                    // by 1000 to reverse it. Bitrate 500 is written as "500000".
                    ridRestrictions.Add(new Sdp.Rtp.RidRestriction(Sdp.Rtp.RidRestriction.MaxBitrateKey, (bitrate * 1000).ToString()));
                }
                var frameRate = FrameRate;
                if (frameRate > 0)
                {
                    ridRestrictions.Add(new Sdp.Rtp.RidRestriction(Sdp.Rtp.RidRestriction.MaxFramesPerSecondKey, frameRate.ToString()));
                }
                var scale = Scale;
                var width = Width;
                if (width > 0)
                {
                    // Scale is applied to width and height separately before they are written.
                    // Width 1280 with scale 0.5 is written as 640. The setter stores the values it
                    // reads straight into Size and leaves Scale unchanged.
                    if (scale > 0)
                    {
                        width = (int)MathAssistant.Round(width * scale);
                    }
                    ridRestrictions.Add(new Sdp.Rtp.RidRestriction(Sdp.Rtp.RidRestriction.MaxWidthKey, width.ToString()));
                }
                var height = Height;
                if (height > 0)
                {
                    if (scale > 0)
                    {
                        height = (int)MathAssistant.Round(height * scale);
                    }
                    ridRestrictions.Add(new Sdp.Rtp.RidRestriction(Sdp.Rtp.RidRestriction.MaxHeightKey, height.ToString()));
                }
                return ridRestrictions.ToArray();
            }
            set
            {
                // A null array changes nothing. Otherwise a key that is missing or cannot be
                // parsed resets its field to -1 or null, because the parse helpers return those
                // values. RtpStreamId, Deactivated and Scale are not touched.
                if (value != null)
                {
                    Bitrate = ParseBitrate(GetRidRestrictionValue(value, Sdp.Rtp.RidRestriction.MaxBitrateKey));
                    FrameRate = ParseFrameRate(GetRidRestrictionValue(value, Sdp.Rtp.RidRestriction.MaxFramesPerSecondKey));
                    Size = ParseSize(GetRidRestrictionValue(value, Sdp.Rtp.RidRestriction.MaxWidthKey), GetRidRestrictionValue(value, Sdp.Rtp.RidRestriction.MaxHeightKey));
                }
            }
        }

        internal Sdp.Rtp.SsrcAttribute[] SdpSsrcRestrictionAttributes
        {
            get
            {
                // Reuses the RID restriction keys and values as SSRC attribute names, each bound
                // to this encoding's SSRC. The limits are the same, already scaled, values that
                // SdpRidRestrictions produces. The paused attribute goes last and is only present
                // when the encoding is deactivated.
                var ssrcRestrictionAttributes = new List<Sdp.Rtp.SsrcAttribute>();
                var ridRestrictions = SdpRidRestrictions;
                foreach (var ridRestriction in ridRestrictions)
                {
                    ssrcRestrictionAttributes.Add(new Sdp.Rtp.SsrcAttribute(SynchronizationSource, ridRestriction.Key, ridRestriction.Value));
                }
                if (Deactivated)
                {
                    ssrcRestrictionAttributes.Add(new Sdp.Rtp.SsrcAttribute(SynchronizationSource, _PausedKey, "1"));
                }
                return ssrcRestrictionAttributes.ToArray();
            }
            set
            {
                // Lookups only match attributes whose SSRC equals the current
                // SynchronizationSource, so that property must be set before this one. Missing
                // keys reset the limits to -1 or null and reset Deactivated to false.
                if (value != null)
                {
                    Deactivated = ParseDeactivated(GetSsrcRestrictionAttributeValue(value, _PausedKey));
                    Bitrate = ParseBitrate(GetSsrcRestrictionAttributeValue(value, Sdp.Rtp.RidRestriction.MaxBitrateKey));
                    FrameRate = ParseFrameRate(GetSsrcRestrictionAttributeValue(value, Sdp.Rtp.RidRestriction.MaxFramesPerSecondKey));
                    Size = ParseSize(GetSsrcRestrictionAttributeValue(value, Sdp.Rtp.RidRestriction.MaxWidthKey), GetSsrcRestrictionAttributeValue(value, Sdp.Rtp.RidRestriction.MaxHeightKey));
                }
            }
        }

        /// <summary>
        /// Returns the value of the first restriction whose key matches, so later duplicates are
        /// ignored. It returns null when no restriction matches.
        /// </summary>
        private string GetRidRestrictionValue(Sdp.Rtp.RidRestriction[] ridRestrictions, string ridRestrictionKey)
        {
            foreach (var ridRestriction in ridRestrictions)
            {
                if (ridRestriction.Key == ridRestrictionKey)
                {
                    return ridRestriction.Value;
                }
            }
            return null;
        }

        /// <summary>
        /// Attributes that belong to other SSRCs are skipped, so one array can hold attributes for
        /// several encodings and each encoding picks out only its own.
        /// </summary>
        private string GetSsrcRestrictionAttributeValue(Sdp.Rtp.SsrcAttribute[] ssrcRestrictionAttributes, string ridRestrictionKey)
        {
            foreach (var ssrcRestrictionAttribute in ssrcRestrictionAttributes)
            {
                if (ssrcRestrictionAttribute.SynchronizationSource == SynchronizationSource)
                {
                    if (ssrcRestrictionAttribute.Name == ridRestrictionKey)
                    {
                        return ssrcRestrictionAttribute.Value;
                    }
                }
            }
            return null;
        }

        /// <summary>
        /// A missing or non-integer value counts as not paused. "1" gives true, while "0" or "2"
        /// give false.
        /// </summary>
        private bool ParseDeactivated(string ridRestrictionPausedValue)
        {
            var paused = 0;
            if (ridRestrictionPausedValue == null || !ParseAssistant.TryParseIntegerValue(ridRestrictionPausedValue, out paused))
            {
                return false;
            }
            return paused == 1;
        }

        /// <summary>
        /// Returns -1 when the value is missing or not an integer. Otherwise it divides by 1000
        /// with integer division and raises negative results to 0. For example, "1500" gives 1,
        /// "999" gives 0 and "-2000" gives 0.
        /// </summary>
        private int ParseBitrate(string ridRestrictionMaxBitrateValue)
        {
            var bitrate = 0;
            if (ridRestrictionMaxBitrateValue == null || !ParseAssistant.TryParseIntegerValue(ridRestrictionMaxBitrateValue, out bitrate))
            {
                return -1;
            }
            return MathAssistant.Max(0, bitrate / 1000);
        }

        /// <summary>
        /// Returns -1 when the value is missing or not a number. Otherwise negative rates are
        /// raised to 0, so "29.97" stays 29.97 and "-5" gives 0.
        /// </summary>
        private double ParseFrameRate(string ridRestrictionMaxFramesPerSecondValue)
        {
            var frameRate = 0d;
            if (ridRestrictionMaxFramesPerSecondValue == null || !ParseAssistant.TryParseDoubleValue(ridRestrictionMaxFramesPerSecondValue, out frameRate))
            {
                return -1;
            }
            return MathAssistant.Max(0, frameRate);
        }

        /// <summary>
        /// Both dimensions must be present and be integers, or the result is null; a width without
        /// a height gives no size. Negative dimensions are raised to 0 separately.
        /// </summary>
        private Size ParseSize(string ridRestrictionMaxWidthValue, string ridRestrictionMaxHeightValue)
        {
            var width = 0;
            var height = 0;
            if (ridRestrictionMaxWidthValue == null || ridRestrictionMaxHeightValue == null || !ParseAssistant.TryParseIntegerValue(ridRestrictionMaxWidthValue, out width) || !ParseAssistant.TryParseIntegerValue(ridRestrictionMaxHeightValue, out height))
            {
                return null;
            }
            return new Size(MathAssistant.Max(0, width), MathAssistant.Max(0, height));
        }

        /// <summary>
        /// Serializes to JSON.
        /// </summary>
        public string ToJson()
        {
            return ToJson(this);
        }

        /// <summary>
        /// Serializes to JSON.
        /// </summary>
        public static string ToJson(EncodingInfo encodingInfo)
        {
            // JsonSerializer supplies the dictionary and calls back into SerializeProperties, so
            // base-class fields and these fields end up in one JSON object.
            return JsonSerializer.SerializeObject(encodingInfo, delegate(EncodingInfo info, Dictionary<string, string> dict)
            {
                info.SerializeProperties(dict);
            });
        }

        /// <summary>
        /// Deserializes from JSON.
        /// </summary>
        public static EncodingInfo FromJson(string encodingInfoJson)
        {
            // JsonSerializer creates the instance through the first callback, then passes each key
            // and value pair to DeserializeProperties.
            return JsonSerializer.DeserializeObject(encodingInfoJson, delegate()
            {
                return new EncodingInfo();
            }, delegate(EncodingInfo info, string key, string value)
            {
                info.DeserializeProperties(key, value);
            });
        }

        /// <summary>
        /// Serializes to JSON.
        /// </summary>
        public static string ToJsonArray(EncodingInfo[] encodingInfos)
        {
            return JsonSerializer.SerializeObjectArray(encodingInfos, EncodingInfo.ToJson);
        }

        /// <summary>
        /// Deserializes from JSON.
        /// </summary>
        public static EncodingInfo[] FromJsonArray(string encodingInfosJson)
        {
            // A null result from the array parser is passed on as null rather than as an empty
            // array.
            var encodingInfos = JsonSerializer.DeserializeObjectArray(encodingInfosJson, EncodingInfo.FromJson);
            if (encodingInfos == null)
            {
                return null;
            }
            return encodingInfos.ToArray();
        }

        /// <summary>
        /// Serialize properties to the specified target.
        /// </summary>
        protected override void SerializeProperties(Dictionary<string, string> jsonObject)
        {
            // The base class writes its fields first. After that, only fields that differ from
            // their unset value are written, so a deactivated value of false and any -1 values are
            // left out. Reading the JSON back leaves those fields at their initial values.
            base.SerializeProperties(jsonObject);

            if (RtpStreamId != null)
            {
                jsonObject["rtpStreamId"] = JsonSerializer.SerializeString(RtpStreamId);
            }
            if (SynchronizationSource != -1)
            {
                jsonObject["synchronizationSource"] = JsonSerializer.SerializeLong(SynchronizationSource);
            }
            if (Deactivated)
            {
                jsonObject["deactivated"] = JsonSerializer.SerializeBoolean(Deactivated);
            }
            if (Bitrate != -1)
            {
                jsonObject["bitrate"] = JsonSerializer.SerializeInteger(Bitrate);
            }
            if (FrameRate != -1)
            {
                jsonObject["frameRate"] = JsonSerializer.SerializeDouble(FrameRate);
            }
            if (Size != null)
            {
                jsonObject["size"] = Size.ToJson(Size);
            }
            if (Scale != -1)
            {
                jsonObject["scale"] = JsonSerializer.SerializeDouble(Scale);
            }
        }

        /// <summary>
        /// Deserialize properties from the specified JSON.
        /// </summary>
        protected override void DeserializeProperties(string key, string valueJson)
        {
            base.DeserializeProperties(key, valueJson);

            // Keys this class does not know, including those the base class handles, fall through
            // to the empty default case.
            if (key != null)
            {
                switch (key)
                {
                    case "rtpStreamId":
                        RtpStreamId = JsonSerializer.DeserializeString(valueJson);
                        break;
                    case "synchronizationSource":
                        SynchronizationSource = JsonSerializer.DeserializeLong(valueJson).Value;
                        break;
                    case "deactivated":
                        Deactivated = JsonSerializer.DeserializeBoolean(valueJson).Value;
                        break;
                    case "bitrate":
                        Bitrate = JsonSerializer.DeserializeInteger(valueJson).Value;
                        break;
                    case "frameRate":
                        FrameRate = JsonSerializer.DeserializeDouble(valueJson).Value;
                        break;
                    case "size":
                        Size = VALMEBEX.IceLink.Size.FromJson(valueJson);
                        break;
                    case "scale":
                        Scale = JsonSerializer.DeserializeDouble(valueJson).Value;
                        break;
                    default:
                        break;
                }
            }
        }

        /// <summary>
        /// Whether or not the info is equivalent to another info.
        /// </summary>
        /// <returns>True or false.</returns>
        public bool IsEquivalent(EncodingInfo encoding)
        {
            return IsEquivalent(encoding, false);
        }

        /// <summary>
        /// Whether or not the info is equivalent to another info.
        /// </summary>
        /// <returns>True or false.</returns>
        public bool IsEquivalent(EncodingInfo encoding, bool restrictionsOnly)
        {
            return IsEquivalent(this, encoding, restrictionsOnly);
        }

        /// <summary>
        /// Whether or not the specified encodings are equivalent.
        /// </summary>
        /// <returns>True or false.</returns>
        public static bool IsEquivalent(EncodingInfo encoding1, EncodingInfo encoding2)
        {
            return IsEquivalent(encoding1, encoding2, false);
        }

        /// <summary>
        /// Whether or not the specified encodings are equivalent.
        /// </summary>
        /// <returns>True or false.</returns>
        public static bool IsEquivalent(EncodingInfo encoding1, EncodingInfo encoding2, bool restrictionsOnly)
        {
            // Checking references first returns true when both are null or both are the same
            // object. After that, a single null means the two differ.
            if (encoding1 == encoding2)
            {
                return true;
            }
            else if (encoding1 == null || encoding2 == null)
            {
                return false;
            }

            // With restrictionsOnly set, stream ID, SSRC and the deactivated flag are skipped and
            // only the limits are compared. Numbers are compared exactly, and sizes are compared
            // through Size.IsEquivalent.
            return
                (restrictionsOnly || encoding1.RtpStreamId == encoding2.RtpStreamId)
                && (restrictionsOnly || encoding1.SynchronizationSource == encoding2.SynchronizationSource)
                && (restrictionsOnly || encoding1.Deactivated == encoding2.Deactivated)
                && encoding1.Bitrate == encoding2.Bitrate
                && encoding1.FrameRate == encoding2.FrameRate
                && VALMEBEX.IceLink.Size.IsEquivalent(encoding1.Size, encoding2.Size)
                && encoding1.Scale == encoding2.Scale;
        }

        /// <summary>
        /// Returns a <see cref="System.String"/> that represents the current encoding.
        /// </summary>
        public override string ToString()
        {
            // Only bitrate, frame rate and scale set the restricted flag; a Size on its own does
            // not. So an encoding with just a size prints as "Size: … [Unrestricted]".
            var restricted = false;
            var components = new List<string>();
            var rtpStreamId = RtpStreamId;
            if (rtpStreamId != null)
            {
                components.Add(string.Format("RTP Stream ID: {0}", rtpStreamId));
            }
            var synchronizationSource = SynchronizationSource;
            if (synchronizationSource != -1)
            {
                components.Add(string.Format("Synchronization Source: {0}", synchronizationSource));
            }
            var deactivated = Deactivated;
            if (deactivated)
            {
                components.Add(string.Format("Deactivated: {0}", deactivated));
            }
            var bitrate = Bitrate;
            if (bitrate != -1)
            {
                restricted = true;
                components.Add(string.Format("Bitrate: {0}", bitrate));
            }
            var frameRate = FrameRate;
            if (frameRate != -1)
            {
                restricted = true;
                components.Add(string.Format("Frame Rate: {0}", frameRate));
            }
            var size = Size;
            if (size != null)
            {
                components.Add(string.Format("Size: {0}", size));
            }
            var scale = Scale;
            if (scale != -1)
            {
                restricted = true;
                components.Add(string.Format("Scale: {0}", scale));
                // Scale 1 leaves the size unchanged, so the scaled size is printed only for other
                // scales and only when a Size exists.
                if (scale != 1)
                {
                    var scaledSize = ScaledSize;
                    if (scaledSize != null)
                    {
                        components.Add(string.Format("Scaled Size: {0}", scaledSize));
                    }
                }
            }

            var result = string.Join(", ", components.ToArray());
            if (!restricted)
            {
                // Trim removes the leading space left when there are no components, so an empty
                // encoding prints as "[Unrestricted]".
                result = string.Format("{0} [Unrestricted]", result).Trim();
            }
            return result;
        }

        /// <summary>
        /// Converts to an RID attribute.
        /// </summary>
        /// <returns>An RID attribute.</returns>
        public Sdp.Rtp.RidAttribute ToSdpRidAttribute(string direction)
        {
            return ToSdpRidAttribute(direction, true);
        }

        /// <summary>
        /// Converts to an RID attribute.
        /// </summary>
        /// <returns>An RID attribute.</returns>
        public Sdp.Rtp.RidAttribute ToSdpRidAttribute(string direction, bool includeRestrictions)
        {
            return ToSdpRidAttribute(this, direction, includeRestrictions);
        }

        /// <summary>
        /// Converts to an RID attribute.
        /// </summary>
        /// <returns>An RID attribute.</returns>
        public static Sdp.Rtp.RidAttribute ToSdpRidAttribute(EncodingInfo encoding, string direction)
        {
            return ToSdpRidAttribute(encoding, direction, true);
        }

        /// <summary>
        /// Converts to an RID attribute.
        /// </summary>
        /// <returns>An RID attribute.</returns>
        public static Sdp.Rtp.RidAttribute ToSdpRidAttribute(EncodingInfo encoding, string direction, bool includeRestrictions)
        {
            // A null encoding gives a null attribute. An encoding with no stream ID throws,
            // because an RID attribute needs an ID.
            if (encoding == null)
            {
                return null;
            }
            if (encoding.RtpStreamId == null)
            {
                throw new Exception("RTP stream ID cannot be null.");
            }
            // When includeRestrictions is false, null is passed instead of an empty array, so the
            // attribute carries only the ID and direction.
            return new Sdp.Rtp.RidAttribute(encoding.RtpStreamId, direction, includeRestrictions ? encoding.SdpRidRestrictions : null);
        }

        /// <summary>
        /// Converts from an RID attribute.
        /// </summary>
        /// <returns>An encoding.</returns>
        /// <param name="ridAttribute">The RID attribute.</param>
        public static EncodingInfo FromSdpRidAttribute(Sdp.Rtp.RidAttribute ridAttribute)
        {
            if (ridAttribute == null)
            {
                return null;
            }
            if (ridAttribute.Id == null)
            {
                throw new Exception("RTP stream ID cannot be null.");
            }
            // Builds an encoding from the ID and the restrictions. Deactivated stays false and
            // SynchronizationSource stays -1, because an RID attribute supplies neither.
            return new EncodingInfo()
            {
                RtpStreamId = ridAttribute.Id,
                SdpRidRestrictions = ridAttribute.Restrictions
            };
        }

        /// <summary>
        /// Widens this encoding towards the given one and returns this, so calls can be chained.
        /// Deactivated stays true only when both are true. Bitrate, frame rate and scale take the
        /// other value when it is larger or when this one is unset. The Size reference is copied
        /// over when this one has none, or when both of its dimensions are larger.
        /// </summary>
        internal EncodingInfo Extend(EncodingInfo encoding)
        {
            if (Deactivated != encoding.Deactivated)
            {
                Deactivated = false;
            }

            // For example, this bitrate 300 and other 500 gives 500. This bitrate -1 takes the
            // other value even if that is also -1. This 300 and other -1 keeps 300.
            if (Bitrate == -1 || encoding.Bitrate > Bitrate)
            {
                Bitrate = encoding.Bitrate;
            }
            if (FrameRate == -1 || encoding.FrameRate > FrameRate)
            {
                FrameRate = encoding.FrameRate;
            }
            // && binds tighter than ||, so an existing size is only replaced when the other size
            // is larger in both width and height. 640x360 against 1280x360 keeps 640x360.
            if ((Width == -1 && Height == -1) || encoding.Width > Width && encoding.Height > Height)
            {
                Size = encoding.Size;
            }
            if (Scale == -1 || encoding.Scale > Scale)
            {
                Scale = encoding.Scale;
            }
            return this;
        }

        internal static EncodingInfo[] Merge(EncodingInfo[] encodings)
        {
            // The list keeps the order in which entries first appear. Each later encoding with the
            // same SSRC or stream ID is folded into the entry that came before it.
            var mergedEncodings = new List<EncodingInfo>();
            foreach (var encoding in encodings)
            {
                var mergedEncoding = FindEncoding(mergedEncodings, encoding.SynchronizationSource, encoding.RtpStreamId);
                if (mergedEncoding != null)
                {
                    mergedEncoding.Extend(encoding);
                }
                else
                {
                    // A new entry copies only the identity fields. Its limits start at -1, so the
                    // Extend call that follows copies the encoding's limits over.
                    mergedEncodings.Add(new EncodingInfo()
                        {
                            SynchronizationSource = encoding.SynchronizationSource,
                            RtpStreamId = encoding.RtpStreamId,
                            Deactivated = encoding.Deactivated
                        }
                        .Extend(encoding)
                    );
                }
            }
            return mergedEncodings.ToArray();
        }

        private static EncodingInfo FindEncoding(List<EncodingInfo> encodings, long synchronizationSource, string rtpStreamId)
        {
            // A non-negative SSRC is tried first, and the stream ID is used only when no SSRC
            // matches. Two encodings with SSRC -1 and stream ID "h" therefore merge, while SSRCs 5
            // and 6 with the same ID also merge through the fallback.
            if (synchronizationSource >= 0)
            {
                foreach (var encoding in encodings)
                {
                    if (encoding.SynchronizationSource == synchronizationSource)
                    {
                        return encoding;
                    }
                }
            }
            if (rtpStreamId != null)
            {
                foreach (var encoding in encodings)
                {
                    if (encoding.RtpStreamId == rtpStreamId)
                    {
                        return encoding;
                    }
                }
            }
            return null;
        }
    }
}
