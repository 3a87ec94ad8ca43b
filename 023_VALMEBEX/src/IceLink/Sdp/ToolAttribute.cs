using System;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Sdp
{
	/// <summary>
	/// A tool attribute.
	/// </summary>
	[ComVisible(true)]
	public class ToolAttribute : Attribute
	{
		/// <summary>
		/// The tool.
		/// </summary>
		public string Tool
		{
			get;
			private set;
		}

		/// <summary>
		/// Creates a new tool attribute.
		/// </summary>
		/// <param name="tool">The tool.</param>
		public ToolAttribute(string tool)
		{
			// The type is set before the null check, but since the constructor throws on null, no
			// half-built object escapes.
			AttributeType = AttributeType.ToolAttribute;
			if (tool == null)
			{
				throw new Exception("tool cannot be null.");
			}
			Tool = tool;
			MultiplexingCategory = AttributeCategory.Normal;
		}

		/// <summary>
		/// Creates a tool attribute from an attribute value.
		/// </summary>
		/// <param name="value">The attribute value.</param>
		/// <returns>The tool attribute.</returns>
		public static ToolAttribute FromAttributeValue(string value)
		{
			// The whole attribute value becomes the tool name unchanged, with no trimming or
			// splitting, so rendering returns it exactly as it was parsed.
			return new ToolAttribute(value);
		}

		/// <summary>
		/// Returns this tool attribute's value portion.
		/// </summary>
		/// <returns>The value of this attribute.</returns>
		protected override string GetAttributeValue()
		{
			return Tool;
		}
	}
}
