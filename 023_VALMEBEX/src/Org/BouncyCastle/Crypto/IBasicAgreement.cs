namespace Org.BouncyCastle.Crypto
{
    /// <summary>
    /// The BigInteger result drops leading zeros, so pad it to GetFieldSize bytes when encoding,
    /// e.g. 32.
    /// </summary>
    public interface IBasicAgreement
    {
        /// <summary>Initialise the agreement engine.</summary>
        void Init(
			Org.BouncyCastle.Crypto.ICipherParameters parameters);
    
		/// <summary>Return the field size for agreement</summary>
		int GetFieldSize();
    
		/// <summary>Given a public key from a given party calculate the next agreement value</summary>
		Org.BouncyCastle.Math.BigInteger CalculateAgreement(
			Org.BouncyCastle.Crypto.ICipherParameters pubKey);
    }
}
