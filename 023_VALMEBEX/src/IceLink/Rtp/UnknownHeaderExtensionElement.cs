/*
 * Keeps an RTP header extension element whose id has no registered type, storing its raw payload
 * so it can be written back unchanged. ParseBytes reads the one-byte or two-byte header form,
 * checks bounds and builds the element; FillBytes writes it again in the same form.
 */
using System;
using System.Linq;

namespace VALMEBEX.IceLink.Rtp
{
    internal class UnknownHeaderExtensionElement : HeaderExtensionElement
    {
        private int _Length;

        internal override void FillBytes(DataBuffer buffer, int offset, out int bytesWritten)
        {
            // The one-byte form stores length minus one in four bits, so payloads span 1 to 16
            // bytes.
            if (Form == HeaderExtensionForm.OneByte)
            {
                buffer.Write4(Id, offset, 0);
                buffer.Write4(_Length - 1, offset, 4);
            }
            else
            {
                buffer.Write8(Id, offset);
                buffer.Write8(_Length, offset + 1);
            }
            int headerBytes = (Form == HeaderExtensionForm.OneByte) ? 1 : 2;
            for (int i = 0; i < Payload.Length; i++)
            {
                buffer.Write8(Payload.Read8(i), offset + headerBytes + i);
            }
            // This includes the header bytes, not just the payload.
            bytesWritten = Length;
        }

        public static UnknownHeaderExtensionElement ParseBytes(DataBuffer buf, int offset, HeaderExtensionForm form, out int bytesRead)
        {
            int headerBytes = form == HeaderExtensionForm.OneByte ? 1 : 2;
            int id = form == HeaderExtensionForm.OneByte ? buf.Read4(offset, 0) : buf.Read8(offset);
            // For example, a one-byte length field of 3 means a 4-byte payload.
            int len = form == HeaderExtensionForm.OneByte ? buf.Read4(offset, 4) + 1 : buf.Read8(offset + 1);            
            // Rejects payloads that run past the buffer end.
            if (offset < 0 || len < 0 || offset + headerBytes + len > buf.Length)
            {
                throw new Exception(String.Format("RTP header extension element length {0} exceeds the available data.", len.ToString()));
            }
            UnknownHeaderExtensionElement element = new UnknownHeaderExtensionElement(form, id, len, buf.Subset(offset + headerBytes, len));

            Log.Debug(String.Format("RTP Header Extension processing: encountered not registered RTP extension header type {0}.", id.ToString()));

            // Equals Length: a 4-byte one-byte-form payload yields 5.
            bytesRead = (headerBytes == 1) ? len + 1 : len + 2;
            return element;
        }

        public DataBuffer Payload { get; private set; }

        public UnknownHeaderExtensionElement(HeaderExtensionForm form, int id, int length, DataBuffer payload)
        {
            Type = HeaderExtensionType.Unknown;
            Id = id;
            Form = form;
            _Length = length;
            Payload = payload;
        }

        /// <summary>
        /// Adds the header bytes to the payload length, so it matches bytesRead.
        /// </summary>
        public override int Length
        {
            get { return _Length + ((Form == HeaderExtensionForm.OneByte) ? 1 : 2); }
        }
    }
}
