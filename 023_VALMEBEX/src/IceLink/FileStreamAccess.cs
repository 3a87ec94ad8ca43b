using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
	/// <summary>
	/// Possible file stream access levels.
	/// </summary>
	[ComVisible(true)]
	public enum FileStreamAccess
	{
		/// <summary>
		/// Read access.
		/// </summary>
		Read = 1,

		/// <summary>
		/// Write access.
		/// </summary>
		Write = 2
	}
}
