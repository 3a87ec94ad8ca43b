/*
 * Contract that builds a SignerInfo from the content type, the digest algorithm and the digest
 * already computed by the caller.
 */
namespace Org.BouncyCastle.Cms
{
	using Org.BouncyCastle.Asn1;
    using Org.BouncyCastle.Asn1.Cms;
    using Org.BouncyCastle.Asn1.X509;

    internal interface ISignerInfoGenerator
	{
		SignerInfo Generate(DerObjectIdentifier contentType,
            AlgorithmIdentifier digestAlgorithm, byte[] calculatedDigest);
	}
}
