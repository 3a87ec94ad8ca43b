/*
 * Models a simulcast attribute as one or two stream descriptions, each a direction plus a list of
 * streams whose ids may be marked paused. FromAttributeValue splits the value into direction and
 * stream-list tokens and decodes each list with StreamsFromString. It builds the result through
 * the public constructor, so the constructor's checks apply. GetAttributeValue encodes back with
 * StreamsToString, and DraftVersion, set by parsing or by the caller, decides whether stream lists
 * get a "rid=" prefix. SendDescription and ReceiveDescription pick a description by matching its
 * direction string.
 */
using System;
using System.Linq;
using System.Text;

namespace VALMEBEX.IceLink.Sdp.Rtp
{
    /// <summary>
    /// A class for parsing and encoding simulcast attributes (a=simulcast of draft-ietf-mmusic-sdp-simulcast-03).
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class SimulcastAttribute : Attribute
    {
        /// <summary>
        /// Create a simulcast attribute.
        /// </summary>
        /// <param name="description">The simulcast stream description.</param>
        public SimulcastAttribute(SimulcastStreamDescription description)
            : this(description, null)
        {
        }

        /// <summary>
        /// Create a simulcast attribute.
        /// </summary>
        /// <param name="description1">The first simulcast stream description.</param>
        /// <param name="description2">The second simulcast stream description.</param>
        public SimulcastAttribute(SimulcastStreamDescription description1, SimulcastStreamDescription description2)
            : this()
        {
            // Description1 is required because GetAttributeValue dereferences it unconditionally;
            // Description2 is optional.
            if (description1 == null)
            {
                throw new Exception("Simulcast attribute 'description1' cannot be null.");
            }
            // Two descriptions with equal direction strings are rejected, which lets
            // GetDescription find at most one match per direction.
            if (description2 != null && description1.Direction == description2.Direction)
            {
                throw new Exception("Simulcast attribute 'descriptions' must have different directions.");
            }

            Description1 = description1;
            Description2 = description2;
        }

        private SimulcastAttribute()
        {
            AttributeType = AttributeType.SimulcastAttribute;
            MultiplexingCategory = AttributeCategory.Normal;
        }

        /// <summary>
        /// Parse from attribute value.
        /// </summary>
        /// <param name="value">The attribute value.</param>
        /// <returns></returns>
        public static new SimulcastAttribute FromAttributeValue(string value)
        {
            // The first token is the first direction. A value without any space makes Substring
            // throw.
            int index = value.IndexOf(" ");
            string direction1 = value.Substring(0, index);
            value = value.Substring(index + 1);
            SimulcastStream[] streams1 = null, streams2 = null;
            string direction2 = null;

            index = value.IndexOf(" ");
            int draftVersion = -1;
            // With no further space the attribute has a single description, as in "send rid=a;b".
            if (index == -1)
            {
                streams1 = StreamsFromString(value, out draftVersion);
            }
            else
            {
                int draftVersion1 = -1;
                streams1 = StreamsFromString(value.Substring(0, index), out draftVersion1);
                value = value.Substring(index + 1);
                index = value.IndexOf(" ");
                // After the first stream list, another space must separate the second direction
                // from its list, as in "send a;b recv c"; otherwise Substring throws.
                direction2 = value.Substring(0, index);
                value = value.Substring(index + 1);
                int draftVersion2 = -1;
                streams2 = StreamsFromString(value, out draftVersion2);
                // The versions detected on the two sides are merged with MathAssistant.Max into
                // the one DraftVersion that encodes both lists.
                draftVersion = MathAssistant.Max(draftVersion1, draftVersion2);
            }

            SimulcastStreamDescription description1 = new SimulcastStreamDescription(direction1, streams1);
            SimulcastStreamDescription description2 = null;
            if (direction2 != null)
            {
                description2 = new SimulcastStreamDescription(direction2, streams2);
            }

            // Building through the public constructor means a parsed value with equal directions
            // throws instead of yielding an attribute.
            return new SimulcastAttribute(description1, description2)
            {
                DraftVersion = draftVersion
            };
        }

        /// <summary>
        /// Get attribute value.
        /// </summary>
        /// <returns></returns>
        protected override string GetAttributeValue()
        {
            StringBuilder builder = new StringBuilder();
            builder.Append(Description1.Direction);
            builder.Append(" ");
            builder.Append(StreamsToString(Description1.Streams, DraftVersion));
            if (Description2 != null)
            {
                builder.Append(" ");
                builder.Append(Description2.Direction);
                builder.Append(" ");
                builder.Append(StreamsToString(Description2.Streams, DraftVersion));
            }

            return builder.ToString();
        }

        /// <summary>
        /// Within a stream, ids are joined with ',' and streams with ';', and a paused id gets a
        /// leading '~'. For example, streams [[a, paused b], [c]] give "a,~b;c", or "rid=a,~b;c"
        /// when draftVersion is 2 or 3.
        /// </summary>
        private static string StreamsToString(SimulcastStream[] streams, int draftVersion)
        {
            string[] streamStrs = new string[streams.Length];
            for (int i = 0; i < streamStrs.Length; i++)
            {
                SimulcastStream stream = streams[i];
                string[] streamIdStrs = new string[stream.Ids.Length];
                for (int j = 0; j < streamIdStrs.Length; j++)
                {
                    SimulcastStreamId streamId = stream.Ids[j];
                    if (streamId.Paused)
                    {
                        streamIdStrs[j] = string.Format("~{0}", streamId.Id);
                    }
                    else
                    {
                        streamIdStrs[j] = streamId.Id;
                    }
                }
                streamStrs[i] = string.Join(",", streamIdStrs);
            }
            string s = string.Join(";", streamStrs);
            // Any other version writes no prefix, including -1 from parsing an unprefixed list and
            // 0 on an instance built by the public constructors.
            if (draftVersion == 2 || draftVersion == 3)
            {
                s = "rid=" + s;
            }
            return s;
        }

        private static SimulcastStream[] StreamsFromString(string streamsString, out int draftVersion)
        {
            draftVersion = -1;
            // A "rid=" prefix marks version 3 and is stripped before splitting, while no prefix
            // leaves the version at -1. A "pt=" prefix is refused with an exception.
            if (streamsString.StartsWith("rid="))
            {
                draftVersion = 3;
                streamsString = streamsString.Substring("rid=".Length);
            }
            else if (streamsString.StartsWith("pt="))
            {
                throw new Exception("Draft version 03 'pt=' parsing is not supported.");
            }

            // Reverses StreamsToString: ';' splits streams and ',' splits ids. A leading '~' sets
            // Paused and is removed from the id, so "a,~b;c" parses to two streams holding two ids
            // and one id.
            string[] streamStrs = streamsString.Split(';');
            SimulcastStream[] streams = new SimulcastStream[streamStrs.Length];
            for (int i = 0; i < streams.Length; i++)
            {
                string[] streamIdStrs = streamStrs[i].Split(',');
                SimulcastStreamId[] streamIds = new SimulcastStreamId[streamIdStrs.Length];
                for (int j = 0; j < streamIds.Length; j++)
                {
                    string streamIdStr = streamIdStrs[j];
                    if (streamIdStr.StartsWith("~"))
                    {
                        streamIds[j] = new SimulcastStreamId(streamIdStr.Substring(1), true);
                    }
                    else
                    {
                        streamIds[j] = new SimulcastStreamId(streamIdStr);
                    }
                }
                streams[i] = new SimulcastStream(streamIds);
            }
            return streams;
        }

        /// <summary>
        /// The preferred draft version to encode server with.
        /// </summary>
        public int DraftVersion
        {
            get;
            set;
        }

        /// <summary>
        /// The first simulcast stream description.
        /// </summary>
        public SimulcastStreamDescription Description1
        {
            get;
            private set;
        }

        /// <summary>
        /// The second simulcast stream description.
        /// </summary>
        public SimulcastStreamDescription Description2
        {
            get;
            private set;
        }

        /// <summary>
        /// The send simulcast stream description.
        /// </summary>
        public SimulcastStreamDescription SendDescription
        {
            get
            {
                return GetDescription(SimulcastDirection.Send);
            }
        }

        /// <summary>
        /// The receive simulcast stream description.
        /// </summary>
        public SimulcastStreamDescription ReceiveDescription
        {
            get
            {
                return GetDescription(SimulcastDirection.Receive);
            }
        }

        /// <summary>
        /// Checks Description1 first, then Description2. The constructor guarantees their
        /// directions differ, and null is returned when neither matches the requested direction.
        /// </summary>
        private SimulcastStreamDescription GetDescription(string direction)
        {
            if (Description1 != null && Description1.Direction == direction)
            {
                return Description1;
            }
            if (Description2 != null && Description2.Direction == direction)
            {
                return Description2;
            }

            return null;
        }
    }
}
