namespace VALMEBEX.IceLink
{
	/// <summary>
	/// An implementation of JsonProvider that doesn't do any work.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public class NullJsonProvider : JsonProvider
	{

		public override string Serialize<T>(T value)
		{
			// Always returns null, whatever the input.
			return null;
		}

		public override T Deserialize<T>(string valueJson)
		{
			// Always returns the default of T, which is null for reference types.
			return default(T);
		}

	}

}
