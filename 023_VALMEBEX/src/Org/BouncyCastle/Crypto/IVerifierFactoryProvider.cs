namespace Org.BouncyCastle.Crypto
{
    /// <summary>
    /// algorithmDetails is untyped; it matches the AlgorithmDetails object exposed by signature and
    /// verifier factories.
    /// </summary>
    public interface IVerifierFactoryProvider
    {
        /// <summary>
        /// Return a IVerifyFactory containing a verifying calculator that will use the passed in key for verification.
        /// </summary>
        /// <param name="algorithmDetails">AlgorithmDetails based on containing the type of verifier we need.</param>
        /// <returns>An IVerifyFactory.</returns>
        IVerifierFactory CreateVerifierFactory(object algorithmDetails);
    }
}
