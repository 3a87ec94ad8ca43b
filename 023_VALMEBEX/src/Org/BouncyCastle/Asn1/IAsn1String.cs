/*
 * Contract for an ASN.1 string type that returns its value as text.
 */
namespace Org.BouncyCastle.Asn1
{
    public interface IAsn1String
    {
        string GetString();
    }
}
