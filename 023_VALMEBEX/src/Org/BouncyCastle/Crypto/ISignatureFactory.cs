namespace Org.BouncyCastle.Crypto
{
    /// <summary>
    /// General interface for a factory that creates calculators for signatures.
    /// </summary>
    public interface ISignatureFactory
    {
        /// <summary>
        /// Returns a value that describes the algorithm (and parameters) of this factory.
        /// </summary>
        object AlgorithmDetails { get; }

        /// <summary>Create a signature calculator.</summary>
        /// <returns>A calculator for producing a signature.</returns>
        IStreamCalculator CreateCalculator();
    }
}
