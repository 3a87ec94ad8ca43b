using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
	/// <summary>
	/// Represents an action (method) with no parameters.
	/// </summary>
	[ComVisible(true)]
	public delegate void Action0();

	/// <summary>
	/// Represents an action (method) with one parameter.
	/// </summary>
	[ComVisible(true)]
	public delegate void Action1<T>(T p);

	/// <summary>
	/// Represents an action (method) with two parameters.
	/// </summary>
	[ComVisible(true)]
	public delegate void Action2<T1, T2>(T1 p1, T2 p2);

	/// <summary>
	/// Represents an action (method) with three parameters.
	/// </summary>
	[ComVisible(true)]
	public delegate void Action3<T1, T2, T3>(T1 p1, T2 p2, T3 p3);

	/// <summary>
	/// Represents a function (method) with five parameters.
	/// </summary>
	[ComVisible(true)]
	public delegate R Function5<T1, T2, T3, T4, T5, R>(T1 p1, T2 p2, T3 p3, T4 p4, T5 p5);
}
