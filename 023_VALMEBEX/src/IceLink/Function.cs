using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
	/// <summary>
	/// Represents a function (method) with no parameters.
	/// </summary>
	/// <typeparam name="R">The output type.</typeparam>
	/// <returns>The output value.</returns>
	[ComVisible(true)]
	public delegate R Function0<R>();

	/// <summary>
	/// Represents a function (method) with one parameter.
	/// </summary>
	/// <typeparam name="T">The input type.</typeparam>
	/// <typeparam name="R">The output type.</typeparam>
	/// <param name="p">A parameter.</param>
	/// <returns>The output value.</returns>
	[ComVisible(true)]
	public delegate R Function1<T, R>(T p);

	/// <summary>
	/// Represents a function (method) with two parameters.
	/// </summary>
	/// <typeparam name="T1">The first input type.</typeparam>
	/// <typeparam name="T2">The second input type.</typeparam>
	/// <typeparam name="R">The output type.</typeparam>
	/// <param name="p1">The first parameter.</param>
	/// <param name="p2">The second parameter.</param>
	/// <returns>The output value.</returns>
	[ComVisible(true)]
	public delegate R Function2<T1, T2, R>(T1 p1, T2 p2);

	/// <summary>
	/// Represents a function (method) with three parameters.
	/// </summary>
	/// <typeparam name="T1">The first input type.</typeparam>
	/// <typeparam name="T2">The second input type.</typeparam>
	/// <typeparam name="T3">The third input type.</typeparam>
	/// <typeparam name="R">The output type.</typeparam>
	/// <param name="p1">The first parameter.</param>
	/// <param name="p2">The second parameter.</param>
	/// <param name="p3">The third parameter.</param>
	/// <returns>The output value.</returns>
	[ComVisible(true)]
	public delegate R Function3<T1, T2, T3, R>(T1 p1, T2 p2, T3 p3);

	/// <summary>
	/// Represents a function (method) with four parameters.
	/// </summary>
	/// <typeparam name="T1">The first input type.</typeparam>
	/// <typeparam name="T2">The second input type.</typeparam>
	/// <typeparam name="T3">The third input type.</typeparam>
	/// <typeparam name="T4">The fourth input type.</typeparam>
	/// <typeparam name="R">The output type.</typeparam>
	/// <param name="p1">The first parameter.</param>
	/// <param name="p2">The second parameter.</param>
	/// <param name="p3">The third parameter.</param>
	/// <param name="p4">The fourth parameter.</param>
	/// <returns>The output value.</returns>
	[ComVisible(true)]
	public delegate R Function4<T1, T2, T3, T4, R>(T1 p1, T2 p2, T3 p3, T4 p4);
}
