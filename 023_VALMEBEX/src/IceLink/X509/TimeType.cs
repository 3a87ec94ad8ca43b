namespace VALMEBEX.IceLink.X509 {
	/// <summary>
	/// Specifies a fundamental time type.
	/// </summary>
	internal enum TimeType {
		/// <summary>
		/// Represents a timestamp which is accurate to the second and is specified in Zulu (UTC).
		/// </summary>
		Utc = 1,
		
		/// <summary>
		/// Represents a timestamp which can be sub-second accurate and specified either with an offset value or in Zulu (UTC).
		/// </summary>
		Generalized  = 2
	}
}
