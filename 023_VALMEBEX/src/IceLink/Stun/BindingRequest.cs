/*
 * A Binding request message. The parameterless constructor generates a new transaction id; the
 * other constructor uses the one it is given.
 */
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Stun
{
    [ComVisible(true)]
    public class BindingRequest : BindingMessage
    {
        public BindingRequest()
            : this(Message.GenerateTransactionId())
        {
        }

        public BindingRequest(DataBuffer transactionId)
            : base(MessageType.Request, transactionId)
        {
        }
    }
}
