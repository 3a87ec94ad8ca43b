/*
 * Routes JSON serialization through a replaceable static provider.
 */
using System.Linq;
using System.Runtime.Serialization.Json;
using System.ServiceModel.Web;
using System.Runtime.InteropServices;

namespace VALMEBEX
{
	// Represents the methods to convert an object to and from a JSON string.
	[ComVisible(true)]
	public class Json
	{
		/// <summary>
		/// Created lazily on first read; assigning null restores the default
		/// DataContractJsonProvider instead of leaving no provider.
		/// </summary>
		private static JsonProvider _Provider;
		public static JsonProvider Provider
		{
			get
			{
				if (_Provider == null)
				{
					_Provider = GetDefault();
				}
				return _Provider;
			}
			set
			{
				if (value == null)
				{
					value = GetDefault();
				}
				_Provider = value;
			}
		}
		private static JsonProvider GetDefault()
		{
			return new DataContractJsonProvider();
		}
		/// <summary>
		/// Both methods read Provider on each call, so a replaced provider takes effect on the next
		/// call.
		/// </summary>
		public static string Serialize<T>(T value)
		{
			return Provider.Serialize<T>(value);
		}
		public static T Deserialize<T>(string valueJson)
		{
			return Provider.Deserialize<T>(valueJson);
		}
	}
}
