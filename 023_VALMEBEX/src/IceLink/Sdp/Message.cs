using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Text;

namespace VALMEBEX.IceLink.Sdp
{
    /// <summary>
    /// Represents a session description message.
    /// </summary>
    [ComVisible(true)]
    public class Message
    {
        /// <summary>
        /// Gets the protocol version.
        /// </summary>
        public string ProtocolVersion { get; private set; }

        /// <summary>
        /// Gets the session name.
        /// </summary>
        public string SessionName { get; private set; }

        /// <summary>
        /// Gets the origin.
        /// </summary>
        public Origin Origin { get; private set; }

        /// <summary>
        /// Gets the session information.
        /// </summary>
        public string SessionInformation { get; set; }

        /// <summary>
        /// Gets the uri.
        /// </summary>
        public System.Uri Uri { get; set; }

        /// <summary>
        /// Gets the email address.
        /// </summary>
        public string EmailAddress { get; set; }

        /// <summary>
        /// Gets the phone number.
        /// </summary>
        public string PhoneNumber { get; set; }

        /// <summary>
        /// Gets the connection data.
        /// </summary>
        public ConnectionData ConnectionData { get; set; }

        /// <summary>
        /// Gets the collection of bandwidth lines.
        /// </summary>
        public Bandwidth[] Bandwidths
        {
            get
            {
                // Each read copies the list, so changing the returned array never changes the
                // message; use AddBandwidth or RemoveBandwidth instead.
                return _Bandwidths.ToArray();
            }
        }
        private List<Bandwidth> _Bandwidths = new List<Bandwidth>();

        /// <summary>
        /// Gets the collection of time descriptions.
        /// </summary>
        public TimeDescription[] TimeDescriptions
        {
            get
            {
                return _TimeDescriptions.ToArray();
            }
        }
        private List<TimeDescription> _TimeDescriptions = new List<TimeDescription>();

        /// <summary>
        /// Gets the time zone adjustments.
        /// </summary>
        public TimeZones TimeZoneAdjustments { get; set; }

        /// <summary>
        /// Gets the encryption key.
        /// </summary>
        public EncryptionKey EncryptionKey { get; set; }

        /// <summary>
        /// Gets the collection of session attributes.
        /// </summary>
        public Attribute[] SessionAttributes
        {
            get
            {
                return _SessionAttributes.ToArray();
            }
        }
        private AttributeCollection _SessionAttributes = new AttributeCollection();

        /// <summary>
        /// Finds a media description in the collection by
        /// media identifier attribute value.
        /// </summary>
        /// <param name="mid">The media identifier attribute value.</param>
        /// <returns>The media description.</returns>
        internal MediaDescription FindMediaDescription(string mid)
        {
            // This walks media descriptions in order and returns the first whose msid tag equals
            // mid. Descriptions without an msid are skipped.
            foreach (MediaDescription mediaDescription in MediaDescriptions)
            {
                MediaStreamIdAttribute mediaStreamIdAttribute = mediaDescription.GetMediaStreamIdentifierAttribute();
                if (mediaStreamIdAttribute != null)
                {
                    if (mediaStreamIdAttribute.IdentificationTag == mid)
                    {
                        return mediaDescription;
                    }
                }
            }
            return null;
        }

        /// <summary>
        /// Gets the collection of media descriptions.
        /// </summary>
        public MediaDescription[] MediaDescriptions
        {
            get
            {
                return _MediaDescriptions.ToArray();
            }
        }
        private List<MediaDescription> _MediaDescriptions = new List<MediaDescription>();

        /// <summary>
        /// Gets the first audio description.
        /// </summary>
        public MediaDescription AudioDescription
        {
            get
            {
                return GetFirstMediaDescription(AudioDescriptions);
            }
        }

        /// <summary>
        /// Gets the audio descriptions.
        /// </summary>
        public MediaDescription[] AudioDescriptions
        {
            get
            {
                return FindMediaDescriptions(MediaType.Audio);
            }
        }

        /// <summary>
        /// Gets the first video description.
        /// </summary>
        public MediaDescription VideoDescription
        {
            get
            {
                return GetFirstMediaDescription(VideoDescriptions);
            }
        }

        /// <summary>
        /// Gets the video descriptions.
        /// </summary>
        public MediaDescription[] VideoDescriptions
        {
            get
            {
                return FindMediaDescriptions(MediaType.Video);
            }
        }

        /// <summary>
        /// Gets the first application description.
        /// </summary>
        public MediaDescription ApplicationDescription
        {
            get
            {
                return GetFirstMediaDescription(ApplicationDescriptions);
            }
        }

        /// <summary>
        /// Gets the application descriptions.
        /// </summary>
        public MediaDescription[] ApplicationDescriptions
        {
            get
            {
                return FindMediaDescriptions(MediaType.Application);
            }
        }

        /// <summary>
        /// Gets the first text description.
        /// </summary>
        public MediaDescription TextDescription
        {
            get
            {
                return GetFirstMediaDescription(TextDescriptions);
            }
        }

        /// <summary>
        /// Gets the text descriptions.
        /// </summary>
        public MediaDescription[] TextDescriptions
        {
            get
            {
                return FindMediaDescriptions(MediaType.Text);
            }
        }

        /// <summary>
        /// Gets the first message description.
        /// </summary>
        public MediaDescription MessageDescription
        {
            get
            {
                return GetFirstMediaDescription(MessageDescriptions);
            }
        }

        /// <summary>
        /// Gets the message descriptions.
        /// </summary>
        public MediaDescription[] MessageDescriptions
        {
            get
            {
                return FindMediaDescriptions(MediaType.Message);
            }
        }
        
        /// <summary>
        /// Finds all bundle groups.
        /// </summary>
        /// <returns>The bundle groups.</returns>
        internal BundleGroup[] FindBundleGroups()
        {
            // Each slot of the result lines up with the group attribute at the same index.
            GroupSemanticsType bundling = GroupSemanticsType.Bundling;
            GroupAttribute[] groups = MediaDescription.GetGroupAttributesFromCollection(_SessionAttributes);
            // With no group attributes the result is null rather than an empty array.
            if (groups == null)
            {
                return null;
            }
            BundleGroup[] bundleGroups = new BundleGroup[groups.Length];
            for (int i = 0; i < bundleGroups.Length; i++)
            {
                GroupAttribute group = groups[i];
                // A group whose semantics are not bundling leaves its slot null, so callers must
                // expect null entries.
                if (bundling == group.Semantics)
                {
                    BundleGroup bundleGroup = new BundleGroup(bundling);
                    foreach (string id in group.Ids)
                    {
                        // An id with no matching media description is dropped silently, so a
                        // bundle group can end up empty.
                        MediaDescription mediaDescription = FindMediaDescription(id);
                        if (mediaDescription != null)
                        {
                            bundleGroup.AddMediaDescription(mediaDescription);
                        }
                    }
                    bundleGroups[i] = bundleGroup;
                }
            }
            return bundleGroups;
        }

        /// <summary>
        /// Gets all bundle groups.
        /// </summary>
        public BundleGroup[] BundleGroups
        {
            get
            {
                return FindBundleGroups();
            }
        }

        private MediaDescription GetFirstMediaDescription(MediaDescription[] mediaDescriptions)
        {
            if (mediaDescriptions == null ||
                mediaDescriptions.Length == 0)
            {
                return null;
            }
            return mediaDescriptions[0];
        }

        private MediaDescription[] FindMediaDescriptions(string mediaType)
        {
            List<MediaDescription> mediaDescriptions = new List<MediaDescription>();
            // The result keeps the order of the media descriptions, so the first entry is the
            // first matching "m=" line.
            foreach (MediaDescription mediaDescription in MediaDescriptions)
            {
                Media media = mediaDescription.Media;
                if (media != null)
                {
                    // Descriptions with a null Media are never matched.
                    if (media.MediaType == mediaType)
                    {
                        mediaDescriptions.Add(mediaDescription);
                    }
                }
            }
            return mediaDescriptions.ToArray();
        }

        /// <summary>
        /// Creates a new message with the specified origin.
        /// </summary>
        /// <param name="origin">The origin.</param>
        public Message(Origin origin)
            : this(origin, null)
        {
        }

        /// <summary>
        /// Creates a new message with the specified origin and session name.
        /// </summary>
        /// <param name="origin">The origin.</param>
        /// <param name="sessionName">The session name.</param>
        public Message(Origin origin, string sessionName)
            : this(origin, sessionName, null)
        {
        }

        /// <summary>
        /// Creates a new message with the specified origin and session name.
        /// </summary>
        /// <param name="origin">The origin.</param>
        /// <param name="sessionName">The session name.</param>
        /// <param name="timeDescriptions">The time descriptions.</param>
        public Message(Origin origin, string sessionName, TimeDescription[] timeDescriptions)
        {
            // The origin is required because ToString always writes an "o=" line from it.
            if (origin == null)
            {
                throw new Exception("origin cannot be null.");
            }
            if (timeDescriptions == null)
            {
                // With no time descriptions given, one default timing is added so the "t=" line is
                // always present.
                timeDescriptions = new TimeDescription[] { new TimeDescription(new Timing()) };
            }
            // A null or blank name becomes "-", because the "s=" line must not be empty.
            if (sessionName == null || string.IsNullOrEmpty(sessionName.Trim()))
            {
                sessionName = "-";
            }
            ProtocolVersion = "0";
            Origin = origin;
            SessionName = sessionName.Trim();
            _TimeDescriptions.AddRange(timeDescriptions);
        }

        /// <summary>
        /// Adds a bandwidth line to the collection.
        /// </summary>
        /// <param name="bandwidth">The bandwidth.</param>
        public void AddBandwidth(Bandwidth bandwidth)
        {
            _Bandwidths.Add(bandwidth);
        }

        /// <summary>
        /// Removes a bandwidth line from the collection.
        /// </summary>
        /// <param name="bandwidth">The bandwidth.</param>
        /// <returns>A value indicating whether the operation succeeded.</returns>
        public bool RemoveBandwidth(Bandwidth bandwidth)
        {
            return _Bandwidths.Remove(bandwidth);
        }

        /// <summary>
        /// Adds a time description to the collection.
        /// </summary>
        /// <param name="timeDescription">The time description.</param>
        public void AddTimeDescription(TimeDescription timeDescription)
        {
            _TimeDescriptions.Add(timeDescription);
        }

        /// <summary>
        /// Removes a time description from the collection.
        /// </summary>
        /// <param name="timeDescription">The time description.</param>
        /// <returns>A value indicating whether the operation succeeded.</returns>
        public bool RemoveTimeDescription(TimeDescription timeDescription)
        {
            return _TimeDescriptions.Remove(timeDescription);
        }

        /// <summary>
        /// Removes all time descriptions from the collection.
        /// </summary>
        public void RemoveTimeDescriptions()
        {
            // A new list replaces the old one, so arrays returned earlier by TimeDescriptions are
            // left as they were.
            _TimeDescriptions = new List<TimeDescription>();
        }

        /// <summary>
        /// Adds a session attribute to the collection.
        /// </summary>
        /// <param name="attribute">The attribute.</param>
        public void AddSessionAttribute(Attribute attribute)
        {
            // Only registered session-level types are accepted; media-only and unregistered types
            // throw rather than being ignored.
            if (Attribute.IsSessionLevel(attribute.GetType()))
            {
                _SessionAttributes.AddAttribute(attribute);
            }
            else if (Attribute.IsMediaLevel(attribute.GetType()))
            {
                throw new Exception("Attribute is media-only.");
            }
            else
            {
                throw new Exception("Attribute is not registered.");
            }
        }

        /// <summary>
        /// Removes an attribute from the collection.
        /// </summary>
        /// <param name="attributeType">The attribute type to remove.</param>
        /// <returns>A value indicating whether the operation succeeded.</returns>
        public bool RemoveSessionAttribute(AttributeType attributeType)
        {
            return _SessionAttributes.Remove(attributeType);
        }

        /// <summary>
        /// Gets the direction attribute value from the collection of session attributes.
        /// </summary>
        /// <returns>The stream direction.</returns>
        public StreamDirection GetSessionLevelDirection()
        {
            return MediaDescription.GetStreamDirectionFromCollection(_SessionAttributes);
        }

        /// <summary>
        /// Gets the rtcp-mux attribute value from the collection of session attributes.
        /// </summary>
        /// <returns>The RTCP multiplexing support value.</returns>
        public bool GetSessionLevelRtcpMultiplexingSupport()
        {
            return MediaDescription.GetRtcpMultiplexingSupportFromCollection(_SessionAttributes);
        }

        /// <summary>
        /// Gets the crypto attribute values from the collection of session attributes.
        /// </summary>
        /// <returns>The crypto attributes.</returns>
        public CryptoAttribute[] GetSessionLevelCryptoAttributes()
        {
            return MediaDescription.GetCryptoAttributesFromCollection(_SessionAttributes);
        }

        /// <summary>
        /// Gets the fingerprint attribute value from the collection of session attributes.
        /// </summary>
        /// <returns>The fingerprint attribute.</returns>
        public Ice.FingerprintAttribute GetSessionLevelFingerprintAttribute()
        {
            return MediaDescription.GetFingerprintAttributeFromCollection(_SessionAttributes);
        }

        /// <summary>
        /// Gets the ice-options attribute values from the collection of session attributes.
        /// </summary>
        /// <returns>The ICE option attributes.</returns>
        public Attribute[] GetSessionLevelIceOptionAttributes()
        {
            return MediaDescription.GetIceOptionAttributesFromCollection(_SessionAttributes);
        }

        /// <summary>
        /// Gets the rtpmap attribute values from the collection of session attributes.
        /// </summary>
        /// <returns>The RTP extension mapping attributes.</returns>
        public Attribute[] GetSessionLevelRtpExtMapAttributes()
        {
            return MediaDescription.GetRtpExtMapAttributesFromCollection(_SessionAttributes);
        }

        /// <summary>
        /// Gets the ice-pwd attribute value from the collection of session attributes.
        /// </summary>
        /// <returns>The ICE password attribute.</returns>
        public Ice.PasswordAttribute GetSessionLevelIcePasswordAttribute()
        {
            return MediaDescription.GetIcePasswordAttributeFromCollection(_SessionAttributes);
        }

        /// <summary>
        /// Gets the ice-ufrag attribute value from the collection of session attributes.
        /// </summary>
        /// <returns>The ICE ufrag attribute.</returns>
        public Ice.UfragAttribute GetSessionLevelIceUfragAttribute()
        {
            return MediaDescription.GetIceUfragAttributeFromCollection(_SessionAttributes);
        }

        /// <summary>
        /// Gets the setup attribute value from the collection of session attributes.
        /// </summary>
        /// <returns>The setup attribute.</returns>
        public SetupAttribute GetSessionLevelSetupAttribute()
        {
            return MediaDescription.GetSetupAttributeFromCollection(_SessionAttributes);
        }

        /// <summary>
        /// Adds a media description to the collection.
        /// </summary>
        /// <param name="mediaDescription">The media description.</param>
        public void AddMediaDescription(MediaDescription mediaDescription)
        {
            _MediaDescriptions.Add(mediaDescription);
        }

        /// <summary>
        /// Inserts a media description at a certain index in the collection.
        /// </summary>
        /// <param name="index">The index.</param>
        /// <param name="mediaDescription">The media description.</param>
        public void InsertMediaDescription(int index, MediaDescription mediaDescription)
        {
            _MediaDescriptions.Insert(index, mediaDescription);
        }

        /// <summary>
        /// Remove a media description from the collection.
        /// </summary>
        /// <param name="mediaDescription">The media description.</param>
        /// <returns>A value indicating whether the operation succeeded.</returns>
        public bool RemoveMediaDescription(MediaDescription mediaDescription)
        {
            return _MediaDescriptions.Remove(mediaDescription);
        }

        /// <summary>
        /// Sets a new value for the setup attribute.
        /// </summary>
        /// <param name="setupValue">The new setup attribute value.</param>
        public void UpdateSetupValue(string setupValue)
        {
            // The old setup attribute is removed first so only one remains; if the new value is
            // not session-level, AddSessionAttribute throws after the old one is already gone.
            RemoveSessionAttribute(AttributeType.SetupAttribute);
            SetupAttribute setupAttribute = new SetupAttribute(setupValue);
            AddSessionAttribute(setupAttribute);
        }

        /// <summary>
        /// Gets the message as a string.
        /// </summary>
        /// <returns>The message represented as a string.</returns>
        public override string ToString()
        {
            // Lines are written in the fixed order v, o, s, i, u, e, p, c, b, t/r, z, k, a, then m
            // blocks; Parse depends on this order.
            StringBuilder builder = new StringBuilder();

            // v, o, s
            builder.Append("v=" + ProtocolVersion + "\r\n");
            builder.Append("o=" + Origin.ToString() + "\r\n");
            builder.Append("s=" + SessionName + "\r\n");

            // i
            if (SessionInformation != null)
            {
                builder.Append("i=" + SessionInformation + "\r\n");
            }

            // u
            if (Uri != null)
            {
                builder.Append("u=" + Uri.ToString() + "\r\n");
            }

            // e
            if (EmailAddress != null)
            {
                builder.Append("e=" + EmailAddress + "\r\n");
            }

            // p
            if (PhoneNumber != null)
            {
                builder.Append("p=" + PhoneNumber + "\r\n");
            }

            // c
            if (ConnectionData != null)
            {
                builder.Append(ConnectionData.ToString() + "\r\n");
            }

            // b
            foreach (Bandwidth bandwidth in Bandwidths)
            {
                builder.Append(bandwidth.ToString() + "\r\n");
            }

            // t, r
            foreach (TimeDescription timeDescription in TimeDescriptions)
            {
                // Each time description appends its own CRLF line endings, so none is added here.
                builder.Append(timeDescription.ToString());
            }

            // z
            if (TimeZoneAdjustments != null)
            {
                builder.Append(TimeZoneAdjustments.ToString() + "\r\n");
            }

            // k
            if (EncryptionKey != null)
            {
                builder.Append(EncryptionKey.ToString() + "\r\n");
            }

            // a
            foreach (Attribute attribute in SessionAttributes)
            {
                builder.Append(attribute.ToString() + "\r\n");
            }

            // m, i, c, b, k, a
            foreach (MediaDescription mediaDescription in MediaDescriptions)
            {
                // Each media description writes its own line endings.
                builder.Append(mediaDescription.ToString());
            }

            return builder.ToString();
        }

        /// <summary>
        /// Parses an SDP message.
        /// </summary>
        /// <param name="s">The SDP message.</param>
        /// <returns>The message.</returns>
        public static Message Parse(string s)
        {
            // This assumes at least three lines, each at least one character long; shorter input
            // throws instead of returning null.
            string[] lines = Utility.SplitAndClean(s);

            if (
                lines[0][0] != 'v' ||
                lines[1][0] != 'o' ||
                lines[2][0] != 's'
            )
            {
                return null;
            }

            Origin origin = Origin.Parse(lines[1].Substring(2));
            string sessionName = lines[2].Substring(2);
            Message message = new Message(origin, sessionName);
            // The constructor's default time description is removed so only the "t=" lines found
            // in the input remain.
            message.RemoveTimeDescriptions();

            for (int i = 3; i < lines.Length; i++)
            {
                string line = lines[i];

                // i
                if (line[0] == 'i')
                {
                    message.SessionInformation = line.Substring(2);
                }

                // u
                else if (line[0] == 'u')
                {
                    // A malformed "u=" value is ignored and leaves Uri null rather than failing
                    // the parse.
                    try { message.Uri = new Uri(lines[i].Substring(2)); }
                    catch (Exception) { }
                }

                // e
                else if (line[0] == 'e')
                {
                    message.EmailAddress = line.Substring(2);
                }

                // p
                else if (line[0] == 'p')
                {
                    message.PhoneNumber = line.Substring(2);
                }

                // c
                else if (line[0] == 'c')
                {
                    message.ConnectionData = ConnectionData.Parse(line);
                }

                // b
                else if (line[0] == 'b')
                {
                    message.AddBandwidth(Bandwidth.Parse(line));
                }

                // t [r... | ...]
                else if (line[0] == 't')
                {
                    string timingSet = line;

                    // The following "r=" lines are folded into this timing set, and i is advanced
                    // past them so they are not handled again.
                    for (int j = i + 1; j < lines.Length; j++)
                    {
                        string line2 = lines[j];
                        if (line2[0] != 'r')
                        {
                            break;
                        }
                        timingSet += '\n' + line2;
                        i++;
                    }

                    message.AddTimeDescription(TimeDescription.Parse(timingSet));
                }

                // z
                else if (line[0] == 'z')
                {
                    message.TimeZoneAdjustments = TimeZones.Parse(line);
                }

                // k
                else if (line[0] == 'k')
                {
                    message.EncryptionKey = EncryptionKey.Parse(line);
                }

                // a
                else if (line[0] == 'a')
                {
                    // A session-level "a=" line whose type is media-only or unregistered makes
                    // AddSessionAttribute throw, which aborts the parse.
                    message.AddSessionAttribute(Attribute.Parse(line));
                }

                // m [i, c, b, k, a... | ...]
                else if (line[0] == 'm')
                {
                    string mediaDescription = line;

                    // Every line up to the next "m=" belongs to this media description, so no
                    // session-level line can follow the first "m=".
                    for (int j = i + 1; j < lines.Length; j++)
                    {
                        string line2 = lines[j];
                        if (line2[0] == 'm')
                        {
                            break;
                        }
                        mediaDescription += '\n' + line2;
                        i++;
                    }

                    message.AddMediaDescription(MediaDescription.Parse(mediaDescription));
                }
            }

            return message;
        }

        /// <summary>
        /// Gets or sets a value indicating whether the trickle ICE option is explicitly present or
        /// implicitly absent, at both the message and all media description levels.
        /// </summary>
        public bool SupportsTrickleIce
        {
            get
            {
                // check if explictly set for session
                Attribute optionsAttributeAttribute;
                VALMEBEX.IceLink.Sdp.Ice.OptionsAttribute optionsAttribute;
                // A trickle option at session level is enough by itself to report true.
                if (_SessionAttributes.TryGetAttribute(AttributeType.IceOptionsAttribute, out optionsAttributeAttribute) &&
                    ((optionsAttribute = (VALMEBEX.IceLink.Sdp.Ice.OptionsAttribute)optionsAttributeAttribute).TrickleOptionSet))
                {
                    return true;
                }

                // check if enabled at all levels
                bool enabled = true;
                foreach (MediaDescription mediaDescription in MediaDescriptions)
                {
                    bool localEnabled = false;
                    foreach (VALMEBEX.IceLink.Sdp.Ice.OptionsAttribute localOptionsAttribute in mediaDescription.GetIceOptionAttributes())
                    {
                        localEnabled = localEnabled || localOptionsAttribute.TrickleOptionSet;
                    }
                    // Every media description must carry the trickle option itself; one missing
                    // option makes the result false.
                    enabled &= localEnabled;
                }
                return enabled;
            }
            set
            {
                // always remove media-level
                Attribute optionsAttributeAttribute;
                // The media-level trickle flag is cleared everywhere so the session-level setting
                // alone decides the outcome.
                foreach (MediaDescription mediaDescription in MediaDescriptions)
                {
                    Attribute[] optionsAttributeAttributes = mediaDescription.GetIceOptionAttributes();
                    List<Attribute> optionsAttributeAttributesToRemove = new List<Attribute>();
                    foreach (VALMEBEX.IceLink.Sdp.Ice.OptionsAttribute optionsAttribute in optionsAttributeAttributes)
                    {
                        optionsAttribute.TrickleOptionSet = false;
                        // An options attribute left with no tags is removed, so no empty
                        // "ice-options" line is written.
                        if (optionsAttribute.Tags.Count == 0)
                        {
                             optionsAttributeAttributesToRemove.Add(optionsAttribute);
                        }
                    }
                    // Removal happens after the loop so the attribute array is not changed while
                    // it is being walked.
                    foreach (Attribute optionsAttributeAttributeToRemove in optionsAttributeAttributesToRemove)
                    {
                        mediaDescription.RemoveMediaAttribute(optionsAttributeAttributeToRemove);
                    }
                }

                // set session as requested
                if (_SessionAttributes.TryGetAttribute(AttributeType.IceOptionsAttribute, out optionsAttributeAttribute))
                {
                    VALMEBEX.IceLink.Sdp.Ice.OptionsAttribute optionsAttribute = (VALMEBEX.IceLink.Sdp.Ice.OptionsAttribute)optionsAttributeAttribute;
                    optionsAttribute.TrickleOptionSet = value;
                    List<Ice.OptionTag> tags = optionsAttribute.Tags;
                    if (tags == null || tags.Count == 0)
                    {
                        // When clearing trickle leaves no tags, the session attribute is dropped
                        // instead of being written empty.
                        _SessionAttributes.Remove(optionsAttribute);
                    }
                }
                else if (value)
                {
                    List<Ice.OptionTag> tags = new List<Ice.OptionTag>() { new Ice.TrickleIceOptionTag() };
                    AddSessionAttribute(new VALMEBEX.IceLink.Sdp.Ice.OptionsAttribute(tags));
                }
            }
        }
    }
}
