/*
 * Keys naming the values passed to attribute table generators, starting at 0.
 */
namespace Org.BouncyCastle.Cms
{
    public enum CmsAttributeTableParameter
    {
		ContentType,
		Digest,
		Signature,
		DigestAlgorithmIdentifier
    }
}
