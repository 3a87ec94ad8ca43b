/*
 * Computes a keyed HMAC over a buffer slice using MD5, SHA-1 or SHA-256, chosen by MacType. The
 * provider is built once in the constructor and reused by every DoCompute call. DoDestroy clears
 * it.
 */
namespace VALMEBEX.IceLink
{
	[System.Runtime.InteropServices.ComVisible(true)]
	public class MacContext : MacContextBase
	{
		private System.Security.Cryptography.HMAC Provider;
		private MacType _Type;
		private DataBuffer _Key;
		public MacContext(MacType type, DataBuffer key)
			: base(type)
		{
			_Type = type;
			_Key = key;
			SetProvider();
		}
		private void SetProvider()
		{
			switch (_Type)
			{
				case MacType.HmacMd5:
					{
						Provider = Crypto.HmacMd5(_Key.ToArray());
						break;
					}
				case MacType.HmacSha1:
					{
						Provider = Crypto.HmacSha1(_Key.ToArray());
						break;
					}
				case MacType.HmacSha256:
					{
						Provider = Crypto.HmacSha256(_Key.ToArray());
						break;
					}
				default:
					// Any other MacType throws from the constructor, so no instance exists without
					// a provider.
					throw new System.Exception("Unrecognized MAC type.");
			}
		}
		private void ClearProvider()
		{
			Provider.Clear();
		}
		protected override void DoDestroy()
		{
			ClearProvider();
		}
		protected override DataBuffer DoCompute(DataBuffer input)
		{
			try
			{
				// Hashes only Length bytes starting at Index, so a slice of a larger array is
				// handled.
				var result = Provider.ComputeHash(input.Data, input.Index, input.Length);
				return DataBuffer.Wrap(result);
			}
			catch
			{
				// Any failure returns null instead of throwing, so callers must check for null.
				return null;
			}
		}
	}
}
