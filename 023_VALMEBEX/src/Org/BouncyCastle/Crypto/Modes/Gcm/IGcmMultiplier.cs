/*
 * Contract for GCM multiplication: Init sets H once, then MultiplyH processes each block x.
 */
namespace Org.BouncyCastle.Crypto.Modes.Gcm
{
    public interface IGcmMultiplier
    {
        void Init(byte[] H);
        void MultiplyH(byte[] x);
    }
}
