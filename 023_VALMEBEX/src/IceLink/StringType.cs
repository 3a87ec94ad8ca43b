/*
 * Marks a string's quoting, with no quotes, single quotes or double quotes.
 */
namespace VALMEBEX.IceLink {
	internal enum StringType {
		None = 1,

		Single = 2,

		Double = 3
	}
}
