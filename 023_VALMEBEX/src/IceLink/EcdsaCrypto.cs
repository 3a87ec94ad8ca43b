using System.Runtime.InteropServices;
using VALMEBEX.IceLink.BouncyCastle;

namespace VALMEBEX.IceLink {
	/// <summary>
	/// ECDSA.
	/// </summary>
	[ComVisible(true)]
	public class EcdsaCrypto {
		/// <summary>
		/// Gets and sets the default named curve.
		/// </summary>
		public static EcdsaNamedCurve DefaultNamedCurve {
			// Static and shared by all callers in the process.
			get { return _DefaultNamedCurve; }
			set { _DefaultNamedCurve = value; }
		}
		/// <summary>
		/// Used by the parameterless CreateKey; a change affects only keys created after it.
		/// </summary>
		private static EcdsaNamedCurve _DefaultNamedCurve = EcdsaNamedCurve.P256;

		/// <summary>
		/// Creates a key.
		/// </summary>
		public static EcdsaKey CreateKey() {
			// The fetched library is not used; every call goes to the BouncyCastle implementation.
			var cryptoLibrary = Platform.Instance.CryptoLibrary;
			return BouncyCastle.EcdsaCrypto.CreateKey(DefaultNamedCurve);
		}

		/// <summary>
		/// Creates a key.
		/// </summary>
		/// <param name="namedCurve">The named curve.</param>
		public static EcdsaKey CreateKey(EcdsaNamedCurve namedCurve) {
			var cryptoLibrary = Platform.Instance.CryptoLibrary;
			return BouncyCastle.EcdsaCrypto.CreateKey(namedCurve);
		}

		/// <summary>
		/// Signs the specified data.
		/// </summary>
		/// <param name="data">The data.</param>
		/// <param name="privateKey">The private key.</param>
		public static byte[] Sign(byte[] data, EcdsaKey privateKey) {
			var cryptoLibrary = Platform.Instance.CryptoLibrary;
			return BouncyCastle.EcdsaCrypto.Sign(data, privateKey);
		}

		/// <summary>
		/// Verifies the specified data.
		/// </summary>
		/// <param name="data">The data.</param>
		/// <param name="signature">The signature.</param>
		/// <param name="publicKey">The public key.</param>
		public static bool Verify(byte[] data, byte[] signature, EcdsaKey publicKey) {
			var cryptoLibrary = Platform.Instance.CryptoLibrary;
			return BouncyCastle.EcdsaCrypto.Verify(data, signature, publicKey);
		}
	}
}
