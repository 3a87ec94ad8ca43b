/*
 * Contract that builds a RecipientInfo for one recipient from the content encryption key and a
 * SecureRandom.
 */
namespace Org.BouncyCastle.Cms
{
    using Org.BouncyCastle.Asn1.Cms;
	using Org.BouncyCastle.Crypto.Parameters;
    using Org.BouncyCastle.Security;

    internal interface RecipientInfoGenerator
	{
        RecipientInfo Generate(KeyParameter contentEncryptionKey,
			SecureRandom random);
	}
}
