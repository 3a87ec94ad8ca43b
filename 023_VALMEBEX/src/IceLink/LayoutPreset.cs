/*
 * Computes pixel rectangles for one local video frame and any number of remote frames inside a
 * layout area, from a set of preset options. Float and block sizes and margins are each stored as
 * a pixel value or as a fraction of the layout, and each setter zeroes its partner.
 * CalculateLayout clamps the area, picks a builder from the remote count and Mode, then mirrors
 * every frame to the requested origin. Most builders tile frames through CalculateInlineFrames,
 * which sizes a grid with CalculateTable. CalculateBlockFrame and CalculateFloatFrames write a
 * 0.25 default into the preset itself when both members of a size pair are zero, so calculating a
 * layout can change the preset's properties.
 */
using System.Collections.Generic;

namespace VALMEBEX.IceLink
{
	/// <summary>
	/// Represents a screen layout preset.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public class LayoutPreset
		: Dynamic
	{
		/// <summary>
		/// Fraction of the layout width, kept in [0, 1] by its setter; used only while _FloatWidth
		/// is not positive, and both being zero means the 0.25 default is filled in at calculation
		/// time.
		/// </summary>
		private double _FloatWidthPercent;
		private double _FloatHeightPercent;
		private double _FloatMarginXPercent;
		private double _FloatMarginYPercent;

		/// <summary>
		/// Pixel counterpart of _FloatWidthPercent; a positive value takes precedence over the
		/// fraction when frames are calculated.
		/// </summary>
		private int _FloatWidth;
		private int _FloatHeight;
		private int _FloatMarginX;
		private int _FloatMarginY;

		/// <summary>
		/// Block-mode fractions follow the same rules as the float ones: clamped to [0, 1] and
		/// zeroed whenever the matching pixel property is set.
		/// </summary>
		private double _BlockWidthPercent;
		private double _BlockHeightPercent;
		private double _BlockMarginXPercent;
		private double _BlockMarginYPercent;

		/// <summary>
		/// Block-mode pixel sizes; a positive value wins over the matching fraction in
		/// CalculateBlockFrame.
		/// </summary>
		private int _BlockWidth;
		private int _BlockHeight;
		private int _BlockMarginX;
		private int _BlockMarginY;

		/// <summary>
		/// The mode.
		/// </summary>
		public LayoutMode Mode { get; set; }

		/// <summary>
		/// The direction.
		/// </summary>
		public LayoutDirection Direction { get; set; }

		/// <summary>
		/// The alignment.
		/// </summary>
		public LayoutAlignment Alignment { get; set; }

		/// <summary>
		/// The floating frame width percentage.
		/// </summary>
		public double FloatWidthPercent
		{
			get
			{
				return _FloatWidthPercent;
			}
			set
			{
				// Out-of-range input is clamped rather than rejected, so 1.5 is stored as 1.0 and
				// -0.2 as 0.0.
				if (value < 0.0)
				{
					value = 0.0;
				}
				if (value > 1.0)
				{
					value = 1.0;
				}
				_FloatWidthPercent = value;
				// Zeroing the pixel partner makes the fraction the one the calculation uses,
				// because calculations take the pixel value only when it is above zero.
				_FloatWidth = 0;
			}
		}

		/// <summary>
		/// The floating frame height percentage.
		/// </summary>
		public double FloatHeightPercent
		{
			get
			{
				return _FloatHeightPercent;
			}
			set
			{
				if (value < 0.0)
				{
					value = 0.0;
				}
				if (value > 1.0)
				{
					value = 1.0;
				}
				_FloatHeightPercent = value;
				_FloatHeight = 0;
			}
		}

		/// <summary>
		/// The floating frame X-margin percentage.
		/// </summary>
		public double FloatMarginXPercent
		{
			get
			{
				return _FloatMarginXPercent;
			}
			set
			{
				if (value < 0.0)
				{
					value = 0.0;
				}
				if (value > 1.0)
				{
					value = 1.0;
				}
				_FloatMarginXPercent = value;
				_FloatMarginX = 0;
			}
		}

		/// <summary>
		/// The floating frame Y-margin percentage.
		/// </summary>
		public double FloatMarginYPercent
		{
			get
			{
				return _FloatMarginYPercent;
			}
			set
			{
				if (value < 0.0)
				{
					value = 0.0;
				}
				if (value > 1.0)
				{
					value = 1.0;
				}
				_FloatMarginYPercent = value;
				_FloatMarginY = 0;
			}
		}

		/// <summary>
		/// The floating frame width in pixels.
		/// </summary>
		public int FloatWidth
		{
			get
			{
				return _FloatWidth;
			}
			set
			{
				// No clamping here; calculations use this value only when it is above zero, and
				// the fraction is cleared so it no longer competes.
				_FloatWidth = value;
				_FloatWidthPercent = 0.0;
			}
		}

		/// <summary>
		/// The floating frame height in pixels.
		/// </summary>
		public int FloatHeight
		{
			get
			{
				return _FloatHeight;
			}
			set
			{
				_FloatHeight = value;
				_FloatHeightPercent = 0.0;
			}
		}

		/// <summary>
		/// The floating frame X-margin in pixels.
		/// </summary>
		public int FloatMarginX
		{
			get
			{
				return _FloatMarginX;
			}
			set
			{
				_FloatMarginX = value;
				_FloatMarginXPercent = 0.0;
			}
		}

		/// <summary>
		/// The floating frame Y-margin in pixels.
		/// </summary>
		public int FloatMarginY
		{
			get
			{
				return _FloatMarginY;
			}
			set
			{
				_FloatMarginY = value;
				_FloatMarginYPercent = 0.0;
			}
		}

		/// <summary>
		/// The block frame width percentage.
		/// </summary>
		public double BlockWidthPercent
		{
			get
			{
				return _BlockWidthPercent;
			}
			set
			{
				if (value < 0.0)
				{
					value = 0.0;
				}
				if (value > 1.0)
				{
					value = 1.0;
				}
				// Assigning 0.0 here also clears BlockWidth, so setting either member of a pair to
				// zero leaves both unset.
				_BlockWidthPercent = value;
				_BlockWidth = 0;
			}
		}

		/// <summary>
		/// The block frame height percentage.
		/// </summary>
		public double BlockHeightPercent
		{
			get
			{
				return _BlockHeightPercent;
			}
			set
			{
				if (value < 0.0)
				{
					value = 0.0;
				}
				if (value > 1.0)
				{
					value = 1.0;
				}
				_BlockHeightPercent = value;
				_BlockHeight = 0;
			}
		}

		/// <summary>
		/// The block frame X-margin percentage.
		/// </summary>
		public double BlockMarginXPercent
		{
			get
			{
				return _BlockMarginXPercent;
			}
			set
			{
				if (value < 0.0)
				{
					value = 0.0;
				}
				if (value > 1.0)
				{
					value = 1.0;
				}
				_BlockMarginXPercent = value;
				_BlockMarginX = 0;
			}
		}

		/// <summary>
		/// The block frame Y-margin percentage.
		/// </summary>
		public double BlockMarginYPercent
		{
			get
			{
				return _BlockMarginYPercent;
			}
			set
			{
				if (value < 0.0)
				{
					value = 0.0;
				}
				if (value > 1.0)
				{
					value = 1.0;
				}
				_BlockMarginYPercent = value;
				_BlockMarginY = 0;
			}
		}

		/// <summary>
		/// The block frame width in pixels.
		/// </summary>
		public int BlockWidth
		{
			get
			{
				return _BlockWidth;
			}
			set
			{
				// Same pairing as the float pixel setters: the block fraction is cleared so this
				// pixel width is the one used.
				_BlockWidth = value;
				_BlockWidthPercent = 0.0;
			}
		}

		/// <summary>
		/// The block frame height in pixels.
		/// </summary>
		public int BlockHeight
		{
			get
			{
				return _BlockHeight;
			}
			set
			{
				_BlockHeight = value;
				_BlockHeightPercent = 0.0;
			}
		}

		/// <summary>
		/// The block frame X-margin in pixels.
		/// </summary>
		public int BlockMarginX
		{
			get
			{
				return _BlockMarginX;
			}
			set
			{
				_BlockMarginX = value;
				_BlockMarginXPercent = 0.0;
			}
		}

		/// <summary>
		/// The block frame Y-margin in pixels.
		/// </summary>
		public int BlockMarginY
		{
			get
			{
				return _BlockMarginY;
			}
			set
			{
				_BlockMarginY = value;
				_BlockMarginYPercent = 0.0;
			}
		}

		/// <summary>
		/// The inline margin in pixels.
		/// </summary>
		public int InlineMargin { get; set; }

		/// <summary>
		/// Creates a new screen layout preset.
		/// </summary>
		public LayoutPreset()
		{
			// The size and margin members stay zero, so a fresh preset gets 0.25 sizes and zero
			// margins the first time a float or block frame is calculated.
			Mode = LayoutMode.FloatLocal;
			Direction = LayoutDirection.Horizontal;
			Alignment = LayoutAlignment.BottomRight;
		}

		/// <summary>
		/// Copies the current screen layout preset valuse to the specified instance.
		/// </summary>
		/// <param name="preset">The target preset.</param>
		public void CopyToPreset(LayoutPreset preset)
		{
			// Mode, Direction and Alignment are copied as they are; the target's other settings
			// are overwritten below.
			preset.Mode = Mode;
			preset.Direction = Direction;
			preset.Alignment = Alignment;

			// Every target pair is zeroed first, so nothing from the target's previous state
			// survives; because each setter clears its partner, both members of each pair end at
			// zero whichever is assigned first.
			preset.FloatWidth = 0;
			preset.FloatHeight = 0;
			preset.FloatMarginX = 0;
			preset.FloatMarginY = 0;
			preset.FloatWidthPercent = 0.0;
			preset.FloatHeightPercent = 0.0;
			preset.FloatMarginXPercent = 0.0;
			preset.FloatMarginYPercent = 0.0;

			preset.BlockWidth = 0;
			preset.BlockHeight = 0;
			preset.BlockMarginX = 0;
			preset.BlockMarginY = 0;
			preset.BlockWidthPercent = 0.0;
			preset.BlockHeightPercent = 0.0;
			preset.BlockMarginXPercent = 0.0;
			preset.BlockMarginYPercent = 0.0;

			preset.InlineMargin = 0;

			// Only positive values are copied. Assigning a zero would run the setter and clear the
			// partner already copied, for example FloatWidthPercent = 0 would erase a FloatWidth
			// just copied. Since every setter zeroes its partner, at most one member of each pair
			// is positive, so the copy order does not matter.
			if (FloatWidth > 0) { preset.FloatWidth = FloatWidth; }
			if (FloatHeight > 0) { preset.FloatHeight = FloatHeight; }
			if (FloatMarginX > 0) { preset.FloatMarginX = FloatMarginX; }
			if (FloatMarginY > 0) { preset.FloatMarginY = FloatMarginY; }
			if (FloatWidthPercent > 0.0) { preset.FloatWidthPercent = FloatWidthPercent; }
			if (FloatHeightPercent > 0.0) { preset.FloatHeightPercent = FloatHeightPercent; }
			if (FloatMarginXPercent > 0.0) { preset.FloatMarginXPercent = FloatMarginXPercent; }
			if (FloatMarginYPercent > 0.0) { preset.FloatMarginYPercent = FloatMarginYPercent; }

			if (BlockWidth > 0) { preset.BlockWidth = BlockWidth; }
			if (BlockHeight > 0) { preset.BlockHeight = BlockHeight; }
			if (BlockMarginX > 0) { preset.BlockMarginX = BlockMarginX; }
			if (BlockMarginY > 0) { preset.BlockMarginY = BlockMarginY; }
			if (BlockWidthPercent > 0.0) { preset.BlockWidthPercent = BlockWidthPercent; }
			if (BlockHeightPercent > 0.0) { preset.BlockHeightPercent = BlockHeightPercent; }
			if (BlockMarginXPercent > 0.0) { preset.BlockMarginXPercent = BlockMarginXPercent; }
			if (BlockMarginYPercent > 0.0) { preset.BlockMarginYPercent = BlockMarginYPercent; }

			// A zero or negative InlineMargin leaves the target at the 0 set above.
			if (InlineMargin > 0) { preset.InlineMargin = InlineMargin; }
		}

		/// <summary>
		/// Applies the specified screen layout preset.
		/// </summary>
		/// <param name="preset">The target preset.</param>
		public void ApplyPreset(LayoutPreset preset)
		{
			// Mirror image of CopyToPreset: this instance takes the other preset's values, with
			// the same reset-then-copy-positive order for the same reason.
			Mode = preset.Mode;
			Direction = preset.Direction;
			Alignment = preset.Alignment;

			FloatWidth = 0;
			FloatHeight = 0;
			FloatMarginX = 0;
			FloatMarginY = 0;
			FloatWidthPercent = 0.0;
			FloatHeightPercent = 0.0;
			FloatMarginXPercent = 0.0;
			FloatMarginYPercent = 0.0;

			BlockWidth = 0;
			BlockHeight = 0;
			BlockMarginX = 0;
			BlockMarginY = 0;
			BlockWidthPercent = 0.0;
			BlockHeightPercent = 0.0;
			BlockMarginXPercent = 0.0;
			BlockMarginYPercent = 0.0;

			InlineMargin = 0;

			// The positive-only guard keeps a zero in one member of a pair from clearing the other
			// member just applied.
			if (preset.FloatWidth > 0) { FloatWidth = preset.FloatWidth; }
			if (preset.FloatHeight > 0) { FloatHeight = preset.FloatHeight; }
			if (preset.FloatMarginX > 0) { FloatMarginX = preset.FloatMarginX; }
			if (preset.FloatMarginY > 0) { FloatMarginY = preset.FloatMarginY; }
			if (preset.FloatWidthPercent > 0.0) { FloatWidthPercent = preset.FloatWidthPercent; }
			if (preset.FloatHeightPercent > 0.0) { FloatHeightPercent = preset.FloatHeightPercent; }
			if (preset.FloatMarginXPercent > 0.0) { FloatMarginXPercent = preset.FloatMarginXPercent; }
			if (preset.FloatMarginYPercent > 0.0) { FloatMarginYPercent = preset.FloatMarginYPercent; }

			if (preset.BlockWidth > 0) { BlockWidth = preset.BlockWidth; }
			if (preset.BlockHeight > 0) { BlockHeight = preset.BlockHeight; }
			if (preset.BlockMarginX > 0) { BlockMarginX = preset.BlockMarginX; }
			if (preset.BlockMarginY > 0) { BlockMarginY = preset.BlockMarginY; }
			if (preset.BlockWidthPercent > 0.0) { BlockWidthPercent = preset.BlockWidthPercent; }
			if (preset.BlockHeightPercent > 0.0) { BlockHeightPercent = preset.BlockHeightPercent; }
			if (preset.BlockMarginXPercent > 0.0) { BlockMarginXPercent = preset.BlockMarginXPercent; }
			if (preset.BlockMarginYPercent > 0.0) { BlockMarginYPercent = preset.BlockMarginYPercent; }

			if (preset.InlineMargin > 0) { InlineMargin = preset.InlineMargin; }
		}

		/// <summary>
		/// The Skype preset.
		/// </summary>
		public static LayoutPreset Skype
		{
			get
			{
				// On mobile this getter returns the same settings as the Facetime getter instead
				// of a block layout.
				if (Platform.Instance.IsMobile)
				{
					return LayoutPreset.Facetime;
				}
				else
				{
					// Each read builds a new instance, so a caller can change the result without
					// affecting later reads. Direction keeps the constructor's Horizontal. With
					// Bottom alignment, the local block sits at the bottom centre at one third of
					// each dimension, and the remote frames tile the area above it.
					return new LayoutPreset
					{
						Mode = LayoutMode.Block,
						Direction = LayoutDirection.Horizontal,
						Alignment = LayoutAlignment.Bottom,
						BlockMarginX = 10,
						BlockMarginY = 10,
						BlockWidthPercent = 1.0 / 3.0,
						BlockHeightPercent = 1.0 / 3.0,
						InlineMargin = 10
					};
				}
			}
		}

		/// <summary>
		/// The Google+ Hangouts preset.
		/// </summary>
		public static LayoutPreset GoogleHangouts
		{
			get
			{
				if (Platform.Instance.IsMobile)
				{
					// FloatMarginX = 0 runs the setter, which also zeroes the X-margin fraction,
					// so the floating remote frames sit flush against the right edge while keeping
					// 10 px from the bottom.
					return new LayoutPreset
					{
						Mode = LayoutMode.FloatRemote,
						Alignment = LayoutAlignment.BottomRight,
						FloatMarginX = 0,
						FloatMarginY = 10,
						FloatWidthPercent = 0.25,
						FloatHeightPercent = 0.25,
						InlineMargin = 5
					};
				}
				else
				{
					// No margins are set here, so the block's margins resolve to zero; the remote
					// frames fill the strip left below the top-centred block.
					return new LayoutPreset
					{
						Mode = LayoutMode.Block,
						Alignment = LayoutAlignment.Top,
						BlockWidthPercent = 2.0 / 3.0,
						BlockHeightPercent = 2.0 / 3.0,
						InlineMargin = 0
					};
				}
			}
		}

		/// <summary>
		/// The Facetime preset.
		/// </summary>
		public static LayoutPreset Facetime
		{
			get
			{
				// The local frame floats at a quarter of each dimension, 10 px from the
				// bottom-right corner, over remote frames that tile the whole area.
				return new LayoutPreset
				{
					Mode = LayoutMode.FloatLocal,
					Alignment = LayoutAlignment.BottomRight,
					FloatMarginX = 10,
					FloatMarginY = 10,
					FloatWidthPercent = 0.25,
					FloatHeightPercent = 0.25,
					InlineMargin = 0
				};
			}
		}

		/// <summary>
		/// Calculates screen layout for the provided parameters.
		/// </summary>
		/// <param name="layoutWidth">The layout width.</param>
		/// <param name="layoutHeight">The layout height.</param>
		/// <param name="remoteCount">The remote client count.</param>
		/// <param name="origin">The layout origin.</param>
		public Layout CalculateLayout(int layoutWidth, int layoutHeight, int remoteCount, LayoutOrigin origin)
		{
			// Negative sizes become 0 so every builder below works on a non-negative area.
			if (layoutWidth < 0)
			{
				layoutWidth = 0;
			}
			if (layoutHeight < 0)
			{
				layoutHeight = 0;
			}
			Layout layout = null;
			// Without remote clients the local frame fills the whole area whatever the Mode.
			if (remoteCount == 0)
			{
				layout = GetSingleLayout(layoutWidth, layoutHeight);
			}
			else if (Mode == LayoutMode.FloatLocal)
			{
				layout = GetFloatLocalLayout(layoutWidth, layoutHeight, remoteCount);
			}
			else if (Mode == LayoutMode.FloatRemote)
			{
				layout = GetFloatRemoteLayout(layoutWidth, layoutHeight, remoteCount);
			}
			else if (Mode == LayoutMode.Block)
			{
				layout = GetBlockLayout(layoutWidth, layoutHeight, remoteCount);
			}
			else
			{
				// Any Mode value other than the three tested above is laid out as one grid with
				// the local frame in one of its cells.
				layout = GetInlineLayout(layoutWidth, layoutHeight, remoteCount);
			}
			// Builders work in top-left coordinates; the mirroring to the requested origin happens
			// only here, once per frame, after all positions are final.
			LayoutPreset.TransformFrame(layout.LocalFrame, origin, layoutWidth, layoutHeight);
			foreach (LayoutFrame remoteFrame in layout.RemoteFrames)
			{
				LayoutPreset.TransformFrame(remoteFrame, origin, layoutWidth, layoutHeight);
			}
			// The area size and origin are stored on the result after clamping, so they match the
			// values used for the frames.
			layout.Width = layoutWidth;
			layout.Height = layoutHeight;
			layout.Origin = origin;
			return layout;
		}

		private static Layout GetSingleLayout(int layoutWidth, int layoutHeight)
		{
			// The whole area goes to the local frame; RemoteFrames is not set here.
			return new Layout
			{
				LocalFrame = new LayoutFrame(0, 0, layoutWidth, layoutHeight)
			};
		}

		private Layout GetFloatLocalLayout(int layoutWidth, int layoutHeight, int remoteCount)
		{
			// The remote frames tile the full area with base offset 0, and the local frame is
			// placed over them as a single floating frame.
			return new Layout
			{
				LocalFrame = CalculateFloatFrame(layoutWidth, layoutHeight),
				RemoteFrames = CalculateInlineFrames(layoutWidth, layoutHeight, remoteCount, 0, 0)
			};
		}

		private Layout GetFloatRemoteLayout(int layoutWidth, int layoutHeight, int remoteCount)
		{
			// The roles are reversed: the local frame fills the area and the remote frames are
			// stacked in a floating strip on top.
			return new Layout
			{
				LocalFrame = CalculateFillFrame(layoutWidth, layoutHeight),
				RemoteFrames = CalculateFloatFrames(layoutWidth, layoutHeight, remoteCount)
			};
		}

		private Layout GetBlockLayout(int layoutWidth, int layoutHeight, int remoteCount)
		{
			int blockMarginX;
			int blockMarginY;
			// The block's margins come back through out parameters because they decide how much
			// room is left for the remote frames, not where the block itself sits.
			LayoutFrame localFrame = CalculateBlockFrame(layoutWidth, layoutHeight, out blockMarginX, out blockMarginY);

			List<LayoutFrame> remoteFrames = new List<LayoutFrame>();
			if (Alignment == LayoutAlignment.Center)
			{
				// For Center, the remote frames are split into two groups on either side of the
				// block, the second group taking the odd one: 5 remotes give 2 and 3.
				int topCount = LayoutPreset.DivideByTwo(remoteCount);
				int bottomCount = remoteCount - topCount;

				int baseX = 0;
				int baseY = 0;
				if (Direction == LayoutDirection.Vertical)
				{
					// The block and a margin on both of its sides are cut out of the middle.
					// Example: width 1000, block 250, margin 10 gives 270 reserved, two side
					// regions of floor(730 / 2) = 365, and the second group starting at x = 635.
					int marginBlockWidth = localFrame.Width + blockMarginX + blockMarginX;
					layoutWidth = LayoutPreset.DivideByTwo(layoutWidth - marginBlockWidth);
					baseX = layoutWidth + marginBlockWidth;
				}
				else
				{
					int marginBlockHeight = localFrame.Height + blockMarginY + blockMarginY;
					// Same split along the height: the first group fills the band above the block
					// and the second starts right below the block's lower margin.
					layoutHeight = LayoutPreset.DivideByTwo(layoutHeight - marginBlockHeight);
					baseY = layoutHeight + marginBlockHeight;
				}

				if (topCount > 0)
				{
					remoteFrames.AddRange(CalculateInlineFrames(layoutWidth, layoutHeight, topCount, 0, 0));
				}
				if (bottomCount > 0)
				{
					remoteFrames.AddRange(CalculateInlineFrames(layoutWidth, layoutHeight, bottomCount, baseX, baseY));
				}
			}
			else
			{
				int baseX = 0;
				int baseY = 0;
				// Outside Center only one margin is reserved, the one between the block and the
				// remote area.
				int marginBlockWidth = localFrame.Width + blockMarginX;
				int marginBlockHeight = localFrame.Height + blockMarginY;
				if (Alignment == LayoutAlignment.Top)
				{
					// A top-aligned block pushes the remote area below it; e.g. height 600, block
					// 200, margin 10 leaves a 390 px band starting at y = 210.
					baseY = marginBlockHeight;
					layoutHeight = layoutHeight - marginBlockHeight;
				}
				else if (Alignment == LayoutAlignment.Bottom)
				{
					// The block is at the bottom, so the remote area keeps its origin and only
					// loses the block's height plus margin.
					layoutHeight = layoutHeight - marginBlockHeight;
				}
				else if (Alignment == LayoutAlignment.Left)
				{
					baseX = marginBlockWidth;
					layoutWidth = layoutWidth - marginBlockWidth;
				}
				else if (Alignment == LayoutAlignment.Right)
				{
					layoutWidth = layoutWidth - marginBlockWidth;
				}
				else if (Direction == LayoutDirection.Vertical)
				{
					// For corner alignments, a Vertical direction places the remote area beside
					// the block at full height, shifted right only when the block is on the left.
					if (Alignment == LayoutAlignment.TopLeft || Alignment == LayoutAlignment.BottomLeft)
					{
						baseX = marginBlockWidth;
					}
					layoutWidth = layoutWidth - marginBlockWidth;
				}
				else
				{
					// With a Horizontal direction, a corner block takes a full-width band at the
					// top or bottom, and the remote area starts below it only for the top corners.
					if (Alignment == LayoutAlignment.TopLeft || Alignment == LayoutAlignment.TopRight)
					{
						baseY = marginBlockHeight;
					}
					layoutHeight = layoutHeight - marginBlockHeight;
				}
				// All remaining remote frames are tiled into the reduced area at the computed
				// offset.
				remoteFrames.AddRange(CalculateInlineFrames(layoutWidth, layoutHeight, remoteCount, baseX, baseY));
			}

			return new Layout
			{
				LocalFrame = localFrame,
				RemoteFrames = remoteFrames.ToArray()
			};
		}

		private Layout GetInlineLayout(int layoutWidth, int layoutHeight, int remoteCount)
		{
			// Calculate the full layout.
			LayoutFrame[] frames = CalculateInlineFrames(layoutWidth, layoutHeight, remoteCount + 1, 0, 0);

			// Find local client index.
			int localIndex = 0;
			// The grid holds remoteCount + 1 cells; one is chosen for the local frame by Alignment
			// and removed, and localIndex stays 0 for an alignment none of these branches tests.
			if (Alignment == LayoutAlignment.TopLeft)
			{
				localIndex = 0;
			}
			else if (Alignment == LayoutAlignment.Top)
			{
				int[] topRowIndexes = GetTopRowIndexes(frames);
				// The middle entry of the top row is picked, rounding up the index: a row of 2
				// frames gives index 1, a row of 3 gives index 1.
				localIndex = topRowIndexes[LayoutPreset.DivideByTwo(topRowIndexes.Length)];
			}
			else if (Alignment == LayoutAlignment.TopRight)
			{
				if (Direction == LayoutDirection.Horizontal)
				{
					int[] topRowIndexes = GetTopRowIndexes(frames);
					// A Horizontal grid is filled row by row, so the last top-row entry is the
					// right end of that row; a Vertical grid is filled column by column, so the
					// right column's first entry is its top.
					localIndex = topRowIndexes[topRowIndexes.Length - 1];
				}
				else
				{
					int[] rightColIndexes = GetRightColumnIndexes(frames);
					localIndex = rightColIndexes[0];
				}
			}
			else if (Alignment == LayoutAlignment.Left)
			{
				int[] leftColIndexes = GetLeftColumnIndexes(frames);
				localIndex = leftColIndexes[LayoutPreset.DivideByTwo(leftColIndexes.Length)];
			}
			else if (Alignment == LayoutAlignment.Center)
			{
				if (Direction == LayoutDirection.Horizontal)
				{
					int[] centerRowIndexes = GetCenterRowIndexes(frames);
					localIndex = centerRowIndexes[LayoutPreset.DivideByTwo(centerRowIndexes.Length)];
				}
				else
				{
					int[] centerColumnIndexes = GetCenterColumnIndexes(frames);
					localIndex = centerColumnIndexes[LayoutPreset.DivideByTwo(centerColumnIndexes.Length)];
				}
			}
			else if (Alignment == LayoutAlignment.Right)
			{
				int[] rightColIndexes = GetRightColumnIndexes(frames);
				localIndex = rightColIndexes[LayoutPreset.DivideByTwo(rightColIndexes.Length)];
			}
			else if (Alignment == LayoutAlignment.BottomLeft)
			{
				if (Direction == LayoutDirection.Horizontal)
				{
					int[] bottomRowIndexes = GetBottomRowIndexes(frames);
					// Bottom-left is the first entry of the bottom row in a row-filled grid, or
					// the last entry of the left column in a column-filled one.
					localIndex = bottomRowIndexes[0];
				}
				else
				{
					int[] leftColIndexes = GetLeftColumnIndexes(frames);
					localIndex = leftColIndexes[leftColIndexes.Length - 1];
				}
			}
			else if (Alignment == LayoutAlignment.Bottom)
			{
				int[] bottomRowIndexes = GetBottomRowIndexes(frames);
				localIndex = bottomRowIndexes[LayoutPreset.DivideByTwo(bottomRowIndexes.Length)];
			}
			else if (Alignment == LayoutAlignment.BottomRight)
			{
				// Frames are produced in fill order, so the last frame is the final cell of the
				// last row or column.
				localIndex = frames.Length - 1;
			}

			// Build layout.
			return new Layout
			{
				LocalFrame = frames[localIndex],
				RemoteFrames = SpliceLayoutFrame(frames, localIndex)
			};
		}

		/// <summary>
		/// Rows are identified by exact equality with the smallest Y; a first pass counts matches
		/// to size the array and a second pass fills it with indexes in ascending order.
		/// </summary>
		private int[] GetTopRowIndexes(LayoutFrame[] frames)
		{
			int yMin = GetYMin(frames);
			int count = 0;
			for (int i = 0; i < frames.Length; i++)
			{
				if (frames[i].Y == yMin)
				{
					count++;
				}
			}
			int index = 0;
			int[] indexes = new int[count];
			for (int i = 0; i < frames.Length; i++)
			{
				if (frames[i].Y == yMin)
				{
					indexes[index++] = i;
				}
			}
			return indexes;
		}

		private int[] GetBottomRowIndexes(LayoutFrame[] frames)
		{
			int yMax = GetYMax(frames);
			int count = 0;
			for (int i = 0; i < frames.Length; i++)
			{
				if (frames[i].Y == yMax)
				{
					count++;
				}
			}
			int index = 0;
			int[] indexes = new int[count];
			for (int i = 0; i < frames.Length; i++)
			{
				if (frames[i].Y == yMax)
				{
					indexes[index++] = i;
				}
			}
			return indexes;
		}

		private int[] GetLeftColumnIndexes(LayoutFrame[] frames)
		{
			int xMin = GetXMin(frames);
			int count = 0;
			for (int i = 0; i < frames.Length; i++)
			{
				if (frames[i].X == xMin)
				{
					count++;
				}
			}
			int index = 0;
			int[] indexes = new int[count];
			for (int i = 0; i < frames.Length; i++)
			{
				if (frames[i].X == xMin)
				{
					indexes[index++] = i;
				}
			}
			return indexes;
		}

		private int[] GetRightColumnIndexes(LayoutFrame[] frames)
		{
			int xMax = GetXMax(frames);
			int count = 0;
			for (int i = 0; i < frames.Length; i++)
			{
				if (frames[i].X == xMax)
				{
					count++;
				}
			}
			int index = 0;
			int[] indexes = new int[count];
			for (int i = 0; i < frames.Length; i++)
			{
				if (frames[i].X == xMax)
				{
					indexes[index++] = i;
				}
			}
			return indexes;
		}

		private int[] GetCenterRowIndexes(LayoutFrame[] frames)
		{
			int yMid = GetYMid(frames);
			int count = 0;
			for (int i = 0; i < frames.Length; i++)
			{
				if (frames[i].Y == yMid)
				{
					count++;
				}
			}
			int index = 0;
			int[] indexes = new int[count];
			for (int i = 0; i < frames.Length; i++)
			{
				if (frames[i].Y == yMid)
				{
					indexes[index++] = i;
				}
			}
			return indexes;
		}

		private int[] GetCenterColumnIndexes(LayoutFrame[] frames)
		{
			int xMid = GetXMid(frames);
			int count = 0;
			for (int i = 0; i < frames.Length; i++)
			{
				if (frames[i].X == xMid)
				{
					count++;
				}
			}
			int index = 0;
			int[] indexes = new int[count];
			for (int i = 0; i < frames.Length; i++)
			{
				if (frames[i].X == xMid)
				{
					indexes[index++] = i;
				}
			}
			return indexes;
		}

		private static int GetXMin(LayoutFrame[] frames)
		{
			if (frames.Length == 0)
			{
				return frames[0].X;
			}
			// Linear scan starting from the first frame; the Max variants below follow the same
			// pattern.
			int min = frames[0].X;
			for (int i = 1; i < frames.Length; i++)
			{
				LayoutFrame frame = frames[i];
				if (frame.X < min)
				{
					min = frame.X;
				}
			}
			return min;
		}

		private static int GetYMin(LayoutFrame[] frames)
		{
			if (frames.Length == 0)
			{
				return frames[0].Y;
			}
			int min = frames[0].Y;
			for (int i = 1; i < frames.Length; i++)
			{
				LayoutFrame frame = frames[i];
				if (frame.Y < min)
				{
					min = frame.Y;
				}
			}
			return min;
		}

		private static int GetXMax(LayoutFrame[] frames)
		{
			if (frames.Length == 0)
			{
				return frames[0].X;
			}
			int max = frames[0].X;
			for (int i = 1; i < frames.Length; i++)
			{
				LayoutFrame frame = frames[i];
				if (frame.X > max)
				{
					max = frame.X;
				}
			}
			return max;
		}

		private static int GetYMax(LayoutFrame[] frames)
		{
			if (frames.Length == 0)
			{
				return frames[0].Y;
			}
			int max = frames[0].Y;
			for (int i = 1; i < frames.Length; i++)
			{
				LayoutFrame frame = frames[i];
				if (frame.Y > max)
				{
					max = frame.Y;
				}
			}
			return max;
		}

		private static int GetXMid(LayoutFrame[] frames)
		{
			int xMin = GetXMin(frames);
			int xMax = GetXMax(frames);
			if (xMin == xMax)
			{
				return xMin;
			}
			int xMid = LayoutPreset.DivideByTwo(xMin + xMax);
			// Returns the X of an existing frame closest to the midpoint of the extremes, not the
			// midpoint itself. For X values 0, 100, 200 the midpoint 100 matches; for 0 and 150
			// the midpoint is 75, both are 75 away, and the strict comparison keeps the first
			// frame's X.
			int mid = frames[0].X;
			int distance = MathAssistant.Abs(xMid - mid);
			for (int i = 1; i < frames.Length; i++)
			{
				LayoutFrame frame = frames[i];
				int frameDistance = MathAssistant.Abs(xMid - frame.X);
				if (frameDistance < distance)
				{
					mid = frame.X;
					distance = frameDistance;
				}
			}
			return mid;
		}

		private static int GetYMid(LayoutFrame[] frames)
		{
			int yMin = GetYMin(frames);
			int yMax = GetYMax(frames);
			if (yMin == yMax)
			{
				return yMin;
			}
			int yMid = LayoutPreset.DivideByTwo(yMin + yMax);
			int mid = frames[0].Y;
			int distance = MathAssistant.Abs(yMid - mid);
			for (int i = 1; i < frames.Length; i++)
			{
				LayoutFrame frame = frames[i];
				int frameDistance = MathAssistant.Abs(yMid - frame.Y);
				if (frameDistance < distance)
				{
					mid = frame.Y;
					distance = frameDistance;
				}
			}
			return mid;
		}

		private static LayoutFrame[] SpliceLayoutFrame(LayoutFrame[] frames, int index)
		{
			// Returns the frames without the one at index, order preserved: for 4 frames and index
			// 1 the result is frames 0, 2, 3.
			int start = index + 1;
			return MergeLayoutFrames(
				TakeLayoutFrames(frames, 0, index),
				TakeLayoutFrames(frames, start, frames.Length - start)
			);
		}

		private static LayoutFrame[] TakeLayoutFrames(LayoutFrame[] frames, int start, int length)
		{
			// Copies length frames beginning at start; a length of 0 gives an empty array, which
			// happens when index is the first or last position.
			LayoutFrame[] result = new LayoutFrame[length];
			for (int i = 0; i < result.Length; i++)
			{
				result[i] = frames[start + i];
			}
			return result;
		}

		private static LayoutFrame[] MergeLayoutFrames(LayoutFrame[] firstFrames, LayoutFrame[] lastFrames)
		{
			// Concatenation: the first array's frames come first, followed by the second's.
			int firstLength = firstFrames.Length;
			int lastLength = lastFrames.Length;
			LayoutFrame[] frames = new LayoutFrame[firstLength + lastLength];
			for (int i = 0; i < firstLength; i++)
			{
				frames[i] = firstFrames[i];
			}
			for (int j = 0; j < lastLength; j++)
			{
				frames[j + firstLength] = lastFrames[j];
			}
			return frames;
		}

		private LayoutFrame CalculateFillFrame(int layoutWidth, int layoutHeight)
		{
			// Covers the whole area from the top-left corner.
			return new LayoutFrame(0, 0, layoutWidth, layoutHeight);
		}

		private LayoutFrame CalculateFloatFrame(int layoutWidth, int layoutHeight)
		{
			// A single floating frame is a strip of one, so it uses the same sizing and alignment
			// rules as the remote strip.
			return CalculateFloatFrames(layoutWidth, layoutHeight, 1)[0];
		}

		private LayoutFrame CalculateBlockFrame(int layoutWidth, int layoutHeight, out int marginX, out int marginY)
		{
			// When neither the pixel value nor the fraction is set, 0.25 is written into the
			// preset itself, so the default persists after the call.
			if (BlockWidth == 0 && BlockWidthPercent == 0.0)
			{
				BlockWidthPercent = 0.25;
			}
			if (BlockHeight == 0 && BlockHeightPercent == 0.0)
			{
				BlockHeightPercent = 0.25;
			}

			// A positive pixel value wins; otherwise the fraction is applied and truncated, e.g.
			// 800 * 0.25 = 200.
			int blockWidth = BlockWidth > 0 ? BlockWidth : (int)(layoutWidth * BlockWidthPercent);
			int blockHeight = BlockHeight > 0 ? BlockHeight : (int)(layoutHeight * BlockHeightPercent);
			marginX = BlockMarginX > 0 ? BlockMarginX : (int)(layoutWidth * BlockMarginXPercent);
			marginY = BlockMarginY > 0 ? BlockMarginY : (int)(layoutHeight * BlockMarginYPercent);

			// The block is placed flush with the aligned edges; its margins are not applied to its
			// own position. Centred positions use DivideByTwo, which floors, so a block wider than
			// the layout gets a negative x.
			int x = 0;
			switch (Alignment)
			{
				case LayoutAlignment.TopLeft:
				case LayoutAlignment.Left:
				case LayoutAlignment.BottomLeft:
					x = 0;
					break;
				case LayoutAlignment.Top:
				case LayoutAlignment.Center:
				case LayoutAlignment.Bottom:
					x = LayoutPreset.DivideByTwo(layoutWidth - blockWidth);
					break;
				case LayoutAlignment.TopRight:
				case LayoutAlignment.Right:
				case LayoutAlignment.BottomRight:
					x = layoutWidth - blockWidth;
					break;
			}

			int y = 0;
			switch (Alignment)
			{
				case LayoutAlignment.TopLeft:
				case LayoutAlignment.Top:
				case LayoutAlignment.TopRight:
					y = 0;
					break;
				case LayoutAlignment.Left:
				case LayoutAlignment.Center:
				case LayoutAlignment.Right:
					y = LayoutPreset.DivideByTwo(layoutHeight - blockHeight);
					break;
				case LayoutAlignment.BottomLeft:
				case LayoutAlignment.Bottom:
				case LayoutAlignment.BottomRight:
					y = layoutHeight - blockHeight;
					break;
			}

			return new LayoutFrame(x, y, blockWidth, blockHeight);
		}

		private LayoutFrame[] CalculateFloatFrames(int layoutWidth, int layoutHeight, int count)
		{
			// Calculate defaults.
			if (FloatWidth == 0 && FloatWidthPercent == 0.0)
			{
				FloatWidthPercent = 0.25;
			}
			if (FloatHeight == 0 && FloatHeightPercent == 0.0)
			{
				FloatHeightPercent = 0.25;
			}

			// Calculate values.
			int floatWidth = FloatWidth > 0 ? FloatWidth : (int)(layoutWidth * FloatWidthPercent);
			// The float values resolve the same way as the block values: pixels if positive,
			// otherwise the fraction times the layout size, truncated.
			int floatHeight = FloatHeight > 0 ? FloatHeight : (int)(layoutHeight * FloatHeightPercent);
			int marginX = FloatMarginX > 0 ? FloatMarginX : (int)(layoutWidth * FloatMarginXPercent);
			int marginY = FloatMarginY > 0 ? FloatMarginY : (int)(layoutHeight * FloatMarginYPercent);

			// Calculate adjusted width/height.
			if (Direction == LayoutDirection.Horizontal)
			{
				// The strip grows along Direction by one frame size per frame, capped at the
				// layout size. Example: width 800 at 0.25 gives 200 per frame, so 3 frames make a
				// 600 px strip, and 5 frames are capped at 800.
				floatWidth = MathAssistant.Min(layoutWidth, floatWidth * count);
			}
			else
			{
				floatHeight = MathAssistant.Min(layoutHeight, floatHeight * count);
			}

			// Frames are tiled in the strip's own box at the origin and then shifted in place,
			// first vertically and then horizontally, according to Alignment.
			LayoutFrame[] frames = CalculateInlineFrames(floatWidth, floatHeight, count, 0, 0);
			switch (Alignment)
			{
				case LayoutAlignment.TopLeft:
				case LayoutAlignment.Top:
				case LayoutAlignment.TopRight:
					foreach (LayoutFrame frame in frames) { frame.Y += marginY; }
					break;

				case LayoutAlignment.Left:
				case LayoutAlignment.Center:
				case LayoutAlignment.Right:
					{
						// Middle alignments centre the strip and ignore the Y margin.
						int baseY = LayoutPreset.DivideByTwo(layoutHeight - floatHeight);
						foreach (LayoutFrame frame in frames) { frame.Y += baseY; }
					}
					break;

				case LayoutAlignment.BottomLeft:
				case LayoutAlignment.Bottom:
				case LayoutAlignment.BottomRight:
					{
						// The margin is measured from the far edge: height 600, strip 150 and
						// margin 10 put the strip at y = 440.
						int baseY = layoutHeight - floatHeight - marginY;
						foreach (LayoutFrame frame in frames) { frame.Y += baseY; }
					}
					break;
			}
			switch (Alignment)
			{
				case LayoutAlignment.TopLeft:
				case LayoutAlignment.Left:
				case LayoutAlignment.BottomLeft:
					foreach (LayoutFrame frame in frames) { frame.X += marginX; }
					break;

				case LayoutAlignment.Top:
				case LayoutAlignment.Center:
				case LayoutAlignment.Bottom:
					{
						int baseX = LayoutPreset.DivideByTwo(layoutWidth - floatWidth);
						foreach (LayoutFrame frame in frames) { frame.X += baseX; }
					}
					break;

				case LayoutAlignment.TopRight:
				case LayoutAlignment.Right:
				case LayoutAlignment.BottomRight:
					{
						// Width 800, strip 600 and margin 10 give x = 190, so the strip ends 10 px
						// from the right edge.
						int baseX = layoutWidth - floatWidth - marginX;
						foreach (LayoutFrame frame in frames) { frame.X += baseX; }
					}
					break;
			}
			return frames;
		}

		private LayoutFrame[] CalculateInlineFrames(int layoutWidth, int layoutHeight, int count, int baseX, int baseY)
		{
			// The grid is sized for the area plus one InlineMargin, because each cell includes a
			// trailing margin that CalculateInlineFrame removes. The last frame then ends exactly
			// at the area's edge.
			List<LayoutFrame> frames = new List<LayoutFrame>();

			// Calculate table.
			LayoutTable table = CalculateTable(layoutWidth + InlineMargin, layoutHeight + InlineMargin, count);
			// These four values come from the CalculateTable search below, so the chosen column
			// and row counts depend on the area's aspect ratio as well as on count.
			int columnCount = table.ColumnCount;
			int rowCount = table.RowCount;
			int cellWidth = table.CellWidth;
			int cellHeight = table.CellHeight;

			// Calculate table margin.
			int cellMargin = LayoutPreset.DivideByTwo(InlineMargin);

			if (Direction == LayoutDirection.Horizontal)
			{
				// Loop over rows to lay out the remote frames horizontally.
				int remoteClientsDrawn = 0;
				int cellY = baseY + cellMargin;
				// This is the number of pixels lost when flooring the cell height; the first that
				// many rows each get 1 extra pixel. Height 100 over 3 rows gives cells of 33, one
				// leftover pixel, and rows of 34, 33, 33.
				int resizeNItemsY = layoutHeight - (rowCount * cellHeight) + InlineMargin;
				for (int rowIndex = 0; rowIndex < rowCount; rowIndex++)
				{
					// Calculate cell height adjustment.
					int cellHeightAdjustment = rowIndex < resizeNItemsY ? 1 : 0;

					// Calculate column count for current row.
					int columnCountRow = columnCount;
					if (rowIndex == rowCount - 1)
					{
						// The last row takes whatever is left over, which can be fewer than a full
						// row.
						columnCountRow = count - remoteClientsDrawn;
					}

					// Loop over columns to lay out remote frames.
					int cellX = baseX + cellMargin;
					// When there are several rows, the last row is laid out as its own table in
					// the area below the rows already placed. For 5 frames in 300x200 the grid is
					// 3x2 with 100 px cells, and the last 2 frames share the remaining 300x100 as
					// two 150x100 cells. A single-row grid skips this, since recursing with the
					// same arguments would never end.
					if (rowIndex == rowCount - 1 && rowCount > 1)
					{
						int layoutWidthOffset = cellX - cellMargin;
						int layoutHeightOffset = cellY - cellMargin;
						// Here layoutWidthOffset equals baseX, so the width passed on is the full
						// layoutWidth, and the height is what remains below the rows already
						// placed.
						frames.AddRange(this.CalculateInlineFrames(baseX + layoutWidth - layoutWidthOffset, baseY + layoutHeight - layoutHeightOffset, columnCountRow, layoutWidthOffset, layoutHeightOffset));
					}
					else
					{
						// Leftover width from flooring is spread one pixel per column from the
						// left, so the row fills the full width.
						int resizeNItemsX = layoutWidth - (columnCountRow * cellWidth) + InlineMargin;
						for (int columnIndex = 0; columnIndex < columnCountRow; columnIndex++)
						{
							// Calculate cell width adjustment.
							int cellWidthAdjustment = columnIndex < resizeNItemsX ? 1 : 0;

							// Add remote frame.
							LayoutFrame frame = CalculateInlineFrame(cellX, cellY, cellWidth + cellWidthAdjustment, cellHeight + cellHeightAdjustment);
							frames.Add(frame);

							// Increment cell x.
							cellX += cellWidth + cellWidthAdjustment;

							// Increment count of remote clients drawn.
							remoteClientsDrawn++;
						}
					}

					// Increment cell y.
					cellY += cellHeight + cellHeightAdjustment;
				}
			}
			else
			{
				// Loop over columns to lay out the remote frames vertically.
				int remoteClientsDrawn = 0;
				int cellX = baseX + cellMargin;
				// Column-first mirror of the horizontal case: leftover width goes one pixel per
				// column, and the last column is laid out recursively in the remaining strip.
				int resizeNItemsX = layoutWidth - (columnCount * cellWidth) + InlineMargin;
				for (int columnIndex = 0; columnIndex < columnCount; columnIndex++)
				{
					// Calculate cell width adjustment.
					int cellWidthAdjustment = columnIndex < resizeNItemsX ? 1 : 0;

					// Calculate row count for current column.
					int rowCountColumn = rowCount;
					if (columnIndex == columnCount - 1)
					{
						rowCountColumn = count - remoteClientsDrawn;
					}

					// Loop over rows to lay out remote frames.
					int cellY = baseY + cellMargin;
					// As with rows, recursion happens only when there is more than one column.
					if (columnIndex == columnCount - 1 && columnCount > 1)
					{
						int layoutWidthOffset = cellX - cellMargin;
						int layoutHeightOffset = cellY - cellMargin;
						frames.AddRange(this.CalculateInlineFrames(baseX + layoutWidth - layoutWidthOffset, baseY + layoutHeight - layoutHeightOffset, rowCountColumn, layoutWidthOffset, layoutHeightOffset));
					}
					else
					{
						int resizeNItemsY = layoutHeight - (rowCountColumn * cellHeight) + InlineMargin;
						for (int rowIndex = 0; rowIndex < rowCountColumn; rowIndex++)
						{
							// Calculate cell height adjustment.
							int cellHeightAdjustment = rowIndex < resizeNItemsY ? 1 : 0;

							// Add remote frame.
							LayoutFrame frame = CalculateInlineFrame(cellX, cellY, cellWidth + cellWidthAdjustment, cellHeight + cellHeightAdjustment);
							frames.Add(frame);

							// Increment cell y.
							cellY += cellHeight + cellHeightAdjustment;

							// Increment count of remote clients drawn.
							remoteClientsDrawn++;
						}
					}

					// Increment cell x.
					cellX += cellWidth + cellWidthAdjustment;
				}
			}
			return frames.ToArray();
		}

		private LayoutFrame CalculateInlineFrame(int cellX, int cellY, int cellWidth, int cellHeight)
		{
			// Shifts the cell back by half the margin and shrinks it by the whole margin. Example:
			// width 300, margin 10, 3 columns gives cells of 104, 103, 103 and frames at x = 0,
			// 104, 207, each 94 or 93 wide, with 10 px gaps and flush edges.
			int cellMargin = LayoutPreset.DivideByTwo(InlineMargin);
			int x = cellX - cellMargin;
			int y = cellY - cellMargin;
			int width = cellWidth - InlineMargin;
			int height = cellHeight - InlineMargin;
			return new LayoutFrame(x, y, width, height);
		}

		private static LayoutTable CalculateTable(int tableWidth, int tableHeight, int count)
		{
			// Tries every column count from count down to 1. Each try uses the fewest rows that
			// fit, ceil(count / c), and the one whose smaller cell side is largest wins.
			double matchWidth = 0;
			double columns = 1;
			double rows = 1;
			for (double c = count; c >= 1; c--)
			{
				double r = MathAssistant.Ceil(count / c);
				double cellWidth = tableWidth / c;
				double cellHeight = tableHeight / r;
				double cellHeightAdjustedWidth = cellWidth < cellHeight ? cellWidth : cellHeight;
				// Because of >= and the downward loop, a tie goes to the smaller column count. For
				// 5 cells in 300x200 the scores are 60, 75, 100, 66.7 and 40 for 5 down to 1
				// columns, so 3 columns by 2 rows win.
				if (cellHeightAdjustedWidth >= matchWidth)
				{
					matchWidth = cellHeightAdjustedWidth;
					columns = c;
					rows = r;
				}
			}
			// Cells are floored to whole pixels; CalculateInlineFrames hands the lost pixels back
			// one at a time.
			int tableCellWidth = (int)MathAssistant.Floor(tableWidth / columns);
			int tableCellHeight = (int)MathAssistant.Floor(tableHeight / rows);
			return new LayoutTable((int)columns, (int)rows, tableCellWidth, tableCellHeight);
		}

		internal static void TransformFrame(LayoutFrame frame, LayoutOrigin origin, int layoutWidth, int layoutHeight)
		{
			// TopLeft, and any origin not listed, leaves the frame untouched; the other origins
			// flip one or both axes.
			bool x = false;
			bool y = false;
			switch (origin)
			{
				case LayoutOrigin.BottomLeft:
					y = true;
					break;
				case LayoutOrigin.BottomRight:
					x = true;
					y = true;
					break;
				case LayoutOrigin.TopRight:
					x = true;
					break;
			}
			if (x)
			{
				// Mirrors the frame horizontally, keeping its size: width 800 with a frame at x =
				// 10 and 200 wide moves it to x = 590.
				frame.X = layoutWidth - frame.X - frame.Width;
			}
			if (y)
			{
				frame.Y = layoutHeight - frame.Y - frame.Height;
			}
		}

		private static int DivideByTwo(int value)
		{
			// Floors instead of truncating toward zero, so negative values round down: -5 gives
			// -3, where integer division would give -2.
			return (int)MathAssistant.Floor(value / 2.0);
		}
	}
}
