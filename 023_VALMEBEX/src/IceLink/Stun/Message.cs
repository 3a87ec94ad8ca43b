using System;
using System.Collections.Generic;
using System.Linq;
using VALMEBEX.IceLink.Stun.Ice;
using VALMEBEX.IceLink.Stun.Turn;

namespace VALMEBEX.IceLink.Stun
{
    /// <summary>
    /// Represents a STUN message.
    /// </summary>
#if !SILVERLIGHT
    [System.Runtime.InteropServices.ComVisible(true)]
#endif
    public abstract class Message
    {
        private const int HeaderSize = 20;

        /// <summary>
        /// The STUN method. See RFC 5389 Section 18.1.
        /// </summary>
        public abstract int Method { get; }

        /// <summary>
        /// Gets the binding method value.
        /// </summary>
        public static int BindingMethod
        {
            get { return 0x001; }
        }

        /// <summary>
        /// Gets the allocate method value.
        /// </summary>
        public static int AllocateMethod
        {
            get { return 0x003; }
        }

        /// <summary>
        /// Gets the refresh method value.
        /// </summary>
        public static int RefreshMethod
        {
            get { return 0x004; }
        }

        /// <summary>
        /// Gets the send method value.
        /// </summary>
        public static int SendMethod
        {
            get { return 0x006; }
        }

        /// <summary>
        /// Gets the data method value.
        /// </summary>
        public static int DataMethod
        {
            get { return 0x007; }
        }

        /// <summary>
        /// Gets the create permission method value.
        /// </summary>
        public static int CreatePermissionMethod
        {
            get { return 0x008; }
        }

        /// <summary>
        /// Gets the channel bind method value.
        /// </summary>
        public static int ChannelBindMethod
        {
            get { return 0x009; }
        }

        /// <summary>
        /// Gets the connect method value.
        /// </summary>
        public static int ConnectMethod
        {
            get { return 0x00A; }
        }

        /// <summary>
        /// Gets the connection bind method value.
        /// </summary>
        public static int ConnectionBindMethod
        {
            get { return 0x00B; }
        }

        /// <summary>
        /// Gets the connection attempt method value.
        /// </summary>
        public static int ConnectionAttemptMethod
        {
            get { return 0x00C; }
        }

        static Message()
        {
            MagicCookieBytes = new byte[]
            {
                0x21, 0x12,
                0xA4, 0x42
            };
        }

        /// <summary>
        /// Creates a message.
        /// </summary>
        /// <param name="method"></param>
        /// <param name="messageType"></param>
        /// <param name="transactionId"></param>
        public static Message CreateMessage(int method, MessageType messageType, DataBuffer transactionId)
        {
            if (method == Message.BindingMethod)
            {
                if (messageType == MessageType.Request)
                {
                    return new BindingRequest();
                }
                else if (messageType == MessageType.Indication)
                {
                    return new BindingIndication();
                }
                else if (messageType == MessageType.SuccessResponse)
                {
                    return new BindingResponse(transactionId, true);
                }
                else if (messageType == MessageType.ErrorResponse)
                {
                    return new BindingResponse(transactionId, false);
                }
            }
            else if (method == Message.AllocateMethod)
            {
                if (messageType == MessageType.Request)
                {
                    return new AllocateRequest();
                }
                else if (messageType == MessageType.SuccessResponse)
                {
                    return new AllocateResponse(transactionId, true);
                }
                else if (messageType == MessageType.ErrorResponse)
                {
                    return new AllocateResponse(transactionId, false);
                }
            }
            else if (method == Message.RefreshMethod)
            {
                if (messageType == MessageType.Request)
                {
                    return new RefreshRequest();
                }
                else if (messageType == MessageType.SuccessResponse)
                {
                    return new RefreshResponse(transactionId, true);
                }
                else if (messageType == MessageType.ErrorResponse)
                {
                    return new RefreshResponse(transactionId, false);
                }
            }
            else if (method == Message.SendMethod)
            {
                if (messageType == MessageType.Indication)
                {
                    return new SendIndication();
                }
            }
            else if (method == Message.DataMethod)
            {
                if (messageType == MessageType.Indication)
                {
                    return new DataIndication();
                }
            }
            else if (method == Message.CreatePermissionMethod)
            {
                if (messageType == MessageType.Request)
                {
                    return new CreatePermissionRequest();
                }
                else if (messageType == MessageType.SuccessResponse)
                {
                    return new CreatePermissionResponse(transactionId, true);
                }
                else if (messageType == MessageType.ErrorResponse)
                {
                    return new CreatePermissionResponse(transactionId, false);
                }
            }
            else if (method == Message.ChannelBindMethod)
            {
                if (messageType == MessageType.Request)
                {
                    return new ChannelBindRequest();
                }
                else if (messageType == MessageType.SuccessResponse)
                {
                    return new ChannelBindResponse(transactionId, true);
                }
                else if (messageType == MessageType.ErrorResponse)
                {
                    return new ChannelBindResponse(transactionId, false);
                }
            }
            else if (method == Message.ConnectMethod)
            {
                if (messageType == MessageType.Request)
                {
                    return new ConnectRequest();
                }
                else if (messageType == MessageType.SuccessResponse)
                {
                    return new ConnectResponse(transactionId, true);
                }
                else if (messageType == MessageType.ErrorResponse)
                {
                    return new ConnectResponse(transactionId, false);
                }
            }
            else if (method == Message.ConnectionBindMethod)
            {
            	if (messageType == MessageType.Request)
                {
                    return new ConnectionBindRequest();
                }
                else if (messageType == MessageType.SuccessResponse)
                {
                    return new ConnectionBindResponse(transactionId, true);
                }
                else if (messageType == MessageType.ErrorResponse)
                {
                    return new ConnectionBindResponse(transactionId, false);
                }
            }
            else if (method == Message.ConnectionAttemptMethod)
            {
            	if (messageType == MessageType.Indication)
                {
                    return new ConnectionAttemptIndication();
                }
            }
            return null;
        }

        /// <summary>
        /// The message type.
        /// </summary>
        public MessageType MessageType { get; private set; }

        /// <summary>
        /// Gets or sets the magic cookie bytes.
        /// </summary>
        /// <value>The magic cookie bytes.</value>
        public static byte[] MagicCookieBytes { get; private set;}

        /// <summary>
        /// Gets the magic cookie value.
        /// </summary>
        public static long MagicCookieValue { get { return 554869826; } } // 0x2112A442

        /// <summary>
        /// Gets or sets the message transaction identifier.
        /// </summary>
        /// <value>The message transaction identifier.</value>
        public DataBuffer TransactionId { get; private set; }

        private List<Attribute> AttributeList { get; set; }

        /// <summary>
        /// The list of message attributes.
        /// </summary>
        public Attribute[] Attributes
        {
            get { return AttributeList.ToArray(); }
        }

        #region Common Attributes

        /// <summary>
        /// Gets the alternate server.
        /// </summary>
        public AlternateServerAttribute GetAlternateServer()
        {
            return (AlternateServerAttribute)GetAttribute(Attribute.AlternateServerType);
        }

        /// <summary>
        /// Sets the alternate server.
        /// </summary>
        /// <param name="attribute"></param>
        public void SetAlternateServer(AlternateServerAttribute attribute)
        {
            SetAttribute(attribute);
        }

        /// <summary>
        /// Sets the transaction transmit counter.
        /// </summary>
        /// <param name="attribute"></param>
        public void SetTransactionTransmitCounter(TransactionTransmitCounterAttribute attribute)
        {
            SetAttribute(attribute);
        }

        /// <summary>
        /// Gets the transaction transmit counter.
        /// </summary>
        public TransactionTransmitCounterAttribute GetTransactionTransmitCounter()
        {
            return (TransactionTransmitCounterAttribute)GetAttribute(Attribute.TransactionTransmitCounterType);
        }

        /// <summary>
        /// Gets the error code.
        /// </summary>
        public ErrorCodeAttribute GetErrorCode()
        {
            return (ErrorCodeAttribute)GetAttribute(Attribute.ErrorCodeType);
        }

        /// <summary>
        /// Sets the error code.
        /// </summary>
        /// <param name="attribute"></param>
        public void SetErrorCode(ErrorCodeAttribute attribute)
        {
            SetAttribute(attribute);
        }

        /// <summary>
        /// Gets the fingerprint.
        /// </summary>
        public FingerprintAttribute GetFingerprint()
        {
            return (FingerprintAttribute)GetAttribute(Attribute.FingerprintType);
        }

        /// <summary>
        /// Sets the fingerprint.
        /// </summary>
        /// <param name="attribute"></param>
        public void SetFingerprint(FingerprintAttribute attribute)
        {
            SetAttribute(attribute);
        }

        /// <summary>
        /// Gets the mapped address.
        /// </summary>
        public MappedAddressAttribute GetMappedAddress()
        {
            return (MappedAddressAttribute)GetAttribute(Attribute.MappedAddressType);
        }

        /// <summary>
        /// Sets the mapped address.
        /// </summary>
        /// <param name="attribute"></param>
        public void SetMappedAddress(MappedAddressAttribute attribute)
        {
            SetAttribute(attribute);
        }

        /// <summary>
        /// Gets the message integrity.
        /// </summary>
        public MessageIntegrityAttribute GetMessageIntegrity()
        {
            return (MessageIntegrityAttribute)GetAttribute(Attribute.MessageIntegrityType);
        }

        /// <summary>
        /// Sets the message integrity.
        /// </summary>
        /// <param name="attribute"></param>
        public void SetMessageIntegrity(MessageIntegrityAttribute attribute)
        {
            SetAttribute(attribute);
        }

        /// <summary>
        /// Gets the nonce.
        /// </summary>
        public NonceAttribute GetNonce()
        {
            return (NonceAttribute)GetAttribute(Attribute.NonceType);
        }

        /// <summary>
        /// Sets the nonce.
        /// </summary>
        /// <param name="attribute"></param>
        public void SetNonce(NonceAttribute attribute)
        {
            SetAttribute(attribute);
        }

        /// <summary>
        /// Gets the realm.
        /// </summary>
        public RealmAttribute GetRealm()
        {
            return (RealmAttribute)GetAttribute(Attribute.RealmType);
        }

        /// <summary>
        /// Sets the realm.
        /// </summary>
        /// <param name="attribute"></param>
        public void SetRealm(RealmAttribute attribute)
        {
            SetAttribute(attribute);
        }

        /// <summary>
        /// Gets the software.
        /// </summary>
        public SoftwareAttribute GetSoftware()
        {
            return (SoftwareAttribute)GetAttribute(Attribute.SoftwareType);
        }

        /// <summary>
        /// Sets the software.
        /// </summary>
        /// <param name="attribute"></param>
        public void SetSoftware(SoftwareAttribute attribute)
        {
            SetAttribute(attribute);
        }

        /// <summary>
        /// Gets the unknown-attributes.
        /// </summary>
        public UnknownAttributesAttribute GetUnknownAttributes()
        {
            return (UnknownAttributesAttribute)GetAttribute(Attribute.UnknownAttributesType);
        }

        /// <summary>
        /// Sets the unknown-attributes.
        /// </summary>
        /// <param name="attribute"></param>
        public void SetUnknownAttributes(UnknownAttributesAttribute attribute)
        {
            SetAttribute(attribute);
        }

        /// <summary>
        /// Gets the username.
        /// </summary>
        public UsernameAttribute GetUsername()
        {
            return (UsernameAttribute)GetAttribute(Attribute.UsernameType);
        }

        /// <summary>
        /// Sets the username.
        /// </summary>
        /// <param name="attribute"></param>
        public void SetUsername(UsernameAttribute attribute)
        {
            SetAttribute(attribute);
        }

        /// <summary>
        /// Gets the XOR-mapped address.
        /// </summary>
        public XorMappedAddressAttribute GetXorMappedAddress()
        {
            return (XorMappedAddressAttribute)GetAttribute(Attribute.XorMappedAddressType);
        }

        /// <summary>
        /// Sets the XOR-mapped address.
        /// </summary>
        /// <param name="attribute"></param>
        public void SetXorMappedAddress(XorMappedAddressAttribute attribute)
        {
            SetAttribute(attribute);
        }

        #endregion

        #region ICE Attributes

        /// <summary>
        /// Gets the ICE controlled attribute.
        /// </summary>
        public ControlledAttribute GetIceControlled()
        {
            return (ControlledAttribute)GetAttribute(Attribute.ControlledType);
        }

        /// <summary>
        /// Sets the ICE controlled attribute.
        /// </summary>
        /// <param name="attribute"></param>
        public void SetIceControlled(ControlledAttribute attribute)
        {
            SetAttribute(attribute);
        }

        /// <summary>
        /// Gets the ICE controlling attribute.
        /// </summary>
        public ControllingAttribute GetIceControlling()
        {
            return (ControllingAttribute)GetAttribute(Attribute.ControllingType);
        }

        /// <summary>
        /// Sets the ICE controlling attribute.
        /// </summary>
        /// <param name="attribute"></param>
        public void SetIceControlling(ControllingAttribute attribute)
        {
            SetAttribute(attribute);
        }

        /// <summary>
        /// Gets the priority attribute.
        /// </summary>
        public PriorityAttribute GetPriority()
        {
            return (PriorityAttribute)GetAttribute(Attribute.PriorityType);
        }

        /// <summary>
        /// Sets the priority attribute.
        /// </summary>
        /// <param name="attribute"></param>
        public void SetPriority(PriorityAttribute attribute)
        {
            SetAttribute(attribute);
        }

        /// <summary>
        /// Gets the use-candidate attribute.
        /// </summary>
        public UseCandidateAttribute GetUseCandidate()
        {
            return (UseCandidateAttribute)GetAttribute(Attribute.UseCandidateType);
        }

        /// <summary>
        /// Sets the use-candidate attribute.
        /// </summary>
        /// <param name="attribute"></param>
        public void SetUseCandidate(UseCandidateAttribute attribute)
        {
            SetAttribute(attribute);
        }

        #endregion

        #region TURN Attributes

        /// <summary>
        /// Gets the channel-number attribute.
        /// </summary>
        public ChannelNumberAttribute GetChannelNumber()
        {
            return (ChannelNumberAttribute)GetAttribute(Attribute.ChannelNumberType);
        }

        /// <summary>
        /// Sets the channel-number attribute.
        /// </summary>
        /// <param name="attribute"></param>
        public void SetChannelNumber(ChannelNumberAttribute attribute)
        {
            SetAttribute(attribute);
        }

        /// <summary>
        /// Gets the connection-id attribute.
        /// </summary>
        public ConnectionIdAttribute GetConnectionId()
        {
            return (ConnectionIdAttribute)GetAttribute(Attribute.ConnectionIdType);
        }

        /// <summary>
        /// Sets the connection-id attribute.
        /// </summary>
        /// <param name="attribute"></param>
        public void SetConnectionId(ConnectionIdAttribute attribute)
        {
            SetAttribute(attribute);
        }

        /// <summary>
        /// Gets the data attribute.
        /// </summary>
        public DataAttribute GetData()
        {
            return (DataAttribute)GetAttribute(Attribute.DataType);
        }

        /// <summary>
        /// Sets the data attribute.
        /// </summary>
        /// <param name="attribute"></param>
        public void SetData(DataAttribute attribute)
        {
            SetAttribute(attribute);
        }

        /// <summary>
        /// Gets the dont-fragment attribute.
        /// </summary>
        public DontFragmentAttribute GetDontFragment()
        {
            return (DontFragmentAttribute)GetAttribute(Attribute.DontFragmentType);
        }

        /// <summary>
        /// Sets the dont-fragment attribute.
        /// </summary>
        /// <param name="attribute"></param>
        public void SetDontFragment(DontFragmentAttribute attribute)
        {
            SetAttribute(attribute);
        }

        /// <summary>
        /// Gets the even-port attribute.
        /// </summary>
        public EvenPortAttribute GetEvenPort()
        {
            return (EvenPortAttribute)GetAttribute(Attribute.EvenPortType);
        }

        /// <summary>
        /// Sets the even-port attribute.
        /// </summary>
        /// <param name="attribute"></param>
        public void SetEvenPort(EvenPortAttribute attribute)
        {
            SetAttribute(attribute);
        }

        /// <summary>
        /// Gets the lifetime attribute.
        /// </summary>
        public LifetimeAttribute GetLifetime()
        {
            return (LifetimeAttribute)GetAttribute(Attribute.LifetimeType);
        }

        /// <summary>
        /// Sets the lifetime attribute.
        /// </summary>
        /// <param name="attribute"></param>
        public void SetLifetime(LifetimeAttribute attribute)
        {
            SetAttribute(attribute);
        }

        /// <summary>
        /// Gets the requested-transport attribute.
        /// </summary>
        public RequestedTransportAttribute GetRequestedTransport()
        {
            return (RequestedTransportAttribute)GetAttribute(Attribute.RequestedTransportType);
        }

        /// <summary>
        /// Sets the requested-transport attribute.
        /// </summary>
        /// <param name="attribute"></param>
        public void SetRequestedTransport(RequestedTransportAttribute attribute)
        {
            SetAttribute(attribute);
        }

        /// <summary>
        /// Gets the reservation-token attribute.
        /// </summary>
        public ReservationTokenAttribute GetReservationToken()
        {
            return (ReservationTokenAttribute)GetAttribute(Attribute.ReservationTokenType);
        }

        /// <summary>
        /// Sets the reservation-token attribute.
        /// </summary>
        /// <param name="attribute"></param>
        public void SetReservationToken(ReservationTokenAttribute attribute)
        {
            SetAttribute(attribute);
        }

        /// <summary>
        /// Gets the XOR-peer-address attribute.
        /// </summary>
        public XorPeerAddressAttribute GetXorPeerAddress()
        {
            return (XorPeerAddressAttribute)GetAttribute(Attribute.XorPeerAddressType);
        }

        /// <summary>
        /// Sets the XOR-peer-address attribute.
        /// </summary>
        /// <param name="attribute"></param>
        public void SetXorPeerAddress(XorPeerAddressAttribute attribute)
        {
            SetAttribute(attribute);
        }

        /// <summary>
        /// Gets the XOR-relayed-address attribute.
        /// </summary>
        public XorRelayedAddressAttribute GetXorRelayedAddress()
        {
            return (XorRelayedAddressAttribute)GetAttribute(Attribute.XorRelayedAddressType);
        }

        /// <summary>
        /// Sets the XOR-relayed-address attribute.
        /// </summary>
        /// <param name="attribute"></param>
        public void SetXorRelayedAddress(XorRelayedAddressAttribute attribute)
        {
            SetAttribute(attribute);
        }

        /// <summary>
        /// Gets the requested address family attribute.
        /// </summary>
        public RequestedAddressFamilyAttribute GetRequestedAddressFamily()
        {
            return (RequestedAddressFamilyAttribute)GetAttribute(Attribute.RequestedAddressFamilyType);
        }

        /// <summary>
        /// Sets the requested address family attribute.
        /// </summary>
        /// <param name="attribute"></param>
        public void SetRequestedAddressFamily(RequestedAddressFamilyAttribute attribute)
        {
            SetAttribute(attribute);
        }

        #endregion

        #region Public Methods

        /// <summary>
        /// Initializes a new instance of the <see cref="Message" /> class.
        /// </summary>
        /// <param name="messageType"></param>
        /// <param name="transactionId"></param>
        protected Message(MessageType messageType, DataBuffer transactionId)
        {
            if (transactionId.Length != 12)
            {
                throw new Exception("transactionId must be exactly 12 bytes.");
            }

            MessageType = messageType;
            TransactionId = transactionId;
            AttributeList = new List<Attribute>();
        }

        /// <summary>
        /// Generates a random transaction identifier.
        /// </summary>
        protected static DataBuffer GenerateTransactionId()
        {
            return DataBuffer.Wrap(Guid.NewGuid().ToByteArray(), 0, 12);
        }

        private Attribute GetAttribute(int typeValue)
        {
            foreach (var attribute in AttributeList)
            {
                if (attribute.TypeValue == typeValue)
                {
                    return attribute;
                }
            }
            return null;
        }

        private void SetAttribute(Attribute attribute)
        {
            for (int ii = 0; ii < AttributeList.Count; ii++)
            {
                if (AttributeList[ii].TypeValue == attribute.TypeValue)
                {
                    AttributeList.RemoveAt(ii);
                    ii--;
                }
            }
            AttributeList.Add(attribute); // append at end so this gets serialized last
        }

        /// <summary>
        /// Gets the payload length in bytes.
        /// </summary>
        public int GetPayloadLength()
        {
            var length = 0;
            foreach (var attribute in AttributeList)
            {
                length += attribute.GetLength();
            }
            return length;
        }

        /// <summary>
        /// Gets the message length in bytes.
        /// </summary>
        public int GetLength()
        {
            return HeaderSize + GetPayloadLength();
        }

        /// <summary>
        /// Writes the message to the buffer.
        /// </summary>
        /// <param name="buffer"></param>
        public void WriteTo(DataBuffer buffer)
        {
            WriteTo(buffer, 0);
        }

        /// <summary>
        /// Writes the message to the buffer.
        /// </summary>
        /// <param name="buffer"></param>
        /// <param name="offset"></param>
        public void WriteTo(DataBuffer buffer, int offset)
        {
            var length = offset; 

            if (MessageType == MessageType.Request || MessageType == MessageType.Indication)
            {
                buffer.Write8(0, offset, out offset);
            }
            else
            {
                buffer.Write8(1, offset, out offset);
            }
            if (MessageType == MessageType.Request || MessageType == MessageType.SuccessResponse)
            {
                buffer.Write8(Method, offset, out offset);
            }
            else
            {
                buffer.Write8(Method | 0x10, offset, out offset);
            }
            buffer.Write16(GetPayloadLength(), offset, out offset);
            buffer.Write32(MagicCookieValue, offset, out offset);
            buffer.Write(TransactionId, offset, out offset);

            // Write all attributes except integrity and fingerprint.
            var integrity = GetMessageIntegrity();
            var fingerprint = GetFingerprint();
            foreach (var attribute in AttributeList)
            {
                if (attribute != integrity && attribute != fingerprint)
                {
                    attribute.WriteTo(buffer, offset, out offset);
                }
            }

            // Write integrity attribute.
            if (integrity != null)
            {
                integrity.MessageBuffer = buffer.Subset(length, offset - length);
                integrity.WriteTo(buffer, offset, out offset);
            }

            // Write fingerprint attribute.
            if (fingerprint != null)
            {
                fingerprint.MessageBuffer = buffer.Subset(length, offset - length);
                fingerprint.WriteTo(buffer, offset, out offset);
            }
        }

        /// <summary>
        /// Writes the message to the buffer.
        /// </summary>
        /// <param name="buffer"></param>
        /// <param name="offset"></param>
        /// <param name="offsetPlus"></param>
        public void WriteTo(DataBuffer buffer, int offset, out int offsetPlus)
        {
            offsetPlus = offset + GetLength();
            WriteTo(buffer, offset);
        }

        /// <summary>
        /// Reads message from the buffer.
        /// </summary>
        /// <param name="buffer"></param>
        public static Message ReadFrom(DataBuffer buffer)
        {
            return ReadFrom(buffer, 0);
        }

        /// <summary>
        /// Reads message from the buffer.
        /// </summary>
        /// <param name="buffer"></param>
        /// <param name="offset"></param>
        public static Message ReadFrom(DataBuffer buffer, int offset)
        {
            var messageLength = 0;
            return ReadFrom(buffer, offset, out messageLength);
        }

        /// <summary>
        /// Reads message from the buffer.
        /// </summary>
        /// <param name="buffer"></param>
        /// <param name="offset"></param>
        /// <param name="length"></param>
        public static Message ReadFrom(DataBuffer buffer, int offset, out int length)
        {
            // Ensure it is a reasonable message.
            if (buffer == null || buffer.Length < HeaderSize || buffer.Read8(offset) > 1)
            {
                length = 0;
                return null;
            }

            // Read message type/method.
            var start = offset;

            var classIntegerValue = buffer.Read8(offset, out offset) & 0x01;
            var methodIntegerValue = buffer.Read8(offset) & 0x0f;
            var encodingValue = buffer.Read8(offset, out offset) & 0x10;
            var messageType = MessageType.Request;
            if (classIntegerValue == 1 && encodingValue == 0)
            {
                messageType = MessageType.SuccessResponse;
            }
            else if (classIntegerValue == 1 && encodingValue == 0x10)
            {
                messageType = MessageType.ErrorResponse;
            }
            else if (classIntegerValue == 0 && encodingValue == 0x10)
            {
                messageType = MessageType.Indication;
            }

            // Read length.
            var payloadLength = buffer.Read16(offset, out offset);
            length = HeaderSize + payloadLength;
            if (length > buffer.Length)
            {
                return null;
            }

            // Ensure correct magic cookie.
            var cookie = buffer.Read32(offset, out offset);
            if (cookie != MagicCookieValue)
            {
                return null;
            }

            // Read transaction ID.
            var transactionId = buffer.Subset(offset, 12);
            offset += 12;

            // Create the message.
            var message = Message.CreateMessage(methodIntegerValue, messageType, transactionId);
            if (message == null)
            {
                return null;
            }
            message.TransactionId = transactionId;

            // Now read attributes until there are none remaining.
            while (offset - start != length
                && Attribute.NextLength(buffer, offset) != -1) // there must be enough bytes remaining
            {
                var attribute = Attribute.ReadFrom(buffer, offset, out offset, transactionId, buffer.Subset(start, offset - start));
                if (attribute != null) // continue if unknown attribute
                {
                    message.SetAttribute(attribute);
                }
            }

            return message;
        }

        #endregion
    }
}
