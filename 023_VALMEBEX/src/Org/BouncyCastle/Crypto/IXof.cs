namespace Org.BouncyCastle.Crypto
{
    /// <summary>
    /// Xof is an Extended Output Function
    /// <br />
    /// For any Xof "Z = H(X, L)" and for a given "L2": "X != Y => H(X, L2) != H(Y, L2)"
    /// <br />
    /// Implies that: "for H(X, L1): L1 != L2 => H(X, L1) != H(X, L2)"
    /// </summary>
    public interface IXof
        : IDigest
    {
        /// <summary>
        /// len should be a multiple of 8. Fills the buffer passed in as a parameter.
        /// </summary>
        int DoFinal(byte[] output, int outOff, int outLen);
    }
}
