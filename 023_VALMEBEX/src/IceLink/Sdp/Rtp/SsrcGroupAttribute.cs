/*
 * Models an RTP SSRC group attribute as a semantics token followed by space-separated
 * synchronization source numbers. The public constructor requires non-empty semantics and a
 * non-null array, while FromAttributeValue fills the same properties through the private
 * constructor without those checks. GetAttributeValue writes them back in the same order.
 */
using System;
using System.Linq;
using System.Text;

namespace VALMEBEX.IceLink.Sdp.Rtp
{
    /// <summary>
    /// A class for parsing and encoding RTP SSRC group attributes (a=ssrc-group of RFC 5576).
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class SsrcGroupAttribute : Attribute
    {
        /// <summary>
        /// Create an RTP SSRC group attribute.
        /// </summary>
        /// <param name="semantics">The semantics.</param>
        /// <param name="synchronizationSources">The synchronization sources.</param>
        public SsrcGroupAttribute(string semantics, long[] synchronizationSources)
            : this()
        {
            // IsNullOrEmpty rejects "" as well as null. An empty synchronizationSources array is
            // allowed and encodes as the semantics alone.
            if (string.IsNullOrEmpty(semantics))
            {
                throw new Exception("semantics cannot be null.");
            }
            if (synchronizationSources == null)
            {
                throw new Exception("synchronizationSources cannot be null.");
            }

            Semantics = semantics;
            SynchronizationSources = synchronizationSources;
        }

        private SsrcGroupAttribute()
        {
            AttributeType = AttributeType.RtpSsrcGroupAttribute;
            MultiplexingCategory = AttributeCategory.Normal;
        }

        /// <summary>
        /// Parse from attribute value.
        /// </summary>
        /// <param name="value">The attribute value.</param>
        /// <returns></returns>
        public static new SsrcGroupAttribute FromAttributeValue(string value)
        {
            // The semantics token must be followed by a space. With none, IndexOf gives -1 and
            // Substring throws.
            int index = value.IndexOf(" ");
            string semantics = value.Substring(0, index);
            value = value.Substring(index + 1);
            // Each remaining space-separated token becomes one entry, in order; for example, "FID
            // 1111 2222" yields semantics "FID" and sources {1111, 2222}.
            string[] synchronizationSourceStrs = value.Split(' ');
            long[] synchronizationSources = new long[synchronizationSourceStrs.Length];
            for (int i = 0; i < synchronizationSources.Length; i++)
            {
                synchronizationSources[i] = ParseAssistant.ParseLongValue(synchronizationSourceStrs[i]);
            }
            return new SsrcGroupAttribute()
            {
                Semantics = semantics,
                SynchronizationSources = synchronizationSources
            };
        }

        /// <summary>
        /// Get attribute value.
        /// </summary>
        /// <returns></returns>
        protected override string GetAttributeValue()
        {
            StringBuilder builder = new StringBuilder();
            builder.Append(Semantics);
            // Each source is preceded by a space, so the example re-encodes to "FID 1111 2222".
            foreach (long synchronizationSource in SynchronizationSources)
            {
                builder.Append(" ");
                builder.Append(synchronizationSource.ToString());
            }
            return builder.ToString();
        }

        /// <summary>
        /// The semantics.
        /// </summary>
        public string Semantics
        {
            get;
            private set;
        }

        /// <summary>
        /// The synchronization sources.
        /// </summary>
        public long[] SynchronizationSources
        {
            get;
            private set;
        }
    }
}
