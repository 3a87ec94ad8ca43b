/*
 * Contract for an ASN.1 set parser that yields its elements through repeated ReadObject calls.
 */
namespace Org.BouncyCastle.Asn1
{
    public interface Asn1SetParser
        : IAsn1Convertible
    {
        IAsn1Convertible ReadObject();
    }
}
