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
	/// A Simulcast stream.
	/// </summary>
	[ComVisible(true)]
	public class SimulcastStream
	{
		/// <summary>
		/// Gets the IDs.
		/// </summary>
		public SimulcastStreamId[] Ids
		{
			get;
			private set;
		}

		/// <summary>
		/// Creates a new Simulcast stream.
		/// </summary>
		/// <param name="id">The ID.</param>
		public SimulcastStream(SimulcastStreamId id)
			: this(id == null ? null : new SimulcastStreamId[] { id })
		{
		}

		/// <summary>
		/// Creates a new Simulcast stream.
		/// </summary>
		/// <param name="ids">The ID.</param>
		public SimulcastStream(SimulcastStreamId[] ids)
		{
			if (ids == null)
			{
				throw new Exception("Simulcast stream 'IDs' cannot be null.");
			}

			if (ids.Length == 0)
			{
				throw new Exception("Simulcast stream requires at least one ID.");
			}

			// The array is stored as passed, not copied, so the caller and this object share it.
			// Entries are not checked for null.
			Ids = ids;
		}
	}
}
