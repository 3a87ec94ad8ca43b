/*
 * Holds the elements of an RTP header extension block, at most one per element type, and reads and
 * writes the block. Writing puts an optional 4-byte header with the id bytes and a length in
 * 32-bit words, then each element's bytes, then zero padding to a 32-bit boundary. Parsing reads
 * the form and length from that header, then ParsePayload walks the elements through
 * HeaderExtensionElement.ParseBytes, using the registry to map ids to types. The element
 * dictionary is guarded by _Lock, and readers get copies.
 */
using System;

namespace VALMEBEX.IceLink.Rtp
{
    internal class HeaderExtension
        : IRtpHeaderExtension
    {
        /// <summary>
        /// Guards _HeaderExtensionElements against concurrent reads and writes through the typed
        /// properties.
        /// </summary>
        private object _Lock;
        /// <summary>
        /// Built on the first read of Id from Form and AppBits, which are set only in the
        /// constructor, so the cached bytes stay valid.
        /// </summary>
        private byte[] _Id;
        /// <summary>
        /// Keyed by the type's string name, so setting an element of a type replaces any earlier
        /// one of that type.
        /// </summary>
        private System.Collections.Generic.Dictionary<string, HeaderExtensionElement> _HeaderExtensionElements = new System.Collections.Generic.Dictionary<string, HeaderExtensionElement>();
        #region Properties
        public HeaderExtensionForm Form
        {
            get;
            private set;
        }

        /// <summary>
        /// Returns a copy taken under the lock, so callers can iterate without holding it; its
        /// order, which follows the dictionary's enumeration, is the order elements are written.
        /// </summary>
        public HeaderExtensionElement[] HeaderExtensionElements
        {
            get
            {
                var elements = new System.Collections.Generic.List<HeaderExtensionElement>();
                lock (_Lock)
                {
                    elements.AddRange(_HeaderExtensionElements.Values);
                }
                return elements.ToArray();
            }
        }

        public HeaderAbsSendTime AbsSendTime
        {
            get
            {
                return GetHeaderExtension(HeaderExtensionType.AbsSendTime) as HeaderAbsSendTime;
            }
            set
            {
                SetHeaderExtension(HeaderExtensionType.AbsSendTime, value);
            }
        }

        public HeaderSdesMid SdesMid
        {
            get
            {
                return GetHeaderExtension(HeaderExtensionType.SdesMid) as HeaderSdesMid;
            }
            set
            {
                SetHeaderExtension(HeaderExtensionType.SdesMid, value);
            }
        }

        public HeaderSdesRtpStreamId SdesRtpStreamId
        {
            get
            {
                return GetHeaderExtension(HeaderExtensionType.SdesRtpStreamId) as HeaderSdesRtpStreamId;
            }
            set
            {
                SetHeaderExtension(HeaderExtensionType.SdesRtpStreamId, value);
            }
        }

        public HeaderSdesRepairedRtpStreamId SdesRepairedRtpStreamId
        {
            get
            {
                return GetHeaderExtension(HeaderExtensionType.SdesRepairedRtpStreamId) as HeaderSdesRepairedRtpStreamId;
            }
            set
            {
                SetHeaderExtension(HeaderExtensionType.SdesRepairedRtpStreamId, value);
            }
        }

        /// <summary>
        /// Returns null when no element of that type is stored; the typed properties cast with as,
        /// so an element of another class also reads as null.
        /// </summary>
        private HeaderExtensionElement GetHeaderExtension(HeaderExtensionType type)
        {
            HeaderExtensionElement element = null;
            lock (_Lock)
            {
                _HeaderExtensionElements.TryGetValue(type.ToString(), out element);
            }
            return element;
        }

        /// <summary>
        /// Assigning null through a typed property removes that type's element.
        /// </summary>
        private void SetHeaderExtension(HeaderExtensionType type, HeaderExtensionElement element)
        {
            lock (_Lock)
            {
                if (element == null)
                {
                    _HeaderExtensionElements.Remove(type.ToString());
                }
                else
                {
                    _HeaderExtensionElements[type.ToString()] = element;
                }
            }
        }

        public int ExtensionElementCount
        {
            get
            {
                lock (_Lock)
                {
                    return _HeaderExtensionElements.Count;
                }
            }
        }

        /// <summary>
        /// Used only in the two-byte form, as the second id byte.
        /// </summary>
        public int AppBits
        {
            get;
            private set;
        }

        /// <summary>
        /// Gets the RTP header extension id.
        /// </summary>
        /// <value>
        /// The RTP header extension id.
        /// </value>
        /// <remarks>
        /// This will be BE DE if the HeaderExtensionForm is OneByte and
        /// 10 and the AppBit(s) if it is TwoByte. 
        /// </remarks>
        public byte[] Id
        {
            get
            {
                if(_Id == null)
                {
                    if(Form == HeaderExtensionForm.OneByte)
                    {
                        _Id = Binary.ToBytes16(0xBEDE, false);
                    }
                    else
                    {
                        // 0x10 as the first byte marks the two-byte form, which is what ParseBytes
                        // tests for.
                        _Id = new byte[] { 0x10, (byte)AppBits };
                    }
                }
                return _Id;
            }

        }
        #endregion 

        #region Constructors

        /// <summary>
        /// Uses 0 for the app bits.
        /// </summary>
        public HeaderExtension(HeaderExtensionForm form, HeaderExtensionElement[] elements)
            :this(form, elements, 0)
        {

        }

        public HeaderExtension(HeaderExtensionForm form, HeaderExtensionElement[] elements, int appBits)
        {
            _Lock = new object();
            Form = form;
            // If the array holds two elements of the same type, the later one wins.
            foreach (var src in elements)
            {
                _HeaderExtensionElements[src.Type.ToString()] = src;
            }
            AppBits = appBits;
        }

        #endregion

        /// <summary>
        /// Writes the whole block, header included, into a pooled buffer that starts at 8 bytes.
        /// </summary>
        internal DataBuffer GetData()
        {
            var databuffer = DataBufferPool.Instance.Take(8);
            FillBytes(this, databuffer, 0, true);
            return databuffer;
        }

        /// <summary>
        /// Writes only the elements and padding at offset, without the 4-byte header.
        /// </summary>
        public void FillBuffer(DataBuffer buffer, int offset)
        {
            FillBytes(this, buffer, offset, false);
        }

        private static void FillBytes(HeaderExtension extension, DataBuffer buffer, int offset, bool includeHeader)
        {
            /* Header extension are optional and elements can also be optional, so will need to put this 
             * completely in a separate packets / data */
            int written = 0;
            // The header's id bytes go first, and the length field at offset + 2 is filled after
            // the elements.
            if (includeHeader)
            {
                written = 4;
                buffer.WriteBytes(extension.Id, offset);
            }
            var elements = extension.HeaderExtensionElements;
            
            // Each element writes at the running offset and reports its own byte count, which
            // moves the offset.
            foreach (var rtpHeaderExtension in elements)
            {
                int bytesWritten = 0;
                rtpHeaderExtension.FillBytes(buffer, offset + written, out bytesWritten);
                written += bytesWritten;
            }
            if(includeHeader)
            {
                // Rounds the element bytes after the 4-byte header up to whole 32-bit words; e.g.
                // written 9 gives 2.
                int additionalLength = (int)MathAssistant.Ceil((float)(written - 4) / 4);
                // The length can only be written now, once every element's size is known.
                buffer.Write16(additionalLength, offset + 2);
            }
            {
                // Pads the written size to a multiple of 4: 9 gives padding 3 and ends at 12,
                // while 8 gives 4, reset to 0. The 4 header bytes do not change the remainder.
                var padding = 4 - written % 4;
                if (padding == 4)
                {
                    padding = 0;
                }
                for (var i = 0; i < padding; i++)
                {
                    buffer.Write8(0, offset + written);
                    written++;
                }
            }
        }

        /// <summary>
        /// Gets the header extension length in 32bit words.
        /// </summary>
        /// <value>
        /// The header extension length in 32bit words.
        /// </value>
        public int Length
        {
            get
            {
                // Sums element lengths and rounds up to whole words, without the 4-byte header; a
                // single 4-byte abs-send-time element gives 1.
                var veles = HeaderExtensionElements;
                if (veles == null)
                {
                    return 0;
                }
                int length = 0;
                foreach (var rtpHeaderExtension in veles)
                {
                    length += rtpHeaderExtension.Length;
                }
                length = (int)MathAssistant.Ceil((float)length / 4);
                return length;
            }
        }

        internal static HeaderExtension ParseBytes(DataBuffer bytes, HeaderExtensionRegistry registry)
        {
            // Only a first byte of 0x10 selects the two-byte form and reads app bits from the
            // second byte; any other value is read as the one-byte form.
            var bits = bytes.Read8(0);
            var form = HeaderExtensionForm.OneByte;
            int appBits = 0;
            if (bits == 0x10)
            {
                form = HeaderExtensionForm.TwoByte;
                appBits = bytes.Read8(1);
            }
            // The length field counts 32-bit words, so multiplying by 4 gives the payload bytes
            // after the 4-byte header.
            var len = bytes.Read16(2) * 4;
            return ParsePayload(bytes.Subset(4, len), registry, form, appBits);
        }

        internal static HeaderExtension ParsePayload(DataBuffer payload, HeaderExtensionRegistry registry, HeaderExtensionForm form, int appBits)
        {
            var index = 0;
            var src = new System.Collections.Generic.List<HeaderExtensionElement>();
            HeaderExtensionElement vel = null;

            // Each step advances by the bytes the element parser consumed; padding bytes return
            // null and are skipped one byte at a time.
            while (index < payload.Length)
            {
                int bytesRead = 0;
                vel = HeaderExtensionElement.ParseBytes(payload, index, form, registry, out bytesRead);
                if (vel != null)
                {
                    src.Add(vel);
                }
                index = index + bytesRead;
            }
            return new HeaderExtension(form, src.ToArray(), appBits);
        }

        /// <summary>
        /// The raw extension already carries the form and app bits, so only the payload is parsed.
        /// </summary>
        internal static HeaderExtension ParseRawHeaderExtension(RawHeaderExtension rawHeaderExtension, HeaderExtensionRegistry registry)
        {
            var extension = HeaderExtension.ParsePayload(DataBuffer.Wrap(rawHeaderExtension.Payload), registry, rawHeaderExtension.Form, rawHeaderExtension.AppBits);
            return extension;
        }
    }
}
