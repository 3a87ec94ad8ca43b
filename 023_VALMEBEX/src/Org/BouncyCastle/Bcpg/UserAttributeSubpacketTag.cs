/*
 * User attribute subpacket tags; only ImageAttribute, with value 1, is defined.
 */
namespace Org.BouncyCastle.Bcpg
{
    public enum UserAttributeSubpacketTag
        : int
    {
        ImageAttribute = 1,     // RFC 4880, section 5.12.1
    }
}
