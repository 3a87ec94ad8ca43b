/*
 * The base for STUN Binding messages. It fixes Method to the Binding method and takes the message
 * type and transaction id from each subclass through its constructor.
 */
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Stun
{
    [ComVisible(true)]
    public abstract class BindingMessage : Message
    {
        public override int Method
        {
            get
            {
                return Message.BindingMethod;
            }
        }

        public BindingMessage(MessageType messageType, DataBuffer transactionId)
            : base(messageType, transactionId)
        {
        }
    }
}
