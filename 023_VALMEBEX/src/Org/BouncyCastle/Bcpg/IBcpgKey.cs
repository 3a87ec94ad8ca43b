/*
 * Contract for a PGP key that reports its encoding format as a string.
 */
namespace Org.BouncyCastle.Bcpg
{
    public interface IBcpgKey
    {
		string Format { get; }
    }
}
