using System;

namespace VALMEBEX.IceLink.Stun
{
    /// <summary>
    /// Represents a STUN transaction transmit counter attribute.
    /// </summary>
#if !SILVERLIGHT
    [System.Runtime.InteropServices.ComVisible(true)]
#endif
    public class TransactionTransmitCounterAttribute : Attribute
    {
        /// <summary>
        /// Gets the type value.
        /// </summary>
        public override int TypeValue
        {
            get { return Attribute.TransactionTransmitCounterType; }
        }

        /// <summary>
        /// The number of requests sent.
        /// </summary>
        public int NumRequests
        {
            get;
            set;
        }

        /// <summary>
        /// The number of responses received.
        /// </summary>
        public int NumResponses
        {
            get;
            set;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="TransactionTransmitCounterAttribute"/> class.
        /// </summary>
        /// <param name="numRequests"></param>
        /// <param name="numResponses"></param>
        public TransactionTransmitCounterAttribute(int numRequests, int numResponses)
        {
            NumRequests = numRequests;
            NumResponses = numResponses;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="TransactionTransmitCounterAttribute"/> class.
        /// </summary>
        /// <param name="numRequests"></param>
        public TransactionTransmitCounterAttribute(int numRequests) : this(numRequests, 0)
        {
        }

        /// <summary>
        /// Creates an attribute using the specified buffer.
        /// </summary>
        /// <param name="buffer"></param>
        /// <param name="offset"></param>
        public static TransactionTransmitCounterAttribute ReadValueFrom(DataBuffer buffer, int offset)
        {
            // skip 2 reserved bytes
            var numRequests = buffer.Read8(offset + 2);
            var numResponses = buffer.Read8(offset + 3);
            return new TransactionTransmitCounterAttribute(numRequests, numResponses);
        }
        
        /// <summary>
        /// Gets the value length in bytes.
        /// </summary>
        protected override int GetValueLength()
        {
            return 4;
        }

        /// <summary>
        /// Writes the value to the buffer.
        /// </summary>
        /// <param name="buffer"></param>
        /// <param name="offset"></param>
        protected override void WriteValueTo(DataBuffer buffer, int offset)
        {
            buffer.Write16(0, offset); // reserved
            buffer.Write8(NumRequests, offset + 2);
            buffer.Write8(NumResponses, offset + 3);
        }

        /// <summary>
        /// Returns a friendly description of the attribute.
        /// </summary>
        public override string ToString()
        {
            if (NumResponses < 1)
            {
                return string.Format("TRANSACTION-TRANSMIT-COUNTER Requests: {0}", NumRequests.ToString());
            }
            else
            {
                return string.Format("TRANSACTION-TRANSMIT-COUNTER Requests: {0}, Responses: {1}", NumRequests.ToString(), NumResponses.ToString());
            }
        }
    }
}
