/*
 * Models a Matroska Cluster: a timecode, optional position and previous-size values, and lists of
 * BlockGroups and SimpleBlocks. The byte constructor sorts the child elements into these fields.
 * GetInnerBytes writes the timecode, the optional values, all BlockGroups and then all
 * SimpleBlocks, so an interleaved order read from bytes is not kept. Merge folds another cluster
 * into this one: it rebases the other cluster's block timecodes onto this cluster's timecode and
 * merges the lists by timecode.
 */
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using VALMEBEX.IceLink;

namespace VALMEBEX.IceLink.Matroska
{
	[ComVisible(true)]
	public class Cluster : Element
	{
		public static byte[] EbmlId { get { return new byte[] { 31, 67, 182, 117 }; } }
		public override byte[] Id { get { return EbmlId; } }

		private static byte[] TimecodeId = new byte[] { 231 };
		private static byte[] PositionId = new byte[] { 167 };
		private static byte[] PrevSizeId = new byte[] { 171 };

		public Cluster()
			: base()
		{
		}

		public Cluster(byte[] bytes)
			: this()
		{
			var blockGroups = new List<BlockGroup>();
			var simpleBlocks = new List<SimpleBlock>();

			var a = 0;
			while (a < bytes.Length)
			{
				int b;
				var id = ReadId(bytes, a, out b);
				a = b;

				int c;
				var value = ReadValue(bytes, a, out c);
				a = c;

				if (Compare(id, TimecodeId))
				{
					Timecode = ReadUnsignedInteger(value);
					continue;
				}

				if (Compare(id, PositionId))
				{
					Position = ReadUnsignedInteger(value);
					continue;
				}

				if (Compare(id, PrevSizeId))
				{
					PrevSize = ReadUnsignedInteger(value);
					continue;
				}

				if (Compare(id, BlockGroup.EbmlId))
				{
					blockGroups.Add(new BlockGroup(value));
					continue;
				}

				if (Compare(id, SimpleBlock.EbmlId))
				{
					simpleBlocks.Add(new SimpleBlock(value));
					continue;
				}

				Log.Warn("Unrecognized ID in MatroskaCluster: " + BitAssistant.GetHexString(id));
			}

			// Each list stays null when no child of that kind was found.
			if (blockGroups.Count > 0)
			{
				BlockGroups = blockGroups.ToArray();
			}

			if (simpleBlocks.Count > 0)
			{
				SimpleBlocks = simpleBlocks.ToArray();
			}
		}

		public long Timecode { get; set; }

		public long? Position { get; set; }

		public long? PrevSize { get; set; }

		public BlockGroup[] BlockGroups { get; set; }

		public SimpleBlock[] SimpleBlocks { get; set; }

		protected override byte[] GetInnerBytes()
		{
			var outputStream = new ByteOutputStream();

			// The timecode is always written, even when it equals DefaultTimecode.
			WriteUnsignedInteger(Timecode, TimecodeId, outputStream);

			if (Position != null)
			{
				WriteUnsignedInteger(Position.Value, PositionId, outputStream);
			}

			if (PrevSize != null)
			{
				WriteUnsignedInteger(PrevSize.Value, PrevSizeId, outputStream);
			}

			if (BlockGroups != null)
			{
				foreach (var value in BlockGroups)
				{
					outputStream.WriteBuffer(value.GetBytes());
				}
			}

			if (SimpleBlocks != null)
			{
				foreach (var value in SimpleBlocks)
				{
					outputStream.WriteBuffer(value.GetBytes());
				}
			}

			return outputStream.ToArray();
		}

		public static long DefaultTimecode { get { return 0; } }

		public void Merge(Cluster cluster)
		{
			if (cluster != null)
			{
				if (cluster.BlockGroups != null)
				{
					foreach (var bg in cluster.BlockGroups)
					{
						// Block timecodes are relative to their cluster, so the gap between the
						// two cluster timecodes is added. A block at 50 in a cluster at 4000,
						// merged into one at 1000, becomes 3050. This changes the blocks of the
						// cluster passed in, and every group must have a Block.
						bg.Block.Timecode += (int)(cluster.Timecode - Timecode);
					}
				}

				if (cluster.SimpleBlocks != null)
				{
					foreach (var b in cluster.SimpleBlocks)
					{
						b.Timecode += (int)(cluster.Timecode - Timecode);
					}
				}

				if (BlockGroups != null)
				{
					if (cluster.BlockGroups != null)
					{
						var blockGroups = new List<BlockGroup>();

						var a1 = 0;
						var a2 = 0;
						// Two-pointer merge: each step takes the smaller timecode, and this
						// cluster's group wins ties. The result is ordered only if both inputs
						// are.
						while (a1 < BlockGroups.Length || a2 < cluster.BlockGroups.Length)
						{
							BlockGroup b1 = null;
							if (a1 < BlockGroups.Length) { b1 = BlockGroups[a1]; }

							BlockGroup b2 = null;
							if (a2 < cluster.BlockGroups.Length) { b2 = cluster.BlockGroups[a2]; }

							if (b1 != null && b2 != null)
							{
								if (b1.Block.Timecode <= b2.Block.Timecode)
								{
									blockGroups.Add(b1);
									a1++;
								}
								else
								{
									blockGroups.Add(b2);
									a2++;
								}
							}
							else if (b1 != null)
							{
								blockGroups.Add(b1);
								a1++;
							}
							else if (b2 != null)
							{
								blockGroups.Add(b2);
								a2++;
							}
						}

						BlockGroups = blockGroups.ToArray();
					}
				}
				else
				{
					// With no groups of its own, this cluster takes the other cluster's array; if
					// only the other has none, this cluster's groups stay as they are.
					BlockGroups = cluster.BlockGroups;
				}

				if (SimpleBlocks != null)
				{
					if (cluster.SimpleBlocks != null)
					{
						var simpleBlocks = new List<SimpleBlock>();

						var a1 = 0;
						var a2 = 0;
						// The same merge for SimpleBlocks, with ties again going to this cluster's
						// block.
						while (a1 < SimpleBlocks.Length || a2 < cluster.SimpleBlocks.Length)
						{
							SimpleBlock b1 = null;
							if (a1 < SimpleBlocks.Length) { b1 = SimpleBlocks[a1]; }

							SimpleBlock b2 = null;
							if (a2 < cluster.SimpleBlocks.Length) { b2 = cluster.SimpleBlocks[a2]; }

							if (b1 != null && b2 != null)
							{
								if (b1.Timecode <= b2.Timecode)
								{
									simpleBlocks.Add(b1);
									a1++;
								}
								else
								{
									simpleBlocks.Add(b2);
									a2++;
								}
							}
							else if (b1 != null)
							{
								simpleBlocks.Add(b1);
								a1++;
							}
							else if (b2 != null)
							{
								simpleBlocks.Add(b2);
								a2++;
							}
						}

						SimpleBlocks = simpleBlocks.ToArray();
					}
				}
				else
				{
					SimpleBlocks = cluster.SimpleBlocks;
				}
			}
		}

	}
}
