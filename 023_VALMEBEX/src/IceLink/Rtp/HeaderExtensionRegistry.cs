/*
 * Keeps a table of RTP header extensions, pairing each known extension type with an id from 1 to
 * 14, a stream direction and a URI. Entries arrive through the policy-driven constructor and
 * Update, through explicit Register calls, through Populate from a prebuilt element list, or by
 * merging another registry with Unify. Two dictionaries, one keyed by type and one by id, hold the
 * same element objects and are only touched under one lock, so a direction change made through
 * either is seen through both. Callers then read ids, types or per-direction enabled flags back
 * out.
 */
using System;
using System.Collections.Generic;

namespace VALMEBEX.IceLink.Rtp
{
    internal class HeaderExtensionRegistry
    {
        /// <summary>
        /// Used only by Unify, to note entries it skips because of a conflict.
        /// </summary>
        private static ILog _Log = Log.GetLogger(typeof(HeaderExtensionRegistry));

        /// <summary>
        /// Ids handed out here stay within 1 to 14; Register resets any requested id that is above
        /// 14 or already taken to 1 and scans upward from there.
        /// </summary>
        private static int minIdValue = 1;
        private static int maxIdValue = 14;

        /// <summary>
        /// Guards both dictionaries; every read and write of them goes through it, and Populate
        /// re-enters it through Clear and Register on the same thread, which the Monitor-based lock
        /// statement allows.
        /// </summary>
        private object _Lock;

        /// <summary>
        /// The two dictionaries index the same element objects, one by type and one by id; Register
        /// adds to both and Clear empties both, so each type and each id appears at most once.
        /// </summary>
        private Dictionary<HeaderExtensionType, HeaderExtensionRegistryElement> _TypeRegistry = new Dictionary<HeaderExtensionType, HeaderExtensionRegistryElement>();
        private Dictionary<int, HeaderExtensionRegistryElement> _IntRegistry = new Dictionary<int, HeaderExtensionRegistryElement>();

        /// <summary>
        /// Returned by RegisteredIdForRtpHeaderExtensionType when the type has no entry.
        /// </summary>
        public const int Unset = -1;

        public HeaderExtensionRegistry()
        {
            _Lock = new object();

            _TypeRegistry = new Dictionary<HeaderExtensionType, HeaderExtensionRegistryElement>();
            _IntRegistry = new Dictionary<int, HeaderExtensionRegistryElement>();
        }

        /// <summary>
        /// Registers the four known extensions in a fixed order into an empty registry, so they get
        /// ids 1, 2, 3 and 4: each call asks for id 1 and scans up past the ids already taken. Each
        /// direction comes from CalculateRtpHeaderDirectionRegistryEntry, so a type whose policy is
        /// Disabled is still registered, as Inactive.
        /// </summary>
        public HeaderExtensionRegistry(HeaderExtensionRegistryArgs args)
            : this()
        {
            StreamDirection parentStreamDirection = args.StreamDirection;

            StreamDirection streamDirection = StreamDirection.Unset;

            // AbsSendTime
            streamDirection = CalculateRtpHeaderDirectionRegistryEntry(args.AbsoluteSenderTimePolicy, parentStreamDirection, args.AbsoluteSenderTimeDirection);
            Register(HeaderExtensionType.AbsSendTime, streamDirection, "http://www.webrtc.org/experiments/rtp-hdrext/abs-send-time");

            // sdes mid
            streamDirection = CalculateRtpHeaderDirectionRegistryEntry(args.SdesMidPolicy, parentStreamDirection, args.SdesMidDirection);
            Register(HeaderExtensionType.SdesMid, streamDirection, "urn:ietf:params:rtp-hdrext:sdes:mid");

            // sdes stream id
            streamDirection = CalculateRtpHeaderDirectionRegistryEntry(args.SdesRtpStreamIdPolicy, parentStreamDirection, args.SdesRtpStreamIdDirection);
            Register(HeaderExtensionType.SdesRtpStreamId, streamDirection, "urn:ietf:params:rtp-hdrext:sdes:rtp-stream-id");

            // sdes repaired stream id
            streamDirection = CalculateRtpHeaderDirectionRegistryEntry(args.SdesRepairedRtpStreamIdPolicy, parentStreamDirection, args.SdesRepairedRtpStreamIdDirection);
            Register(HeaderExtensionType.SdesRepairedRtpStreamId, streamDirection, "urn:ietf:params:rtp-hdrext:sdes:repaired-rtp-stream-id");
        }

        public void Clear()
        {
            lock (_Lock)
            {
                _TypeRegistry.Clear();
                _IntRegistry.Clear();
            }
        }
        
        /// <summary>
        /// Returns Unset (-1) when the type was never registered; an Inactive entry still returns
        /// its id.
        /// </summary>
        public int RegisteredIdForRtpHeaderExtensionType(HeaderExtensionType type)
        {
            HeaderExtensionRegistryElement element = null;
            lock (_Lock)
            {
                _TypeRegistry.TryGetValue(type, out element);
            }

            if (element != null)
            {
                return element.Id;
            }

            return Unset;
        }

        /// <summary>
        /// Returns HeaderExtensionType.Unknown for an id with no entry, for example one above 14 or
        /// one removed by Clear.
        /// </summary>
        public HeaderExtensionType RegisteredTypeForRtpHeaderExtensionId(int id)
        {
            HeaderExtensionRegistryElement element = null;
            lock (_Lock)
            {
                _IntRegistry.TryGetValue(id, out element);
            }

            if (element != null)
            {
                return element.Type;
            }

            return HeaderExtensionType.Unknown;
        }
        
        /// <summary>
        /// Each of the eight properties below asks HeaderExtensionEnabled about one type and one
        /// direction.
        /// </summary>
        public bool RtpHeaderExtensionAbsTimeRecvEnabled
        {
            get
            {
                return HeaderExtensionEnabled(HeaderExtensionType.AbsSendTime, false);
            }
        }

        public bool RtpHeaderExtensionAbsTimeSendEnabled
        {
            get
            {
                return HeaderExtensionEnabled(HeaderExtensionType.AbsSendTime, true);
            }
        }

        public bool RtpHeaderExtensionSdesMidRecvEnabled
        {
            get
            {
                return HeaderExtensionEnabled(HeaderExtensionType.SdesMid, false);
            }
        }

        public bool RtpHeaderExtensionSdesMidSendEnabled
        {
            get
            {
                return HeaderExtensionEnabled(HeaderExtensionType.SdesMid, true);
            }
        }

        public bool RtpHeaderExtensionRtpStreamIdRecvEnabled
        {
            get
            {
                return HeaderExtensionEnabled(HeaderExtensionType.SdesRtpStreamId, false);
            }
        }

        public bool RtpHeaderExtensionRtpStreamIdSendEnabled
        {
            get
            {
                return HeaderExtensionEnabled(HeaderExtensionType.SdesRtpStreamId, true);
            }
        }

        public bool RtpHeaderExtensionRepairedRtpStreamIdRecvEnabled
        {
            get
            {
                return HeaderExtensionEnabled(HeaderExtensionType.SdesRepairedRtpStreamId, false);
            }
        }

        public bool RtpHeaderExtensionRepairedRtpStreamIdSendEnabled
        {
            get
            {
                return HeaderExtensionEnabled(HeaderExtensionType.SdesRepairedRtpStreamId, true);
            }
        }

        /// <summary>
        /// The lookup happens under the lock and the direction test afterwards on the fetched
        /// element. Unset counts as enabled both ways and Inactive as neither; a SendOnly entry
        /// gives true for send and false for receive, and a missing type gives false.
        /// </summary>
        private bool HeaderExtensionEnabled(HeaderExtensionType type, bool sendDirection)
        {
            HeaderExtensionRegistryElement element = null;
            lock (_Lock)
            {
                _TypeRegistry.TryGetValue(type, out element);
            }

            if (element != null)
            {
                if (sendDirection)
                {
                    return element.Direction == StreamDirection.SendOnly || element.Direction == StreamDirection.SendReceive || element.Direction == StreamDirection.Unset;
                }
                else
                {
                    return element.Direction == StreamDirection.ReceiveOnly || element.Direction == StreamDirection.SendReceive || element.Direction == StreamDirection.Unset;
                }
            }

            return false;
        }

        /// <summary>
        /// Recomputes each known extension's direction from the policies and applies it through
        /// Update(type, direction, uri), which adds types not yet present and otherwise changes
        /// only the direction, keeping the existing id.
        /// </summary>
        public void Update(HeaderExtensionRegistryArgs args)
        {
            StreamDirection parentStreamDirection = args.StreamDirection;

            StreamDirection headerExtStreamDirection = StreamDirection.Unset;

            // AbsSendTime
            headerExtStreamDirection = CalculateRtpHeaderDirectionRegistryEntry(args.AbsoluteSenderTimePolicy, parentStreamDirection, args.AbsoluteSenderTimeDirection);
            if (headerExtStreamDirection != StreamDirection.Unset)
            {
                Update(HeaderExtensionType.AbsSendTime, headerExtStreamDirection, "http://www.webrtc.org/experiments/rtp-hdrext/abs-send-time");
            }

            // sdes mid
            headerExtStreamDirection = CalculateRtpHeaderDirectionRegistryEntry(args.SdesMidPolicy, parentStreamDirection, args.SdesMidDirection);
            if (headerExtStreamDirection != StreamDirection.Unset)
            {
                Update(HeaderExtensionType.SdesMid, headerExtStreamDirection, "urn:ietf:params:rtp-hdrext:sdes:mid");
            }

            // sdes stream id
            headerExtStreamDirection = CalculateRtpHeaderDirectionRegistryEntry(args.SdesRtpStreamIdPolicy, parentStreamDirection, args.SdesRtpStreamIdDirection);
            if (headerExtStreamDirection != StreamDirection.Unset)
            {
                Update(HeaderExtensionType.SdesRtpStreamId, headerExtStreamDirection, "urn:ietf:params:rtp-hdrext:sdes:rtp-stream-id");
            }

            // sdes repaired stream id
            headerExtStreamDirection = CalculateRtpHeaderDirectionRegistryEntry(args.SdesRepairedRtpStreamIdPolicy, parentStreamDirection, args.SdesRepairedRtpStreamIdDirection);
            if (headerExtStreamDirection != StreamDirection.Unset)
            {
                Update(HeaderExtensionType.SdesRepairedRtpStreamId, headerExtStreamDirection, "urn:ietf:params:rtp-hdrext:sdes:repaired-rtp-stream-id");
            }
        }

        /// <summary>
        /// On an existing entry only Direction changes, in place on the shared element, so both
        /// indexes see it; Unset turns the entry Inactive rather than removing it. A missing type
        /// is registered at the lowest free id, unless the direction is Unset, in which case
        /// nothing is added.
        /// </summary>
        public void Update(HeaderExtensionType type, StreamDirection direction, string uri)
        {
            HeaderExtensionRegistryElement element = null;
            lock (_Lock)
            {
                if (!_TypeRegistry.TryGetValue(type, out element))
                {
                    if (direction != StreamDirection.Unset)
                    {
                        Register(type, direction, uri);
                    }
                }
                else
                {
                    if (direction != StreamDirection.Unset)
                    {
                        element.Direction = direction;
                    }
                    else
                    {
                        element.Direction = StreamDirection.Inactive;
                    }
                }
            }
        }

        public void Register(HeaderExtensionType type, StreamDirection direction, string uri)
        {
            Register(type, direction, uri, minIdValue);
        }

        /// <summary>
        /// The requested id is kept only if it is free and at most 14; otherwise the search starts
        /// at 1. Example: with ids 1 to 3 taken, asking for 2 gives 4. A type already present
        /// throws before either dictionary changes, and the scan throws once it passes 14 with
        /// every id taken.
        /// </summary>
        public void Register(HeaderExtensionType type, StreamDirection direction, string uri, int id)
        {
            lock (_Lock)
            {
                if (_IntRegistry.ContainsKey(id) || id > maxIdValue)
                {
                    id = minIdValue;
                }

                if (_TypeRegistry.ContainsKey(type))
                {
                    throw new Exception(string.Format("Attempted to add RTP Header Extension Type {0} but it already exists in the local registry.", type.ToString()));
                }

                bool registered = false;
                // Walks up from id until it finds one not in _IntRegistry; the loop only exits by
                // break or by throwing.
                while (!registered)
                {
                    if (_IntRegistry.ContainsKey(id))
                    {
                        if (++id > maxIdValue)
                        {
                            throw new Exception("Ability to register more than 14 RTP Header Extensions is not yet implemented.");
                        }
                        continue;
                    }
                    else
                    {
                        registered = true;
                        break;
                    }
                }

                // The same element object goes into both dictionaries, so a later Direction change
                // made through either is seen by both.
                var registryEntry = new HeaderExtensionRegistryElement(id, type, direction, uri);
                _IntRegistry.Add(id, registryEntry);
                _TypeRegistry.Add(type, registryEntry);
            }
        }

        /// <summary>
        /// Copies the current elements into a new array under the lock, so callers can enumerate it
        /// while the registry changes; the array holds references to the same element objects the
        /// registry uses.
        /// </summary>
        public HeaderExtensionRegistryElement[] ObtainRegisteredEntries()
        {
            HeaderExtensionRegistryElement[] registryEntries = null;

            lock (_Lock)
            {
                registryEntries = new HeaderExtensionRegistryElement[_IntRegistry.Count];
                int i = 0;
                foreach (var value in _IntRegistry.Values)
                {
                    registryEntries[i] = value;
                    i++;
                }
            }

            return registryEntries;
        }

        /// <summary>
        /// Counts every entry, Inactive ones included.
        /// </summary>
        internal int NumberOfNegotiatedExtensions
        {
            get
            {
                int count = 0;
                lock (_Lock)
                {
                    count = _IntRegistry.Count;
                }
                return count;
            }
        }

        /// <summary>
        /// Replaces the whole content under a single hold of the lock, so other locked readers
        /// never see it half filled. Each element keeps its own id when that id is free and at most
        /// 14, and otherwise gets the lowest free one; a repeated type throws and leaves the
        /// elements added before it in place.
        /// </summary>
        internal void Populate(HeaderExtensionRegistryElement[] elements)
        {
            lock (_Lock)
            {
                Clear();

                foreach (var element in elements)
                {
                    Register(element.Type, element.Direction, element.Uri, element.Id);
                }
            }
        }

        /// <summary>
        /// Works out the send and receive sides separately and folds them into one direction.
        /// Example: policy not Disabled, stream SendOnly, header direction Unset: send is allowed
        /// because the stream is not ReceiveOnly, receive is refused because the stream is
        /// SendOnly, so the result is SendOnly. The result is always SendReceive, SendOnly,
        /// ReceiveOnly or Inactive, never Unset.
        /// </summary>
        public static StreamDirection CalculateRtpHeaderDirectionRegistryEntry(MediaHeaderExtensionPolicy policy,
            StreamDirection streamDirection, StreamDirection localHeaderDirection)
        {
            bool send = RtpHeaderExtensionDirectionOK(policy, streamDirection, localHeaderDirection, true);
            bool receive = RtpHeaderExtensionDirectionOK(policy, streamDirection, localHeaderDirection, false);
            return ConvertToHeaderExtensionDirection(send, receive);
        }

        /// <summary>
        /// A side is refused when the policy is Disabled or when the stream direction excludes it
        /// (ReceiveOnly blocks send, SendOnly blocks receive); otherwise the header direction must
        /// be SendReceive, Unset, or the one-way value matching that side. An Inactive header
        /// direction refuses both sides.
        /// </summary>
        private static bool RtpHeaderExtensionDirectionOK(MediaHeaderExtensionPolicy policy, StreamDirection streamDirection, StreamDirection headerExtensionDirection, bool send)
        {
            bool isHeaderExtAllowed = headerExtensionDirection == StreamDirection.SendReceive || headerExtensionDirection == StreamDirection.Unset;
            var streamDirectionToCheck = StreamDirection.ReceiveOnly;
            if (send)
            {
                isHeaderExtAllowed = isHeaderExtAllowed || headerExtensionDirection == StreamDirection.SendOnly; //outgoing
            }
            else
            {
                streamDirectionToCheck = StreamDirection.SendOnly;
                isHeaderExtAllowed = isHeaderExtAllowed || headerExtensionDirection == StreamDirection.ReceiveOnly; //incoming
            }

            if (policy == MediaHeaderExtensionPolicy.Disabled || streamDirectionToCheck == streamDirection)
            {
                return false;
            }

            return isHeaderExtAllowed;
        }

        private static StreamDirection ConvertToHeaderExtensionDirection(bool send, bool receive)
        {
            if (send && receive)
            {
                return StreamDirection.SendReceive;
            }
            else if (send)
            {
                return StreamDirection.SendOnly;
            }
            else if (receive)
            {
                return StreamDirection.ReceiveOnly;
            }
            else
            {
                return StreamDirection.Inactive;
            }
        }

        /// <summary>
        /// Merges another registry into this one by id. An id that is free here is copied over,
        /// keeping the other id when it is within range, unless its type is already here. An id
        /// held by a different type keeps this registry's entry. For the same type, directions are
        /// combined like a union, so SendOnly plus ReceiveOnly gives SendReceive, and nothing is
        /// ever narrowed.
        /// </summary>
        internal void Unify(HeaderExtensionRegistry otherRegistry)
        {
            lock (_Lock)
            {
                foreach (var otherRegisteredHeaderExt in otherRegistry.ObtainRegisteredEntries())
                {
                    int id = otherRegisteredHeaderExt.Id;
                    HeaderExtensionRegistryElement precursorRegistration = null;
                    if (!_IntRegistry.TryGetValue(id, out precursorRegistration))
                    {
                        // A type already present here under another id keeps this registry's entry.
                        if (_TypeRegistry.ContainsKey(otherRegisteredHeaderExt.Type))
                        {
                            _Log.Debug("Encountered a conflict trying to unify two RTP Header Extension registries. Will keep the entry from the tagged m-section of the SDP.");
                            continue;
                        }
                        // The id is free here, so Register keeps it when it is at most 14 and
                        // otherwise assigns the lowest free id.
                        Register(otherRegisteredHeaderExt.Type, otherRegisteredHeaderExt.Direction, otherRegisteredHeaderExt.Uri, otherRegisteredHeaderExt.Id);
                    }
                    else
                    {
                        if (otherRegisteredHeaderExt.Type != precursorRegistration.Type)
                        {
                            _Log.Debug("Encountered a conflict trying to unify two RTP Header Extension registries. Will keep the entry from the tagged m-section of the SDP.");
                            continue;
                        }

                        // Directions only widen: an incoming SendOnly over SendOnly or
                        // SendReceive, or ReceiveOnly over ReceiveOnly or SendReceive, changes
                        // nothing, and an incoming Inactive or Unset leaves the existing direction
                        // alone. Example: Inactive here plus ReceiveOnly from the other registry
                        // gives ReceiveOnly.
                        if (otherRegisteredHeaderExt.Direction == StreamDirection.SendReceive)
                        {
                            precursorRegistration.Direction = StreamDirection.SendReceive;
                        }
                        else if (otherRegisteredHeaderExt.Direction == StreamDirection.SendOnly)
                        {
                            if (precursorRegistration.Direction == StreamDirection.ReceiveOnly)
                            {
                                precursorRegistration.Direction = StreamDirection.SendReceive;
                            }
                            else if (precursorRegistration.Direction == StreamDirection.Inactive || precursorRegistration.Direction == StreamDirection.Unset)
                            {
                                precursorRegistration.Direction = StreamDirection.SendOnly;
                            }
                        }
                        else if (otherRegisteredHeaderExt.Direction == StreamDirection.ReceiveOnly)
                        {
                            if (precursorRegistration.Direction == StreamDirection.SendOnly)
                            {
                                precursorRegistration.Direction = StreamDirection.SendReceive;
                            }
                            else if (precursorRegistration.Direction == StreamDirection.Inactive || precursorRegistration.Direction == StreamDirection.Unset)
                            {
                                precursorRegistration.Direction = StreamDirection.ReceiveOnly;
                            }
                        }
                    }
                }
            }
        }
    }
}
