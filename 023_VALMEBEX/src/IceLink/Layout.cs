using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
	/// <summary>
	/// Represents a layout for a video conference.
	/// </summary>
	[ComVisible(true)]
	public class Layout
	{
		/// <summary>
		/// The width for the layout.
		/// </summary>
		public int Width { get; set; }

		/// <summary>
		/// The height for the layout.
		/// </summary>
		public int Height { get; set; }

		/// <summary>
		/// The origin for the layout, which might vary by platform.
		/// </summary>
		public LayoutOrigin Origin { get; set; }

		/// <summary>
		/// The frame for the local view.
		/// </summary>
		private LayoutFrame _LocalFrame = new LayoutFrame(0, 0, 0, 0);
		public LayoutFrame LocalFrame
		{
			// Never null: the setter replaces null with an empty frame at the origin.
			get { return _LocalFrame; }
			set
			{
				// Null becomes a zero-sized frame at the origin, so AllFrames and the swap methods
				// can read fields without null checks.
				if (value == null)
				{
					_LocalFrame = new LayoutFrame(0, 0, 0, 0);
					return;
				}
				_LocalFrame = value;
			}
		}

		/// <summary>
		/// The frames for the remote views in this layout.
		/// </summary>
		private LayoutFrame[] _RemoteFrames = new LayoutFrame[0];
		public LayoutFrame[] RemoteFrames
		{
			get { return _RemoteFrames; }
			set
			{
				// Null becomes an empty array, so callers can always read Length.
				if (value == null)
				{
					_RemoteFrames = new LayoutFrame[0];
					return;
				}
				_RemoteFrames = value;
			}
		}

		/// <summary>
		/// All frames in this layout.
		/// </summary>
		public LayoutFrame[] AllFrames
		{
			get
			{
				// The local frame always comes first, so index 0 is local and remote index i sits
				// at position i + 1.
				List<LayoutFrame> allFrames = new List<LayoutFrame>(){ LocalFrame };
				allFrames.AddRange(RemoteFrames);
				return allFrames.ToArray();
			}
		}

		/// <summary>
		/// Swaps a remote frame with the local frame.
		/// </summary>
		/// <param name="remoteFrameIndex">The index of the remote frame to swap.</param>
		public void SwapLocalFrame(int remoteFrameIndex)
		{
			LayoutFrame localFrame = LocalFrame;
			LayoutFrame[] remoteFrames = RemoteFrames;
			// Only an upper bound is checked; a negative index still throws from the array access.
			if (localFrame != null && remoteFrameIndex < remoteFrames.Length)
			{
				SwapFrames(localFrame, remoteFrames[remoteFrameIndex]);
			}
		}

		/// <summary>
		/// Swaps two remote frames.
		/// </summary>
		/// <param name="remoteFrameIndex1">The first frame index.</param>
		/// <param name="remoteFrameIndex2">The second frame index.</param>
		public void SwapRemoteFrames(int remoteFrameIndex1, int remoteFrameIndex2)
		{
			LayoutFrame[] remoteFrames = RemoteFrames;
			// Both indexes are checked against the upper bound only; an out-of-range index makes
			// this a silent no-op, while a negative one throws.
			if (remoteFrameIndex1 < remoteFrames.Length && remoteFrameIndex2 < remoteFrames.Length)
			{
				SwapFrames(remoteFrames[remoteFrameIndex1], remoteFrames[remoteFrameIndex2]);
			}
		}

		/// <summary>
		/// Swaps the locations/dimensions of two layout frames.
		/// </summary>
		/// <param name="frame1">The first frame.</param>
		/// <param name="frame2">The second frame.</param>
		public void SwapFrames(LayoutFrame frame1, LayoutFrame frame2)
		{
			// Position and size are exchanged but the frame objects stay in place, so any other
			// fields, such as ViewId, stay with their original frames.
			int frameX = frame1.X;
			int frameY = frame1.Y;
			int frameWidth = frame1.Width;
			int frameHeight = frame1.Height;

			frame1.X = frame2.X;
			frame1.Y = frame2.Y;
			frame1.Width = frame2.Width;
			frame1.Height = frame2.Height;

			frame2.X = frameX;
			frame2.Y = frameY;
			frame2.Width = frameWidth;
			frame2.Height = frameHeight;
		}
	}
}
