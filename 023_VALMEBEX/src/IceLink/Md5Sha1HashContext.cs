/*
 * Hashes the same input with MD5 and SHA-1 and writes both into one pooled 36-byte buffer, MD5 in
 * bytes 0–15 and SHA-1 in bytes 16–35. Compute returns that same buffer every time, so each call
 * overwrites the previous result. Destroy frees the buffer.
 */
namespace VALMEBEX.IceLink
{
	[System.Runtime.InteropServices.ComVisible(true)]
	public class Md5Sha1HashContext
	{
		private HashContext Md5;
		private HashContext Sha1;
		private DataBuffer Output;
		private const int Md5Length = 16;
		private const int Sha1Length = 20;
		public Md5Sha1HashContext()
		{
			Md5 = new HashContext(HashType.Md5);
			Sha1 = new HashContext(HashType.Sha1);
			Output = DataBufferPool.Instance.Take(Md5Length + Sha1Length);
		}
		public DataBuffer Compute(DataBuffer input)
		{
			var md5 = Md5.Compute(input);
			var sha1 = Sha1.Compute(input);
			Output.Write(md5, 0);
			Output.Write(sha1, Md5Length);
			return Output;
		}
		public void Destroy()
		{
			Md5.Destroy();
			Sha1.Destroy();
			Output.Free();
		}
	}
}
