using System;
using System.Linq;
using System.Runtime.InteropServices;
using System.Security.Cryptography;

namespace VALMEBEX.IceLink
{
	/// <summary>
	/// A hash context.
	/// </summary>
	[ComVisible(true)]
	public class HashContext : HashContextBase
	{
		/// <summary>
		/// Reused for every Compute; ComputeHash starts from a fresh state each call, so results do
		/// not depend on earlier input.
		/// </summary>
		private HashAlgorithm Provider = null;
		private HashType _Type;

        internal HashAlgorithm GetProvider()
		{
            return Provider;
		}

		private void SetProvider()
		{
			switch (_Type)
			{
				case HashType.Md5:
					Provider = Crypto.Md5HashAlgorithm();
					break;
				case HashType.Sha1:
					Provider = Crypto.Sha1HashAlgorithm();
					break;
				case HashType.Sha256:
					Provider = Crypto.Sha256HashAlgorithm();
					break;
				default:
					// Thrown from the constructor, so no context is ever built without an
					// algorithm.
					throw new Exception("Unrecognized hash type.");
			}
		}

		private void ClearProvider()
		{
		    // Clear also disposes the algorithm, so Compute on this context fails afterwards.
		    Provider.Clear();	
		}

		/// <summary>
		/// Constructs a hash context.
		/// </summary>
		/// <param name="type">The hash type.</param>
		public HashContext(HashType type)
            : base(type)
		{
			// Must be set before SetProvider, which switches on it.
			_Type = type;

			// set the provider
			SetProvider();
		}

		/// <summary>
		/// Destroys the hash context.
		/// </summary>
		protected override void DoDestroy()
		{
			// clear the provider
			ClearProvider();
		}

		/// <summary>
		/// Computes the hash.
		/// </summary>
		protected override DataBuffer DoCompute(DataBuffer input)
		{
            // hash bytes
            var hashBytes = Provider.ComputeHash(input.Data, input.Index, input.Length);

            // return the hash bytes
            return DataBuffer.Wrap(hashBytes);
		}
	}
}
