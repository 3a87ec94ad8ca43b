/*
 * Contract that creates an SP 800-90 DRBG from a given entropy source.
 */
using Org.BouncyCastle.Crypto.Prng.Drbg;

namespace Org.BouncyCastle.Crypto.Prng
{
    internal interface IDrbgProvider
    {
        ISP80090Drbg Get(IEntropySource entropySource);
    }
}
