/*
 * Abstract base for one element of an RTP header extension, with its type, form, id and byte
 * length. ParseBytes reads an element's id, a 4-bit nibble in the one-byte form or a full byte in
 * the two-byte form. It asks the registry which type that id is registered for and hands the
 * buffer to that type's parser, which reports the bytes it consumed.
 */
using System;

namespace VALMEBEX.IceLink.Rtp
{
    /// <summary>
    /// https://tools.ietf.org/html/rfc5285
    /// </summary>
    internal abstract class HeaderExtensionElement
    {
        internal abstract void FillBytes(DataBuffer buffer, int offset, out int bytesWritten);

        public HeaderExtensionType Type
        {
            get;
            protected set;
        }
        public HeaderExtensionForm Form
        {
            get;
            protected set;
        }
        /// <summary>
        /// The 4 bits of the id. (Not the id in the extended header!)
        /// </summary>
        public int Id
        {
            get;
            set;
        }

        /// <summary>
        /// Defaults to one byte; HeaderAbsSendTime overrides this with 4.
        /// </summary>
        public virtual int Length
        {
            get
            {
                return 1;
            }
        }

        internal static  HeaderExtensionElement ParseBytes(DataBuffer buf, int offset, HeaderExtensionForm form, HeaderExtensionRegistry registry, out int bytesRead)
        {
            var id = form == HeaderExtensionForm.OneByte ? buf.Read4(offset, 0) : buf.Read8(offset);
            // An id of 0 is padding: one byte is consumed and null is returned so ParsePayload
            // skips it.
            if(id == 0)
            {
                bytesRead = 1;
                return null;
            }
            var type = registry.RegisteredTypeForRtpHeaderExtensionId(id);
            switch (type)
            {
                case HeaderExtensionType.AbsSendTime:
                    return HeaderAbsSendTime.ParseBytes(buf, offset, form, out bytesRead);
                case HeaderExtensionType.SdesMid:
                    return HeaderSdesMid.ParseBytes(buf, offset, out bytesRead, form);
                case HeaderExtensionType.SdesRtpStreamId:
                    return HeaderSdesRtpStreamId.ParseBytes(buf, offset, form, out bytesRead);
                case HeaderExtensionType.SdesRepairedRtpStreamId:
                    return HeaderSdesRepairedRtpStreamId.ParseBytes(buf, offset, form, out bytesRead);
                // Ids the registry maps to Unknown are parsed generically; any other type not
                // listed here throws.
                case HeaderExtensionType.Unknown:
                    return UnknownHeaderExtensionElement.ParseBytes(buf, offset, form, out bytesRead);
                default:
                    throw new Exception(String.Format("Error parsing an RTP Header Extension element of type {0}.", type.ToString()));
            }
        }
    }
}
