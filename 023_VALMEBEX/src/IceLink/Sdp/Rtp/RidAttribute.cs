/*
 * Models an RTP stream identifier attribute: an id, a direction, and optional payload types and
 * restrictions, encoded as "id direction pt=a,b;key=value;key". The public constructors validate
 * the id and direction before storing them. FromAttributeValue builds an instance through the
 * private constructor and an object initializer, which skips ValidateId but still runs the
 * Direction setter check. GetAttributeValue writes the same layout back, and GetRestrictionValue
 * looks up values in the stored restrictions.
 */
using System;
using System.Linq;
using System.Text;

namespace VALMEBEX.IceLink.Sdp.Rtp
{
    /// <summary>
    /// A class for parsing and encoding RTP stream ID attributes (a=rid of draft-pthatcher-mmusic-rid-02).
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class RidAttribute : Attribute
    {
        /// <summary>
        /// Create a RID attribute.
        /// </summary>
        /// <param name="id">The RID ID.</param>
        /// <param name="direction">The RID direction.</param>
        public RidAttribute(string id, string direction)
            : this(id, direction, null, null)
        {
        }

        /// <summary>
        /// Create a RID attribute.
        /// </summary>
        /// <param name="id">The RID ID.</param>
        /// <param name="direction">The RID direction.</param>
        /// <param name="payloadTypes">The RID payload types.</param>
        public RidAttribute(string id, string direction, int[] payloadTypes)
            : this(id, direction, payloadTypes, null)
        {
        }

        /// <summary>
        /// Create a RID attribute.
        /// </summary>
        /// <param name="id">The RID ID.</param>
        /// <param name="direction">The RID direction.</param>
        /// <param name="restrictions">The RID restrictions.</param>
        public RidAttribute(string id, string direction, RidRestriction[] restrictions)
            : this(id, direction, null, restrictions)
        {
        }

        /// <summary>
        /// Create a RID attribute.
        /// </summary>
        /// <param name="id">The RID ID.</param>
        /// <param name="direction">The RID direction.</param>
        /// <param name="payloadTypes">The RID payload types.</param>
        /// <param name="restrictions">The RID restrictions.</param>
        public RidAttribute(string id, string direction, int[] payloadTypes, RidRestriction[] restrictions)
            : this()
        {
            // IsNullOrEmpty rejects both null and "" for id and direction, so ValidateId never
            // receives an empty id here, even though it would accept one.
            if (string.IsNullOrEmpty(id))
            {
                throw new Exception("RID 'id' cannot be null.");
            }
            if (string.IsNullOrEmpty(direction))
            {
                throw new Exception("RID 'direction' cannot be null.");
            }
            // ValidateId runs after the null test because it reads id.Length and would fail on
            // null.
            if (!ValidateId(id))
            {
                throw new Exception("RID 'id' may only conain alphanumeric characters.");
            }

            Id = id;
            Direction = direction;
            // Payload types and restrictions are stored as given, null included; GetAttributeValue
            // treats null and empty arrays the same way.
            PayloadTypes = payloadTypes;
            Restrictions = restrictions;
        }

        private RidAttribute()
        {
            AttributeType = AttributeType.RtpRidAttribute;
            MultiplexingCategory = AttributeCategory.Special;
        }

        /// <summary>
        /// Validate a RID ID.
        /// </summary>
        /// <param name="id"></param>
        /// <returns></returns>
        public static bool ValidateId(string id)
        {
            // Accepts only '-', '0'-'9', 'A'-'Z', '_' and 'a'-'z'; the ranges for '-' and '_' each
            // cover a single character. For example, "hi-1_a" passes and "hi.1" fails at the dot.
            // An empty string returns true because the loop never runs.
            for (int i = 0; i < id.Length; i++)
            {
                char c = id[i];
                if (!((c >= '-' && c <= '-') || (c >= '0' && c <= '9') || (c >= 'A' && c <= 'Z') || (c >= '_' && c <= '_') || (c >= 'a' && c <= 'z')))
                {
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// The RID ID.
        /// </summary>
        public string Id
        {
            get;
            private set;
        }

        private string _Direction;
        /// <summary>
        /// The RID direction.
        /// </summary>
        public string Direction
        {
            get
            {
                return _Direction;
            }
            private set
            {
                // Every assignment goes through this check, including the one in
                // FromAttributeValue, so an unknown direction token makes parsing throw instead of
                // producing an attribute.
                if (!DirectionIsValid(value))
                {
                    throw new Exception(string.Format("RID 'direction' cannot be '{0}'.", value));
                }
                _Direction = value;
            }
        }

        private bool DirectionIsValid(string direction)
        {
            // The comparison is exact string equality with RidDirection.Send and
            // RidDirection.Receive, so any difference in case is rejected.
            string[] allowedDirections = new string[] { RidDirection.Send, RidDirection.Receive };
            foreach (string allowedDirection in allowedDirections)
            {
                if (direction == allowedDirection)
                {
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// The RID payload types. Can be null.
        /// </summary>
        public int[] PayloadTypes
        {
            get;
            set;
        }

        /// <summary>
        /// The RID restrictions. Can be null.
        /// </summary>
        public RidRestriction[] Restrictions
        {
            get;
            set;
        }

        /// <summary>
        /// Get the value of a particular restriction.
        /// </summary>
        /// <param name="restrictionKey">The key of the restriction.</param>
        /// <returns></returns>
        public string GetRestrictionValue(string restrictionKey)
        {
            // Returns the value of the first restriction whose key matches. Null is returned both
            // when the key is absent and when it is present without a value, so the result alone
            // cannot tell those cases apart.
            if (Restrictions != null)
            {
                foreach (RidRestriction restriction in Restrictions)
                {
                    if (restriction.Key == restrictionKey)
                    {
                        return restriction.Value;
                    }
                }
            }

            return null;
        }

        /// <summary>
        /// Parse from attribute value.
        /// </summary>
        /// <param name="value">The attribute value.</param>
        /// <returns></returns>
        public static new RidAttribute FromAttributeValue(string value)
        {
            // The value must contain a space after the id. With none, IndexOf returns -1,
            // Substring is given a negative length, and it throws.
            int index = value.IndexOf(" ");
            string id = value.Substring(0, index);

            value = value.Substring(index + 1);
            string direction = null;
            int[] payloadTypes = null;
            RidRestriction[] restrictions = null;

            index = value.IndexOf(" ");
            // Only the id and direction are present, as in "hi send", so the payload types and
            // restrictions stay null.
            if (index == -1)
            {
                direction = value;
            }
            else
            {
                direction = value.Substring(0, index);
                value = value.Substring(index + 1);

                // Everything after the direction is one ';'-separated list, and only its first
                // entry may carry the payload types.
                string[] payloadTypeRestrictions = value.Split(';');

                int j = 0;
                // j counts consumed entries. It becomes 1 when the first entry starts with "pt=",
                // which excludes that entry from the restrictions. A "pt=" entry in any later
                // position is kept as an ordinary restriction with key "pt".
                if (payloadTypeRestrictions.Length > j && payloadTypeRestrictions[j].StartsWith("pt="))
                {
                    string[] payloadTypeStrs = payloadTypeRestrictions[j++].Substring(3).Split(',');
                    payloadTypes = new int[payloadTypeStrs.Length];
                    for (int i = 0; i < payloadTypes.Length; i++)
                    {
                        payloadTypes[i] = ParseAssistant.ParseIntegerValue(payloadTypeStrs[i]);
                    }
                }
                if (payloadTypeRestrictions.Length > j)
                {
                    // Trace for "hi send pt=96,97;max-width=1280;depend": payloadTypes becomes
                    // {96, 97} and j is 1, so the array has 2 slots, holding (max-width, 1280) and
                    // (depend, null).
                    restrictions = new RidRestriction[payloadTypeRestrictions.Length - j];
                    for (int i = 0; i < restrictions.Length; i++)
                    {
                        string restriction = payloadTypeRestrictions[j++];
                        // Splits at the first '=', so "k=a=b" yields key "k" and value "a=b", and
                        // "k=" yields an empty, non-null value.
                        int eq = restriction.IndexOf("=");
                        if (eq == -1)
                        {
                            restrictions[i] = new RidRestriction(restriction);
                        }
                        else
                        {
                            string restrictionKey = restriction.Substring(0, eq);
                            string restrictionValue = restriction.Substring(eq + 1);
                            restrictions[i] = new RidRestriction(restrictionKey, restrictionValue);
                        }
                    }
                }
            }

            return new RidAttribute()
            {
                Id = id,
                Direction = direction,
                PayloadTypes = payloadTypes,
                Restrictions = restrictions
            };
        }

        /// <summary>
        /// Get attribute value.
        /// </summary>
        /// <returns></returns>
        protected override string GetAttributeValue()
        {
            StringBuilder builder = new StringBuilder();

            builder.Append(Id);
            builder.Append(" ");
            builder.Append(Direction);

            int payloadTypesCount = (PayloadTypes == null) ? 0 : PayloadTypes.Length;
            int restrictionsCount = (Restrictions == null) ? 0 : Restrictions.Length;
            // The array has one slot for the combined pt= entry if any payload types exist, plus
            // one per restriction. The branches below fill the slots in order through i.
            string[] restrictionStrs = new string[((payloadTypesCount == 0) ? 0 : 1) + restrictionsCount];
            int i = 0;
            if (payloadTypesCount > 0)
            {
                string[] payloadTypeStrs = new string[payloadTypesCount];
                for (int j = 0; j < payloadTypesCount; j++)
                {
                    payloadTypeStrs[j] = PayloadTypes[j].ToString();
                }
                restrictionStrs[i++] = string.Format("pt={0}", string.Join(",", payloadTypeStrs));
            }
            if (restrictionsCount > 0)
            {
                foreach (RidRestriction restriction in Restrictions)
                {
                    // A null value writes the bare key, matching how the parser reads entries
                    // without '=', so key-only restrictions round-trip.
                    if (restriction.Value == null)
                    {
                        restrictionStrs[i++] = restriction.Key;
                    }
                    else
                    {
                        restrictionStrs[i++] = string.Format("{0}={1}", restriction.Key, restriction.Value);
                    }
                }
            }
            // With neither payload types nor restrictions, nothing follows the direction, giving
            // for example "hi send". The earlier trace re-encodes to "hi send
            // pt=96,97;max-width=1280;depend".
            if (restrictionStrs.Length > 0)
            {
                builder.Append(" ");
                builder.Append(string.Join(";", restrictionStrs));
            }

            return builder.ToString();
        }
    }
}
