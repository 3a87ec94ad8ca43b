/*
 * Holds one outgoing payload with its stream and delivery options, plus optional success and
 * failure callbacks that can be set from outside but only invoked through the two Raise methods.
 */
using System;

namespace VALMEBEX.IceLink.Sctp
{
    internal class Message
    {
        public Action0 OnSuccess { private get; set; }
        public Action1<Exception> OnFailure { private get; set; }
        public DataBuffer Payload { get; set; }
        public long PayloadType { get; set; }
        public bool Unordered { get; set; }
        public int StreamId { get; internal set; }

        public Message(DataBuffer payload, int streamId)
        {
            Payload = payload;
            StreamId = streamId;
        }

        internal void RaiseSuccess()
        {
            // Copied to a local first so the null test and the call see the same delegate.
            var ev = OnSuccess;
            if(ev != null)
            {
                ev();
            }
        }

        internal void RaiseFailure(Exception exception)
        {
            var ev = OnFailure;
            if(ev != null)
            {
                ev(exception);
            }
        }
    }
}
