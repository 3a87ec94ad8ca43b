/*
 * Pairs a STUN method byte with the delegate that builds a Message from MessageCreationArgs; both
 * properties stay publicly settable.
 */
namespace VALMEBEX.IceLink.Stun
{
    internal class MessageRegistration
    {
        public byte Method { get; set; }
        public Function1<MessageCreationArgs, Message> CreationDelegate { get; set; }

        public MessageRegistration(byte method, Function1<MessageCreationArgs, Message> creationDelegate)
        {
            Method = method;
            CreationDelegate = creationDelegate;
        }
    }
}
