namespace Org.BouncyCastle.Crypto
{
    /// <summary>
    /// General interface for a factory that creates a verifying calculator for verifying purposes, based on the
    /// initial/contained parameter.
    /// </summary>
    public interface IVerifierFactory
    {
        /// <summary>
        /// Returns a value that describes the algorithm (and parameters) of this factory.
        /// </summary>
        object AlgorithmDetails { get; }

        /// <summary>
        /// Create a verifying calculator.
        /// </summary>
        /// <returns>A calculator for producing a signature.</returns>
        IStreamCalculator CreateCalculator();
    }
}
