/*
 * Keeps a registry that maps each concrete attribute class to its SDP attribute name, to flags
 * saying whether it may appear at session level and at media level, and to a factory delegate.
 * Parse strips the "a=" prefix and splits the line into a name and an optional value.
 * CreateAttribute then finds the registration whose name matches and runs its factory, or falls
 * back to UnknownAttribute. ToString reverses this, using GetTypeName to recover the SDP name from
 * the runtime type. AttributeCollection groups parsed attributes by AttributeType.
 * AttributeCreationArgs trims the raw value before it reaches a factory.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Security.Cryptography;
using System.Text;

namespace VALMEBEX.IceLink.Sdp
{
    /// <summary>
    /// Represents an attribute.
    /// </summary>
    [ComVisible(true)]
    public abstract class Attribute
    {
        /// <summary>
        /// Keyed by the class's full type name rather than by the SDP name. Rtp.MapAttribute and
        /// Sctp.MapAttribute therefore get separate entries, and Rtcp.Attribute does not clash with
        /// this class. Looking up by SDP name needs the linear scan in CreateAttribute.
        /// </summary>
        private static Dictionary<string, AttributeRegistration> RegisteredAttributes;
        /// <summary>
        /// Every read and write of RegisteredAttributes takes this lock, including the lookups in
        /// GetTypeName, IsSessionLevel, IsMediaLevel and CreateAttribute.
        /// </summary>
        private static object RegisteredAttributesLock;
        /// <summary>
        /// UnknownAttribute is not among the registrations made below, so its full name is cached
        /// for direct comparison. This lets level checks and ToString treat it specially instead of
        /// finding no registration.
        /// </summary>
        private static string UnknownAttributeTypeName;

        /// <summary>
        /// The attribute type.
        /// </summary>
        public AttributeType AttributeType { get; set; }

        /// <summary>
        /// The attribute category.
        /// </summary>
        public AttributeCategory MultiplexingCategory { get; protected set; }

        /// <summary>
        /// Runs once, before any static member is first used, so every lookup sees the full
        /// registry. The two booleans after the name are the session-level and media-level flags.
        /// For example, "group" is session only, "fmtp" is media only and "crypto" is allowed at
        /// both.
        /// </summary>
        static Attribute()
        {
            // These must be created before the RegisterAttribute calls below, since those lock on
            // RegisteredAttributesLock and index into RegisteredAttributes.
            RegisteredAttributes = new Dictionary<string, AttributeRegistration>();
            RegisteredAttributesLock = new object();

            UnknownAttributeTypeName = typeof(UnknownAttribute).FullName;

            // Each call maps a class to its SDP name. Registering the same type again would
            // overwrite the earlier entry, because RegisterAttribute assigns through the indexer.
            RegisterAttribute(typeof(GroupAttribute), "group", true, false, new Func<AttributeCreationArgs, Attribute>(CreateSDPGroupAttribute));
            RegisterAttribute(typeof(CategoryAttribute), "cat", true, false, new Func<AttributeCreationArgs, Attribute>(CreateSDPCategoryAttribute));
            RegisterAttribute(typeof(CharacterSetAttribute), "charset", true, false, new Func<AttributeCreationArgs, Attribute>(CreateSDPCharacterSetAttribute));
            RegisterAttribute(typeof(ConferenceTypeAttribute), "type", true, false, new Func<AttributeCreationArgs, Attribute>(CreateSDPConferenceTypeAttribute));
            RegisterAttribute(typeof(CryptoAttribute), "crypto", true, true, new Func<AttributeCreationArgs, Attribute>(CreateSDPCryptoAttribute));
            RegisterAttribute(typeof(FormatParametersAttribute), "fmtp", false, true, new Func<AttributeCreationArgs, Attribute>(CreateSDPFormatParametersAttribute));
            RegisterAttribute(typeof(FrameRateAttribute), "framerate", false, true, new Func<AttributeCreationArgs, Attribute>(CreateSDPFrameRateAttribute));
            RegisterAttribute(typeof(InactiveAttribute), "inactive", true, true, new Func<AttributeCreationArgs, Attribute>(CreateSDPInactiveAttribute));
            RegisterAttribute(typeof(KeywordsAttribute), "keywds", true, false, new Func<AttributeCreationArgs, Attribute>(CreateSDPKeywordsAttribute));
            RegisterAttribute(typeof(LanguageAttribute), "lang", true, true, new Func<AttributeCreationArgs, Attribute>(CreateSDPLanguageAttribute));
            RegisterAttribute(typeof(MaxPacketTimeAttribute), "maxptime", false, true, new Func<AttributeCreationArgs, Attribute>(CreateSDPMaxPacketTimeAttribute));
            RegisterAttribute(typeof(OrientationAttribute), "orient", false, true, new Func<AttributeCreationArgs, Attribute>(CreateSDPOrientationAttribute));
            RegisterAttribute(typeof(PacketTimeAttribute), "ptime", false, true, new Func<AttributeCreationArgs, Attribute>(CreateSDPPacketTimeAttribute));
            RegisterAttribute(typeof(QualityAttribute), "quality", false, true, new Func<AttributeCreationArgs, Attribute>(CreateSDPQualityAttribute));
            RegisterAttribute(typeof(ReceiveOnlyAttribute), "recvonly", true, true, new Func<AttributeCreationArgs, Attribute>(CreateSDPReceiveOnlyAttribute));
            RegisterAttribute(typeof(SdpLanguageAttribute), "sdplang", true, true, new Func<AttributeCreationArgs, Attribute>(CreateSDPSdpLanguageAttribute));
            RegisterAttribute(typeof(SendOnlyAttribute), "sendonly", true, true, new Func<AttributeCreationArgs, Attribute>(CreateSDPSendOnlyAttribute));
            RegisterAttribute(typeof(SendReceiveAttribute), "sendrecv", true, true, new Func<AttributeCreationArgs, Attribute>(CreateSDPSendReceiveAttribute));
            RegisterAttribute(typeof(SetupAttribute), "setup", true, true, new Func<AttributeCreationArgs, Attribute>(CreateSDPSetupAttribute));
            RegisterAttribute(typeof(ToolAttribute), "tool", true, false, new Func<AttributeCreationArgs, Attribute>(CreateSDPToolAttribute));
            RegisterAttribute(typeof(MediaStreamIdSemanticAttribute), "msid-semantic", true, true, new Func<AttributeCreationArgs, Attribute>(CreateSDPMediaStreamIdSemanticAttribute));
            RegisterAttribute(typeof(MediaStreamIdAttribute), "mid", true, true, new Func<AttributeCreationArgs, Attribute>(CreateSDPMediaStreamIdAttribute));
            RegisterAttribute(typeof(BundleOnlyAttribute), "bundle-only", false, true, new Func<AttributeCreationArgs, Attribute>(CreateSDPBundleOnlyAttribute));
            // Types from the Ice, Rtp, Rtcp and Sctp namespaces register in the same table. The
            // SDP names stay unique across all of them, so CreateAttribute's first-match scan is
            // unambiguous.
            RegisterAttribute(typeof(Ice.CandidateAttribute), "candidate", false, true, new Func<AttributeCreationArgs, Attribute>(CreateSDPCandidateAttribute));
            RegisterAttribute(typeof(Ice.FingerprintAttribute), "fingerprint", true, true, new Func<AttributeCreationArgs, Attribute>(CreateSDPFingerprintAttribute));
            RegisterAttribute(typeof(Ice.LiteAttribute), "ice-lite", true, false, new Func<AttributeCreationArgs, Attribute>(CreateSDPIceLiteAttribute));
            RegisterAttribute(typeof(Ice.MismatchAttribute), "ice-mismatch", true, false, new Func<AttributeCreationArgs, Attribute>(CreateSDPIceMismatchAttribute));
            RegisterAttribute(typeof(Ice.OptionsAttribute), "ice-options", true, true, new Func<AttributeCreationArgs, Attribute>(CreateSDPIceOptionsAttribute));
            RegisterAttribute(typeof(Ice.PasswordAttribute), "ice-pwd", true, true, new Func<AttributeCreationArgs, Attribute>(CreateSDPIcePasswordAttribute));
            RegisterAttribute(typeof(Ice.UfragAttribute), "ice-ufrag", true, true, new Func<AttributeCreationArgs, Attribute>(CreateSDPIceUfragAttribute));
            RegisterAttribute(typeof(Ice.RemoteCandidatesAttribute), "remote-candidates", false, true, new Func<AttributeCreationArgs, Attribute>(CreateSDPRemoteCandidatesAttribute));
            RegisterAttribute(typeof(Rtp.MapAttribute), "rtpmap", false, true, new Func<AttributeCreationArgs, Attribute>(CreateSDPRtpMapAttribute));
            RegisterAttribute(typeof(Rtp.SsrcAttribute), "ssrc", false, true, new Func<AttributeCreationArgs, Attribute>(CreateSDPSSRCAttribute));
            RegisterAttribute(typeof(Rtp.SsrcGroupAttribute), "ssrc-group", false, true, new Func<AttributeCreationArgs, Attribute>(CreateSDPSSRCGroupAttribute));
            RegisterAttribute(typeof(Rtp.ExtMapAttribute), "extmap", true, true, new Func<AttributeCreationArgs, Attribute>(CreateSDPExtMapAttribute));
            RegisterAttribute(typeof(Rtp.RidAttribute), "rid", false, true, new Func<AttributeCreationArgs, Attribute>(CreateSDPRidAttribute));
            RegisterAttribute(typeof(Rtp.SimulcastAttribute), "simulcast", false, true, new Func<AttributeCreationArgs, Attribute>(CreateSDPSimulcastAttribute));
            RegisterAttribute(typeof(Rtcp.Attribute), "rtcp", false, true, new Func<AttributeCreationArgs, Attribute>(CreateSDPRtcpAttribute));
            RegisterAttribute(typeof(Rtcp.FeedbackAttribute), "rtcp-fb", false, true, new Func<AttributeCreationArgs, Attribute>(CreateSDPRtcpFeedbackAttribute));
            RegisterAttribute(typeof(Rtcp.MuxAttribute), "rtcp-mux", false, true, new Func<AttributeCreationArgs, Attribute>(CreateSDPRtcpMuxAttribute));
            RegisterAttribute(typeof(Sctp.PortAttribute), "sctp-port", false, true, new Func<AttributeCreationArgs, Attribute>(CreateSDPSctpPortAttribute));
            RegisterAttribute(typeof(Sctp.MapAttribute), "sctpmap", false, true, new Func<AttributeCreationArgs, Attribute>(CreateSDPSctpMapAttribute));
            RegisterAttribute(typeof(Sctp.MaxMessageSizeAttribute), "max-message-size", false, true, new Func<AttributeCreationArgs, Attribute>(CreateSDPSctpMaxMessageSizeAttribute));
        }

        /// <summary>
        /// Each factory below forwards the already trimmed value, which may be null for a flag
        /// attribute, to the matching type's FromAttributeValue. How a null or malformed value is
        /// handled is up to that type. CategoryAttribute, for example, throws when the value is
        /// null.
        /// </summary>
        private static Attribute CreateSDPGroupAttribute(AttributeCreationArgs e)
        {
            return GroupAttribute.FromAttributeValue(e.Value);
        }

        private static Attribute CreateSDPCategoryAttribute(AttributeCreationArgs e)
        {
            return CategoryAttribute.FromAttributeValue(e.Value);
        }

        private static Attribute CreateSDPCharacterSetAttribute(AttributeCreationArgs e)
        {
            return CharacterSetAttribute.FromAttributeValue(e.Value);
        }

        private static Attribute CreateSDPConferenceTypeAttribute(AttributeCreationArgs e)
        {
            return ConferenceTypeAttribute.FromAttributeValue(e.Value);
        }

        private static Attribute CreateSDPCryptoAttribute(AttributeCreationArgs e)
        {
            return CryptoAttribute.FromAttributeValue(e.Value);
        }

        private static Attribute CreateSDPFormatParametersAttribute(AttributeCreationArgs e)
        {
            return FormatParametersAttribute.FromAttributeValue(e.Value);
        }

        private static Attribute CreateSDPFrameRateAttribute(AttributeCreationArgs e)
        {
            return FrameRateAttribute.FromAttributeValue(e.Value);
        }

        private static Attribute CreateSDPInactiveAttribute(AttributeCreationArgs e)
        {
            return InactiveAttribute.FromAttributeValue(e.Value);
        }

        private static Attribute CreateSDPKeywordsAttribute(AttributeCreationArgs e)
        {
            return KeywordsAttribute.FromAttributeValue(e.Value);
        }

        private static Attribute CreateSDPLanguageAttribute(AttributeCreationArgs e)
        {
            return LanguageAttribute.FromAttributeValue(e.Value);
        }

        private static Attribute CreateSDPMaxPacketTimeAttribute(AttributeCreationArgs e)
        {
            return MaxPacketTimeAttribute.FromAttributeValue(e.Value);
        }

        private static Attribute CreateSDPOrientationAttribute(AttributeCreationArgs e)
        {
            return OrientationAttribute.FromAttributeValue(e.Value);
        }

        private static Attribute CreateSDPPacketTimeAttribute(AttributeCreationArgs e)
        {
            return PacketTimeAttribute.FromAttributeValue(e.Value);
        }

        private static Attribute CreateSDPQualityAttribute(AttributeCreationArgs e)
        {
            return QualityAttribute.FromAttributeValue(e.Value);
        }

        private static Attribute CreateSDPReceiveOnlyAttribute(AttributeCreationArgs e)
        {
            return ReceiveOnlyAttribute.FromAttributeValue(e.Value);
        }

        private static Attribute CreateSDPSdpLanguageAttribute(AttributeCreationArgs e)
        {
            return SdpLanguageAttribute.FromAttributeValue(e.Value);
        }

        private static Attribute CreateSDPSendOnlyAttribute(AttributeCreationArgs e)
        {
            return SendOnlyAttribute.FromAttributeValue(e.Value);
        }

        private static Attribute CreateSDPSendReceiveAttribute(AttributeCreationArgs e)
        {
            return SendReceiveAttribute.FromAttributeValue(e.Value);
        }

        private static Attribute CreateSDPSetupAttribute(AttributeCreationArgs e)
        {
            return SetupAttribute.FromAttributeValue(e.Value);
        }

        private static Attribute CreateSDPSSRCAttribute(AttributeCreationArgs e)
        {
            return Rtp.SsrcAttribute.FromAttributeValue(e.Value);
        }

        private static Attribute CreateSDPSSRCGroupAttribute(AttributeCreationArgs e)
        {
            return Rtp.SsrcGroupAttribute.FromAttributeValue(e.Value);
        }

        private static Attribute CreateSDPToolAttribute(AttributeCreationArgs e)
        {
            return ToolAttribute.FromAttributeValue(e.Value);
        }

        private static Attribute CreateSDPMediaStreamIdAttribute(AttributeCreationArgs e)
        {
            return MediaStreamIdAttribute.FromAttributeValue(e.Value);
        }

        private static Attribute CreateSDPMediaStreamIdSemanticAttribute(AttributeCreationArgs e)
        {
            return MediaStreamIdSemanticAttribute.FromAttributeValue(e.Value);
        }

        /// <summary>
        /// BundleOnlyAttribute.FromAttributeValue ignores its argument, so "a=bundle-only:anything"
        /// still yields a plain flag attribute.
        /// </summary>
        private static Attribute CreateSDPBundleOnlyAttribute(AttributeCreationArgs e)
        {
            return BundleOnlyAttribute.FromAttributeValue(e.Value);
        }

        private static Attribute CreateSDPCandidateAttribute(AttributeCreationArgs e)
        {
            return Ice.CandidateAttribute.FromAttributeValue(e.Value);
        }

        private static Attribute CreateSDPFingerprintAttribute(AttributeCreationArgs e)
        {
            return Ice.FingerprintAttribute.FromAttributeValue(e.Value);
        }

        private static Attribute CreateSDPIceLiteAttribute(AttributeCreationArgs e)
        {
            return Ice.LiteAttribute.FromAttributeValue(e.Value);
        }

        private static Attribute CreateSDPIceMismatchAttribute(AttributeCreationArgs e)
        {
            return Ice.MismatchAttribute.FromAttributeValue(e.Value);
        }

        private static Attribute CreateSDPIceOptionsAttribute(AttributeCreationArgs e)
        {
            return Ice.OptionsAttribute.FromAttributeValue(e.Value);
        }

        private static Attribute CreateSDPIcePasswordAttribute(AttributeCreationArgs e)
        {
            return Ice.PasswordAttribute.FromAttributeValue(e.Value);
        }

        private static Attribute CreateSDPIceUfragAttribute(AttributeCreationArgs e)
        {
            return Ice.UfragAttribute.FromAttributeValue(e.Value);
        }

        private static Attribute CreateSDPRemoteCandidatesAttribute(AttributeCreationArgs e)
        {
            return Ice.RemoteCandidatesAttribute.FromAttributeValue(e.Value);
        }

        private static Attribute CreateSDPRtpMapAttribute(AttributeCreationArgs e)
        {
            return Rtp.MapAttribute.FromAttributeValue(e.Value);
        }

        private static Attribute CreateSDPExtMapAttribute(AttributeCreationArgs e)
        {
            return Rtp.ExtMapAttribute.FromAttributeValue(e.Value);
        }

        private static Attribute CreateSDPRidAttribute(AttributeCreationArgs e)
        {
            return Rtp.RidAttribute.FromAttributeValue(e.Value);
        }

        private static Attribute CreateSDPSimulcastAttribute(AttributeCreationArgs e)
        {
            return Rtp.SimulcastAttribute.FromAttributeValue(e.Value);
        }

        private static Attribute CreateSDPRtcpAttribute(AttributeCreationArgs e)
        {
            return Rtcp.Attribute.FromAttributeValue(e.Value);
        }

        private static Attribute CreateSDPRtcpFeedbackAttribute(AttributeCreationArgs e)
        {
            return Rtcp.FeedbackAttribute.FromAttributeValue(e.Value);
        }

        private static Attribute CreateSDPRtcpMuxAttribute(AttributeCreationArgs e)
        {
            return Rtcp.MuxAttribute.FromAttributeValue(e.Value);
        }

        private static Attribute CreateSDPSctpMaxMessageSizeAttribute(AttributeCreationArgs e)
        {
            return Sctp.MaxMessageSizeAttribute.FromAttributeValue(e.Value);
        }

        private static Attribute CreateSDPSctpPortAttribute(AttributeCreationArgs e)
        {
            return Sctp.PortAttribute.FromAttributeValue(e.Value);
        }

        private static Attribute CreateSDPSctpMapAttribute(AttributeCreationArgs e)
        {
            return Sctp.MapAttribute.FromAttributeValue(e.Value);
        }

        /// <summary>
        /// Adds or replaces the entry for a type under the lock. The key is type.FullName, so two
        /// types with the same short name in different namespaces stay distinct.
        /// </summary>
        private static void RegisterAttribute(Type type, string name, bool sessionLevel, bool mediaLevel, Func<AttributeCreationArgs, Attribute> creationDelegate)
        {
            lock (RegisteredAttributesLock)
            {
                RegisteredAttributes[type.FullName] = new AttributeRegistration(name, sessionLevel, mediaLevel, creationDelegate);
            }
        }

        /// <summary>
        /// Removes a type's registration by full name. It returns false if the type was not
        /// registered.
        /// </summary>
        private static bool UnregisterAttribute(Type type)
        {
            lock (RegisteredAttributesLock)
            {
                return RegisteredAttributes.Remove(type.FullName);
            }
        }

        /// <summary>
        /// Gets the type name for the specified type.
        /// </summary>
        /// <param name="type"></param>
        public static string GetTypeName(Type type)
        {
            // The lock is released before any recursion below. The recursive call takes it again
            // for each ancestor it checks.
            lock (RegisteredAttributesLock)
            {
                AttributeRegistration registration = null;
                if (RegisteredAttributes.TryGetValue(type.FullName, out registration))
                {
                    return registration.Name;
                }
            }

            // When there is no direct registration, the search walks up the base type chain. An
            // unregistered subclass of CryptoAttribute therefore still resolves to "crypto".
            // Reaching System.Object, whose BaseType is null, ends the walk with a null result.
            Type baseType = type.BaseType;
            if (baseType != null)
            {
                return GetTypeName(baseType);
            }
            return null;
        }

        /// <summary>
        /// Determines if an attribute can be used at the session level.
        /// </summary>
        /// <param name="type"></param>
        public static bool IsSessionLevel(Type type)
        {
            // UnknownAttribute may appear anywhere. Unlike GetTypeName, this check does not walk
            // base types, so an unregistered subclass of a registered type returns false.
            if (type.FullName == UnknownAttributeTypeName)
            {
                return true;
            }

            lock (RegisteredAttributesLock)
            {
                AttributeRegistration registration = null;
                if (RegisteredAttributes.TryGetValue(type.FullName, out registration))
                {
                    return registration.SessionLevel;
                }
            }
            return false;
        }

        /// <summary>
        /// Determines if an attribute can be used at the media level.
        /// </summary>
        /// <param name="type"></param>
        public static bool IsMediaLevel(Type type)
        {
            // Same rule as IsSessionLevel, but reads the media-level flag: true for
            // UnknownAttribute, false for any type with no direct registration.
            if (type.FullName == UnknownAttributeTypeName)
            {
                return true;
            }

            lock (RegisteredAttributesLock)
            {
                AttributeRegistration registration = null;
                if (RegisteredAttributes.TryGetValue(type.FullName, out registration))
                {
                    return registration.MediaLevel;
                }
            }
            return false;
        }

        /// <summary>
        /// Creates an attribute with the specified name and value.
        /// </summary>
        /// <param name="name"></param>
        /// <param name="value">The attribute value. Null for flag attributes.</param>
        public static Attribute CreateAttribute(string name, string value)
        {
            //look for a match and handle creation appropriately
            lock (RegisteredAttributesLock)
            {
                // Matches names with case-sensitive ordinal equality, so "RTPMAP" does not match
                // "rtpmap" and becomes an UnknownAttribute. The scan covers every registration on
                // each call.
                foreach (string key in RegisteredAttributes.Keys)
                {
                    AttributeRegistration registration = RegisteredAttributes[key];
                    if (registration.Name == name)
                    {
                        // The factory runs while the lock is held, and any exception it throws,
                        // such as for a null value, propagates to the caller.
                        // AttributeCreationArgs trims the value first.
                        return registration.CreationDelegate(new AttributeCreationArgs(value));
                    }
                }
            }

            //default to unknown attribute if match not found
            return new UnknownAttribute(name, value);
        }

        /// <summary>
        /// Returns a string representation of this attribute.
        /// </summary>
        public override string ToString()
        {
            // The output has the form "a=name" or "a=name:value". A CategoryAttribute holding
            // "news" gives "a=cat:news", and a BundleOnlyAttribute gives "a=bundle-only".
            StringBuilder sb = new StringBuilder();
            sb.Append("a=");

            Type type = this.GetType();
            // An exact full-name comparison. UnknownAttribute carries its own parsed name because
            // GetTypeName would find no registration for it. A subclass of UnknownAttribute fails
            // this test and goes through GetTypeName instead.
            if (type.FullName == UnknownAttributeTypeName)
            {
                sb.Append(((UnknownAttribute)this).Name);
            }
            else
            {
                sb.Append(GetTypeName(type));
            }

            // Only null suppresses the colon. An empty string still produces "a=name:", so an
            // attribute whose value was parsed as empty keeps its colon on the way back out.
            string attributeValue = GetAttributeValue();
            if (attributeValue != null)
            {
                sb.Append(":");
                sb.Append(attributeValue);
            }

            return sb.ToString();
        }

        /// <summary>
        /// Parses an attribute.
        /// </summary>
        /// <param name="s"></param>
        /// <returns></returns>
        public static Attribute Parse(string s)
        {
            // Assumes a two-character prefix such as "a=" and removes it without checking what it
            // is. A string shorter than two characters makes Substring throw
            // ArgumentOutOfRangeException.
            s = s.Substring(2);
            // Splits only at the first colon, so later colons stay in the value.
            // "a=fingerprint:sha-256 AB:CD" gives the name "fingerprint" and the value "sha-256
            // AB:CD".
            int index = s.IndexOf(":");
            string name;
            string value;
            // With no colon the line is a flag attribute. "a=rtcp-mux" gives the name "rtcp-mux"
            // and a null value, which the factories and GetAttributeValue treat as having no
            // value.
            if (index == -1)
            {
                name = s;
                value = null;
            }
            else
            {
                name = s.Substring(0, index);
                // A trailing colon gives an empty, non-null value. For example, "a=cat:" passes ""
                // to CategoryAttribute, which accepts it.
                value = s.Substring(index + 1);
            }

            return Attribute.CreateAttribute(name, value);
        }

        /// <summary>
        /// Gets the attribute value.
        /// </summary>
        protected abstract string GetAttributeValue();
    }

    /// <summary>
    /// Groups attributes by the string form of their AttributeType, keeping insertion order within
    /// each group. No locking is done here. ToArray returns groups in the Dictionary's enumeration
    /// order, so cross-type order is not an order callers can rely on.
    /// </summary>
    internal class AttributeCollection
    {
        /// <summary>
        /// Maps the AttributeType name to every attribute of that type. AddAttribute and
        /// ReplaceAttribute only store non-empty lists, and Remove(Attribute) deletes a list once
        /// it empties.
        /// </summary>
        private Dictionary<string, List<Attribute>> _Attributes = new Dictionary<string, List<Attribute>>();

        public AttributeCollection()
        {
        }

        /// <summary>
        /// Appends without checking for duplicates, so the same instance added twice appears twice
        /// in TryGetAttributes and ToArray.
        /// </summary>
        public void AddAttribute(Attribute attribute)
        {
            AttributeType attributeType = attribute.AttributeType;
            string key = attributeType.ToString();
            List<Attribute> attributes = null;
            if (!_Attributes.TryGetValue(key, out attributes))
            {
                attributes = new List<Attribute>();
                attributes.Add(attribute);
                _Attributes.Add(key, attributes);
            }
            else
            {
                attributes.Add(attribute);
            }
        }

        /// <summary>
        /// Drops every attribute of the given type at once. It returns false if none were present.
        /// </summary>
        public bool Remove(AttributeType attributeType)
        {
            return _Attributes.Remove(attributeType.ToString());
        }

        /// <summary>
        /// List.Remove takes out only the first match under Equals. Deleting the emptied list keeps
        /// the rule that a present key always has at least one attribute, so TryGetAttributes
        /// reports false rather than an empty success.
        /// </summary>
        public bool Remove(Attribute attribute)
        {
            bool result = false;
            List<Attribute> attributes = null;
            if (_Attributes.TryGetValue(attribute.AttributeType.ToString(), out attributes) && attributes != null)
            {
                result = attributes.Remove(attribute);
                if (attributes.Count == 0)
                {
                    _Attributes.Remove(attribute.AttributeType.ToString());
                }
            }
            return result;
        }

        /// <summary>
        /// Leaves exactly one attribute of this type, discarding any earlier ones.
        /// </summary>
        public void ReplaceAttribute(Attribute attribute)
        {
            AttributeType attributeType = attribute.AttributeType;
            // The removal must come before the Add below, because Dictionary.Add throws when the
            // key already exists.
            _Attributes.Remove(attributeType.ToString());

            List<Attribute> attributes = new List<Attribute>();
            attributes.Add(attribute);
            _Attributes.Add(attributeType.ToString(), attributes);
        }

        /// <summary>
        /// Returns the earliest added attribute of the type. On a miss the out value is null.
        /// </summary>
        public bool TryGetAttribute(AttributeType type, out Attribute attribute)
        {
            Attribute[] attributes = null;
            if (TryGetAttributes(type, out attributes))
            {
                if (attributes.Length > 0)
                {
                    attribute = attributes[0];
                    return true;
                }
                else
                {
                    attribute = null;
                    return false;
                }
            }
            else
            {
                attribute = null;
                return false;
            }
        }

        /// <summary>
        /// Copies into a fresh array, so callers can change the array without affecting the
        /// collection, although the attribute objects themselves are shared. On a miss it returns
        /// an empty array rather than null.
        /// </summary>
        public bool TryGetAttributes(AttributeType type, out Attribute[] attributes)
        {
            List<Attribute> dicAttributes = null;
            if (_Attributes.TryGetValue(type.ToString(), out dicAttributes))
            {
                int count = dicAttributes.Count;
                attributes = new Attribute[count];
                for (int i = 0; i < count; i++)
                {
                    attributes[i] = dicAttributes[i];
                }
                return true;
            }
            else
            {
                attributes = new Attribute[] { };
                return false;
            }
        }

        /// <summary>
        /// Flattens all groups into one array, keeping insertion order within each type.
        /// </summary>
        public Attribute[] ToArray()
        {
            List<Attribute> attributes = new List<Attribute>();
            foreach (List<Attribute> innerAttributes in _Attributes.Values)
            {
                attributes.AddRange(innerAttributes);
            }
            return attributes.ToArray();
        }
    }

    /// <summary>
    /// Carries the raw attribute value to a factory delegate. Parse does not trim, so "a=ptime: 20
    /// " reaches the factory as "20".
    /// </summary>
    internal class AttributeCreationArgs
    {
        public string Value { get; private set; }

        public AttributeCreationArgs(string value)
        {
            // Null is kept as null so flag attributes stay distinguishable from empty values.
            // Whitespace-only input trims to "".
            if (value != null)
            {
                value = value.Trim();
            }
            this.Value = value;
        }
    }

    /// <summary>
    /// Holds one registry entry: the SDP name used for parsing and output, the two level flags, and
    /// the factory CreateAttribute invokes.
    /// </summary>
    internal class AttributeRegistration
    {
        public string Name { get; set; }

        public bool SessionLevel { get; set; }

        public bool MediaLevel { get; set; }

        public Func<AttributeCreationArgs, Attribute> CreationDelegate { get; set; }

        public AttributeRegistration(string name, bool sessionLevel, bool mediaLevel, Func<AttributeCreationArgs, Attribute> creationDelegate)
        {
            this.Name = name;
            this.SessionLevel = sessionLevel;
            this.MediaLevel = mediaLevel;
            this.CreationDelegate = creationDelegate;
        }
    }
}
