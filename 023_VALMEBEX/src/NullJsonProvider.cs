/*
 * Provider that serializes every value to null and deserializes any input to default(T).
 */
using System.Runtime.InteropServices;

namespace VALMEBEX
{
	[ComVisible(true)]
	public class NullJsonProvider : JsonProvider
	{
		public override string Serialize<T>(T value)
		{
			return null;
		}
		public override T Deserialize<T>(string valueJson)
		{
			return default(T);
		}
	}
}
