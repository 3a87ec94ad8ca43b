namespace VALMEBEX.IceLink {
	/// <summary>
	/// Represents the language of a snippet of source code.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public enum SourceLanguage {
		/// <summary>
		/// C#.
		/// </summary>
		CSharp = 1,

		/// <summary>
		/// Java.
		/// </summary>
		Java = 2,

		/// <summary>
		/// Objective-C.
		/// </summary>
		ObjectiveC = 3,

		/// <summary>
		/// TypeScript.
		/// </summary>
		TypeScript = 4
	}
}
