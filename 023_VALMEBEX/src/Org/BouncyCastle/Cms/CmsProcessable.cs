namespace Org.BouncyCastle.Cms
{
    using System;

    using Stream = System.IO.Stream;

   /**
     * general class for handling a pkcs7-signature message.
     *
     * A simple example of usage - note, in the example below the validity of
     * the certificate isn't verified, just the fact that one of the certs
     * matches the given signer...
     *
     * <pre>
     *  CmsSignedData  s = new CmsSignedData(Org.BouncyCastle.Utilities.Encoders.Base64.Decode(sigBlock));
     *  IX509Store              certs = s.GetCertificates();
     * SignerInformationStore  signers = s.GetSignerInfo();
     *
     * foreach (SignerInformation signer in signers.GetSigners())
     * {
     *     ArrayList  certList = new ArrayList(certs.GetMatches(signer.SignerID));
     *
     *     if (certList.Count < 1)
     *     {
     *         Fail("verification failed: no certificate found for signature!");
     *     }
     *
     *     X509Certificate  cert = (X509Certificate)certList[0];
     *
     *     if (!signer.Verify(cert.GetPublicKey()))
     *     {
     *         Fail("verification failed");
     *     }
     * }
     * </pre>
     */
    public interface CmsProcessable
    {
        /**
         * Generic routine to copy out the data we want processed.
         * 
         * This routine may be called multiple times.
         */
        void Write(Stream outStream);
        
        /// <remarks>
        /// Note: This may not be supported in all implementations of this interface; always
        /// check for null return or use IsSupported property.
        /// </remarks>
        [Obsolete("No longer supported, use Write() instead")]
        object GetContent();
    }
}
