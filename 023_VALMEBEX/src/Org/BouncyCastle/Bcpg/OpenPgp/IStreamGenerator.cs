namespace Org.BouncyCastle.Bcpg.OpenPgp
{
    /// <summary>Base interface for a PGP stream generator.</summary>
    public interface IStreamGenerator
    {
		/// <summary>
		/// Close is the only shared member; it ends the generated stream.
		/// </summary>
		void Close();
    }
}
