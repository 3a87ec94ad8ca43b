using System;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Stun.Ice
{
	/// <summary>
	/// USE-CANDIDATE attribute as described in ICE 19.1: a flag with no value that nominates the
	/// pair being checked.
	/// </summary>
	[ComVisible(true)]
	public class UseCandidateAttribute
		: Attribute
	{
		public static UseCandidateAttribute ReadValueFrom(DataBuffer buffer, int offset)
		{
			return new UseCandidateAttribute();
		}

		public override int TypeValue
		{
			get { return Attribute.UseCandidateType; }
		}

		protected override int GetValueLength()
		{
			return 0;
		}

		protected override void WriteValueTo(DataBuffer buffer, int offset)
		{
		}

		public override string ToString()
		{
			return "USE-CANDIDATE";
		}
	}
}
