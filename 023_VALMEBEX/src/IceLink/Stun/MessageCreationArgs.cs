/*
 * Message type and transaction ID handed to a STUN message creation delegate; only the constructor
 * sets them, and the array is kept as given.
 */
namespace VALMEBEX.IceLink.Stun
{
    internal class MessageCreationArgs
    {
        public MessageType MessageType
        {
            get;
            private set;
        }

        public byte[] TransactionId
        {
            get;
            private set;
        }

        public MessageCreationArgs(MessageType messageType, byte[] transactionId)
        {
            this.MessageType = messageType;
            TransactionId = transactionId;
        }
    }
}
