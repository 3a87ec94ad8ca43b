/*
 * Contract for an ASN.1 octet string parser that exposes its content as a Stream.
 */
using Stream = System.IO.Stream;

namespace Org.BouncyCastle.Asn1
{
    public interface Asn1OctetStringParser
        : IAsn1Convertible
    {
        Stream GetOctetStream();
    }
}
