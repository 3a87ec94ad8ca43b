/*
 * A STUN Binding message of indication type with a newly generated transaction id.
 */
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Stun
{
    [ComVisible(true)]
    public class BindingIndication : BindingMessage
    {
        public BindingIndication()
            : base(MessageType.Indication, Message.GenerateTransactionId())
        {
        }
    }
}
