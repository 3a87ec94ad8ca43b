/*
 * Wraps one RTP header extension as its raw id bytes and payload, working out the form from the id
 * and writing only the payload back out.
 */
namespace VALMEBEX.IceLink.Rtp
{
    internal class RawHeaderExtension : IRtpHeaderExtension
    {
        public byte[] Payload { get; private set; }

        public byte[] Id { get; private set; }

        public HeaderExtensionForm Form { get; private set; }

        public int AppBits { get; private set; }

        public int Length
        {
            get
            {
                // Integer division by 4, so a 10-byte payload reports 2.
                return Payload.Length / 4;
            }
        }
        public RawHeaderExtension(byte[] id, byte[] payload)
        {
            Id = id;
            Payload = payload;
            // A first id byte of 16 selects the two-byte form and takes the second id byte as
            // AppBits; any other value gives the one-byte form with AppBits 0.
            if (id[0] == 16)
            {
                Form = HeaderExtensionForm.TwoByte;
                AppBits = id[1];
            }
            else
            {
                Form = HeaderExtensionForm.OneByte;
                AppBits = 0;
            }
        }

        public void FillBuffer(DataBuffer buffer, int offset)
        {   
            buffer.WriteBytes(Payload, offset);
        }
    }
}
