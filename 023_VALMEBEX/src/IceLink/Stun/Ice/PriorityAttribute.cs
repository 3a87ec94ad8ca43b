using System;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Stun.Ice
{
	/// <summary>
	/// PRIORITY attribute as described in ICE 19.1: the priority of the peer-reflexive candidate
	/// that a check would discover, as an unsigned 32-bit value.
	/// </summary>
	[ComVisible(true)]
	public class PriorityAttribute
		: Attribute
	{
		private PriorityAttribute()
		{
		}

		public PriorityAttribute(long priority)
		{
			Priority = priority;
		}

		public static PriorityAttribute ReadValueFrom(DataBuffer buffer, int offset)
		{
			return new PriorityAttribute
			{
				Priority = buffer.Read32(offset)
			};
		}

		public long Priority { get; set; }

		public override int TypeValue
		{
			get { return Attribute.PriorityType; }
		}

		protected override int GetValueLength()
		{
			return 4;
		}

		protected override void WriteValueTo(DataBuffer buffer, int offset)
		{
			buffer.Write32(Priority, offset);
		}

		public override string ToString()
		{
			return string.Format("PRIORITY {0}", Priority.ToString());
		}
	}
}
