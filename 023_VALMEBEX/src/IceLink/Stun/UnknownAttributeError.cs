using System;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Stun
{
	/// <summary>
	/// Unknown Attribute error.
	/// </summary>
	[ComVisible(true)]
	public class UnknownAttributeError
		: Error
	{
		/// <summary>
		/// Builds "code message" and, when the error carries a list, appends each unknown type. A
		/// null Message is replaced by the default text and kept on the object, so later calls
		/// reuse it.
		/// </summary>
		public override string GetDescription()
		{
			var result = Code.ToString();
			if (Message == null)
			{
				Message = "Server responded with 420 Unknown Attribute.";
			}
			result += " " + Message.Trim();
			if (UnknownAttributes != null)
			{
				result += " . Unknow types:";
				// An empty list still prints " None." so a reader can tell "no types listed" apart
				// from "no attribute at all".
				if (UnknownAttributes.Types.Length == 0)
				{
					result += " None.";
				}
				foreach (var item in UnknownAttributes.Types)
				{
					result += " " + item.ToString();
				}
			}
			return result;
		}

		/// <summary>
		/// Gets unknown attributes.
		/// </summary>
        public UnknownAttributesAttribute UnknownAttributes
        {
            get; private set;
        }

        /// <summary>
		/// Constructs a new unknown attribute error.
		/// </summary>
        /// <param name="unknownAttributes">The unknown attributes.</param>
        public UnknownAttributeError(UnknownAttributesAttribute unknownAttributes)
            : this(null, unknownAttributes)
		{

		}

        /// <summary>
		/// Constructs a new unknown attribute error.
		/// </summary>
        /// <param name="message">A message to respond with.</param>
		/// <param name="unknownAttributes">The unknown attributes.</param>
        public UnknownAttributeError(string message, UnknownAttributesAttribute unknownAttributes)
			: base(VALMEBEX.IceLink.ErrorCode.StunUnknownAttribute, message)
		{
			UnknownAttributes = unknownAttributes;
		}
	}
}
