namespace Org.BouncyCastle.Cms
{
    using Org.BouncyCastle.Asn1.X509;
    using Org.BouncyCastle.Crypto.Parameters;

   internal interface CmsSecureReadable
    {
		AlgorithmIdentifier Algorithm { get; }

		/// <summary>
		/// CryptoObject is untyped, so callers cast it to whatever the implementation holds.
		/// </summary>
		object CryptoObject { get; }

        /**
         * Return the underlying CmsProcessable object.
         *
         * @return the underlying CmsProcessable object.
         */
		CmsReadable GetReadable(KeyParameter key);
    }
}
