namespace VALMEBEX
{
	/// <summary>
	/// Represents a function (method) with no parameters.
	/// </summary>
	public delegate R EmptyFunction<R>();

	/// <summary>
	/// Represents a function (method) with one parameter.
	/// </summary>
	public delegate R SingleFunction<T, R>(T p);

	/// <summary>
	/// Represents an action (method) with one parameter.
	/// </summary>
	public delegate void SingleAction<T>(T p);

	/// <summary>
	/// Represents an action (method) with two parameters.
	/// </summary>
	public delegate void DoubleAction<T1, T2>(T1 p1, T2 p2);
}
