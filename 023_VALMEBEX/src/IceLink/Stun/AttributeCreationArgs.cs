/*
 * Raw inputs for a STUN attribute creation delegate: the attribute's value bytes, the transaction
 * ID and the whole message's bytes. Only the constructor sets them, and the arrays are stored as
 * given, not copied.
 */
namespace VALMEBEX.IceLink.Stun
{
    internal class AttributeCreationArgs
    {
        public byte[] ValueBytes
        {
            get;
            private set;
        }

        public byte[] TransactionId
        {
            get;
            private set;
        }

        public byte[] MessageBytes
        {
            get;
            private set;
        }

        public AttributeCreationArgs(byte[] valueBytes, byte[] transactionId, byte[] messageBytes)
        {
            ValueBytes = valueBytes;
            TransactionId = transactionId;
            MessageBytes = messageBytes;
        }
    }
}
