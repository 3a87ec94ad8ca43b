/*
 * Pairs a STUN attribute type, held as raw bytes, with the delegate that builds an Attribute from
 * AttributeCreationArgs; both properties stay publicly settable.
 */
using System;

namespace VALMEBEX.IceLink.Stun
{
    internal class AttributeRegistration
    {
        public byte[] TypeBytes { get; set; }
        public Function1<AttributeCreationArgs, Attribute> CreationDelegate { get; set; }
        
        public AttributeRegistration(byte[] typeBytes, Function1<AttributeCreationArgs, Attribute> creationDelegate)
        {
            TypeBytes = typeBytes;
            CreationDelegate = creationDelegate;
        }
    }
}
