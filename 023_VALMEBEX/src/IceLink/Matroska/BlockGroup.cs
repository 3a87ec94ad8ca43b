/*
 * Parses and serializes a Matroska BlockGroup: one Block, any number of signed ReferenceBlock
 * values and an optional BlockDuration. The byte constructor reads ID/value pairs until the bytes
 * run out and logs unknown IDs. GetInnerBytes writes the block first, then the references, then
 * the duration.
 */
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using VALMEBEX.IceLink;

namespace VALMEBEX.IceLink.Matroska
{
	[ComVisible(true)]
	public class BlockGroup : Element
	{
		public static byte[] EbmlId { get { return new byte[] { 160 }; } }
		public override byte[] Id { get { return EbmlId; } }

		private static byte[] ReferenceBlockId = new byte[] { 251 };
		private static byte[] BlockDurationId = new byte[] { 155 };

		public BlockGroup()
		{
		}

		public BlockGroup(byte[] bytes)
			: this()
		{
			var refs = new List<long>();
			var a = 0;
			while (a < bytes.Length)
			{
				int b;
				var id = ReadId(bytes, a, out b);
				a = b;

				int c;
				var value = ReadValue(bytes, a, out c);
				a = c;

				// A later Block child replaces an earlier one.
				if (Compare(id, Block.EbmlId))
				{
					Block = new Block(value);
					continue;
				}

				if (Compare(id, ReferenceBlockId))
				{
					refs.Add(ReadSignedInteger(value));
					continue;
				}

				if (Compare(id, BlockDurationId))
				{
					BlockDuration = ReadSignedInteger(value);
					continue;
				}

				Log.Warn("Unrecognized ID in MatroskaBlockGroup: " + BitAssistant.GetHexString(id));
			}

			// ReferenceBlocks stays null when there are none, and GetInnerBytes then writes no
			// references.
			if (refs.Count > 0)
			{
				var refsArr = new long[refs.Count];
				for (var b = 0; b < refs.Count; b++)
				{
					refsArr[b] = refs[b];
				}
				ReferenceBlocks = refsArr;
			}
		}

		public Block Block { get; set; }

		public long[] ReferenceBlocks { get; set; }

		public long? BlockDuration { get; set; }

		protected override byte[] GetInnerBytes()
		{
			// Without a Block the group returns null, and its references and duration are not
			// written.
			if (Block == null)
			{
				return null;
			}

			var outputStream = new ByteOutputStream();

			outputStream.WriteBuffer(Block.GetBytes());

			if (ReferenceBlocks != null)
			{
				foreach (var value in ReferenceBlocks)
				{
					WriteSignedInteger(value, ReferenceBlockId, outputStream);
				}
			}

			if (BlockDuration != null)
			{
				WriteSignedInteger(BlockDuration.Value, BlockDurationId, outputStream);
			}

			return outputStream.ToArray();
		}
	}
}
