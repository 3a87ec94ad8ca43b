/*
 * Contract for GCM exponentiation: Init sets x once, then ExponentiateX writes the power into
 * output.
 */
namespace Org.BouncyCastle.Crypto.Modes.Gcm
{
    public interface IGcmExponentiator
    {
        void Init(byte[] x);
        void ExponentiateX(long pow, byte[] output);
    }
}
