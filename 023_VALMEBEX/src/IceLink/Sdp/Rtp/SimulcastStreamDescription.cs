using System;
using System.Runtime.InteropServices;

using VALMEBEX;
using VALMEBEX.IceLink;
using VALMEBEX.IceLink.Sdp;
using VALMEBEX.IceLink.Sdp.Rtcp;
using VALMEBEX.IceLink.Sdp.Rtp;

namespace VALMEBEX.IceLink.Sdp.Rtp
{
	/// <summary>
	/// A Simulcast direction.
	/// </summary>
	[ComVisible(true)]
	public class SimulcastDirection
	{
		/// <summary>
		/// Represents the send direction.
		/// </summary>
		public static string Send
		{
			get
			{
				// The Simulcast direction tokens are the short forms "send" and "recv", not the
				// longer stream-direction words.
				return "send";
			}
		}

		/// <summary>
		/// Represents the receive direction.
		/// </summary>
		public static string Receive
		{
			get
			{
				return "recv";
			}
		}
	}

	/// <summary>
	/// A Simulcast stream description.
	/// </summary>
	[ComVisible(true)]
	public class SimulcastStreamDescription
	{
		private string _Direction;
		/// <summary>
		/// Gets the direction.
		/// </summary>
		public string Direction
		{
			get
			{
				return _Direction;
			}
			private set
			{
				// Only the exact, case-sensitive strings "send" and "recv" are accepted; anything
				// else throws.
				if (!DirectionIsValid(value))
				{
					throw new Exception(String.Format("Simulcast stream description 'direction' cannot be '{0}'.", value));
				}
				_Direction = value;
			}
		}

		private bool DirectionIsValid(string direction)
		{
			foreach (string dir in new string[] { SimulcastDirection.Send, SimulcastDirection.Receive })
			{
				if (direction == dir)
				{
					return true;
				}
			}
			return false;
		}

		/// <summary>
		/// Gets the streams.
		/// </summary>
		public SimulcastStream[] Streams
		{
			get;
			private set;
		}

		/// <summary>
		/// Creates a new Simulcast stream description.
		/// </summary>
		/// <param name="direction">The direction.</param>
		/// <param name="streams">The streams.</param>
		public SimulcastStreamDescription(string direction, SimulcastStream[] streams)
		{
			// The null check runs before the setter, so null gets its own message and not the
			// generic invalid-direction one.
			if (direction == null)
			{
				throw new Exception("Simulcast stream description 'direction' cannot be null.");
			}

			if (streams == null)
			{
				throw new Exception("Simulcast stream description 'streams' cannot be null.");
			}

			if (streams.Length == 0)
			{
				throw new Exception("Simulcast stream description requires at least one stream.");
			}

			// The direction is checked before the streams are assigned, so an invalid direction
			// leaves no partly filled object.
			Direction = direction;
			Streams = streams;
		}
	}
}
