/*
 * A Binding response whose message type is success or error according to the flag, with the given
 * transaction id.
 */
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Stun
{
    [ComVisible(true)]
    public class BindingResponse : BindingMessage
    {
        public BindingResponse(DataBuffer transactionId, bool success)
            : base(success ? MessageType.SuccessResponse : MessageType.ErrorResponse, transactionId)
        {
        }
    }
}
