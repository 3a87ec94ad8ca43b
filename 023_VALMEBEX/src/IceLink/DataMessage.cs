/*
 * Serializes and parses a versioned data message. The message has a 4-byte fixed header, a list of
 * typed header elements, and a payload that is either a UTF-8 string or raw bytes. Each option
 * property keeps at most one element of its type in the shared element list, and GetBytes writes
 * that list in order after the fixed header. ParseBytes reverses the layout: it checks the
 * version, walks the elements up to the declared header length, then builds a message from the
 * remaining bytes and attaches the parsed elements.
 */
using System;
using System.Collections.Generic;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Represents an MCU data message.
    /// </summary>
    internal class DataMessage
    {
        # region Private Fields

        private static ILog _log = Log.GetLogger(typeof(DataMessage));

        /// <summary>
        /// Header elements in the order they are written to and read from the wire; the option
        /// setters below keep one element per type.
        /// </summary>
        private List<DataMessageHeader.Element> _Elements = new List<DataMessageHeader.Element>();

        /// <summary>
        /// Returned by the numeric option getters when no element of that type is present.
        /// </summary>
        internal const int IntUnset = -1;

        # endregion

        # region Internal Properties

        /// <summary>
        /// Always 1, the same value GetBytes writes and ParseBytes requires.
        /// </summary>
        internal int Version
        {
            get { return 1; }
        }

        # endregion

        # region Public Properties

        /// <summary>
        /// Data string.
        /// </summary>
        public string DataString
        {
            get;
            private set;
        }
        /// <summary>
        /// Data bytes.
        /// </summary>
        public DataBuffer DataBytes
        {
            get;
            private set;
        }

        # endregion

        # region Internal Properties

        internal DataMessageHeader.Element[] Elements
        {
            // Returns a copy, so the option setters can remove from _Elements while iterating it.
            get { return _Elements.ToArray(); }
            // Appends rather than replaces; a null array leaves the list unchanged.
            set { if (value != null) { _Elements.AddRange(value); } }
        }

        /// <summary>
        /// Recipient connections have at most N milliseconds to receive this message. Connection delays can exceed this time
        /// of course, but will mark delivery as failed when exceeded.
        /// </summary>
        internal long TimeToLive
        {
            get
            {
                // The first TimeToLive element found is used; with none, IntUnset (-1) is
                // returned.
                foreach (var element in Elements)
                {
                    if (element.Type == DataMessageHeader.Type.TimeToLive)
                        return ((DataMessageHeader.TimeToLiveElement)element).TimeToLive;
                }
                return IntUnset;
            }
            set
            {
                // Any earlier TimeToLive element is removed before the new one is appended, so the
                // element moves to the end of the list and of the written header.
                foreach (var element in Elements)
                {
                    if (element.Type == DataMessageHeader.Type.TimeToLive)
                        _Elements.Remove(element);
                }
                _Elements.Add(new DataMessageHeader.TimeToLiveElement(value));
            }
        }

        /// <summary>
        /// The local connection client should accept this message if the remote connection id matches their specified remote
        /// connection id. If a value of `null` is specified, clients will accept the message regardless of the remote connection id.
        /// </summary>
        internal string RemoteConnectionId
        {
            get
            {
                foreach (var element in Elements)
                {
                    if (element.Type == DataMessageHeader.Type.ConnectionId)
                        return ((DataMessageHeader.ConnectionIdElement)element).ConnectionId;
                }
                return null;
            }
            set
            {
                // Same replace-then-append pattern; a null value still adds a ConnectionId element
                // rather than removing it.
                foreach (var element in Elements)
                {
                    if (element.Type == DataMessageHeader.Type.ConnectionId)
                        _Elements.Remove(element);
                }
                _Elements.Add(new DataMessageHeader.ConnectionIdElement(value));
            }
        }

        /// <summary>
        /// In the event a recipient does not acknowledge receipt of the message, the number of times senders will attempt
        /// to retransmit the message, in addition to the initial transmission.
        /// </summary>
        internal int NumberOfRetransmissions
        {
            get
            {
                foreach (var element in Elements)
                {
                    if (element.Type == DataMessageHeader.Type.DeliveryAttempts)
                        return ((DataMessageHeader.DeliveryAttemptsElement)element).DeliveryAttempts;
                }
                return IntUnset;
            }
            set
            {
                foreach (var element in Elements)
                {
                    if (element.Type == DataMessageHeader.Type.DeliveryAttempts)
                        _Elements.Remove(element);
                }
                _Elements.Add(new DataMessageHeader.DeliveryAttemptsElement(value));
            }
        }

        # endregion

        # region Constructors

        /// <summary>
        /// Each constructor sets just one payload and leaves the other null, which decides the
        /// payload type GetBytes writes.
        /// </summary>
        public DataMessage(string messageString)
        {
            DataString = messageString;
        }

        public DataMessage(DataBuffer messageBytes)
        {
            DataBytes = messageBytes;
        }

        # endregion

        # region Internal Methods

        /// <summary>
        /// Byte 0 carries the version at bit offset 0 and the payload type at bit offset 4, byte 1
        /// is a zero reserved byte, bytes 2-3 hold the header length, then the elements and the
        /// payload follow.
        /// </summary>
        internal DataBuffer GetBytes()
        {
            // Sum up header length and message length.
            int totalLength = 4;
            // Header length counts the 4 fixed bytes plus every element, e.g. one 8-byte element
            // gives 12, and with a 2-byte string payload the total is 14.
            int argsLength = 4;
            byte[] utf8Bytes = null;

            if (DataBytes != null)
            {
                totalLength += DataBytes.Length;
            }
            else if (DataString != null)
            {
                // Encoded once so the same bytes both size the buffer and are written as the
                // payload.
                utf8Bytes = Utf8.Encode(DataString);
                totalLength += utf8Bytes.Length;
            }

            foreach (var element in Elements)
            {
                totalLength += element.Length;
                argsLength += element.Length;
            }

            DataBuffer buffer = null;
            // The buffer comes from the shared pool when pooling is supported, otherwise it is
            // freshly allocated at totalLength.
            if (DataBufferPool.IsSupported)
            {
                buffer = DataBufferPool.Instance.Take(totalLength);
            }
            else
            {
                buffer = DataBuffer.Allocate(totalLength);
            }

            // Write version.
            buffer.Write4(1 /* version */, 0, 0);

            // Write type.
            if (DataString != null)
                buffer.Write4(1 /* string */, 0, 4);
            else if (DataBytes != null)
                buffer.Write4(0 /* raw */, 0, 4);

            // Write reserved.
            buffer.Write8(0, 1);

            // Write header length.
            buffer.Write16(argsLength, 2);

            // Write header.
            int pos = 4;
            // Elements start right after the fixed header, and pos ends at argsLength, where the
            // payload begins.
            for (int i = 0; i < Elements.Length; i++)
            {
                var result = Elements[i];
                int length = result.Length;
                buffer.Write(result.GetBytes(), pos);
                pos += length;
            }

            // Write message.
            if (utf8Bytes != null)
                buffer.WriteBytes(utf8Bytes, pos);
            else if (DataBytes != null)
                buffer.Write(DataBytes, pos);

            return buffer;
        }

        /// <summary>
        /// Returns null when the version is not 1, the elements overrun the declared header length,
        /// or the payload type is unknown.
        /// </summary>
        internal static DataMessage ParseBytes(DataBuffer buffer)
        {
            int version = buffer.Read4(0, 0);
            if (version != 1)
            {
                _log.Error(string.Format("Cannot parse Liveswitch Data Message of version {0}", version.ToString()));
                return null;
            }

            int type = buffer.Read4(0, 4);
            // The declared header length includes the 4 fixed bytes, so element data spans offsets
            // 4 up to length.
            int length = buffer.Read16(2);
            int curLength = 0;

            List<DataMessageHeader.Element> headerElements = null;
            if (length > 0)
            {
                headerElements = new List<DataMessageHeader.Element>();
                int elementLength = -1;
                DataMessageHeader.Element result = null;
                // Loops while element bytes remain past the fixed header; with a declared length
                // of 4 no element is read and the message gets an empty element list.
                while ((curLength + 4) < length)
                {
                    result = DataMessageHeader.Element.ParseBytes(buffer, 4 + curLength, out elementLength);
                    curLength += elementLength;

                    // An element that ends past the declared header length makes the whole message
                    // unparseable.
                    if ((curLength + 4) > length)
                    {
                        _log.Error(string.Format("Could not parse Data Message. Header length declared to have {0} bytes, while {1} bytes of header length were read.",
                            length.ToString(), (curLength + 4).ToString()));
                        return null;
                    }

                    // Elements that parse to null are skipped, but their length has already
                    // advanced the read position.
                    if (result != null)
                    {
                        headerElements.Add(result);
                    }
                }
            }

            DataMessage message = null;
            switch (type)
            {
                case 0:
                    // The payload starts right after the header, at offset length.
                    message = new DataMessage(buffer.Subset(length));
                    break;
                case 1:
                    message = new DataMessage(buffer.ReadUtf8String(length));
                    break;
                default:
                    Log.Error(string.Format("Received a data message with an unknown payload {0}. Will not parse.", type.ToString()));
                    return null;
            }

            if (headerElements != null)
            {
                // Appended to the new message's empty list, keeping wire order.
                message.Elements = headerElements.ToArray();
            }

            return message;
        }

        # endregion
    }
}
