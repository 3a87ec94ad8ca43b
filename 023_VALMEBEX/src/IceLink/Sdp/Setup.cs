using System;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Sdp
{
    /// <summary>
    /// Represents well known setup options.
    /// </summary>
    [ComVisible(true)]
    public static class Setup
    {
        /// <summary>
        /// Represents a client that is either active or passive.
        /// </summary>
        public static string ActPass
        {
            get
            {
                // These are the well-known setup values; SetupAttribute itself accepts any string.
                return "actpass";
            }
        }

        /// <summary>
        /// Represents a client that can initiate the connection.
        /// </summary>
        public static string Active
        {
            get
            {
                return "active";
            }
        }

        /// <summary>
        ///  Represents a client that will wait for a connection.
        /// </summary>
        public static string Passive
        {
            get
            {
                return "passive";
            }
        }
    }

    /// <summary>
    /// Represents a setup attribute ("a=setup").
    /// </summary>
    [ComVisible(true)]
	public class SetupAttribute : Attribute
	{
        /// <summary>
        /// Gets the setup.
        /// </summary>
        public string Setup { get; private set; }

        /// <summary>
        /// Creates a new setup attribute.
        /// </summary>
        /// <param name="setup">The setup.</param>
        public SetupAttribute(string setup)
        {
            // The value is not checked against the Setup constants.
            AttributeType = AttributeType.SetupAttribute;
            Setup = setup;
            // The transport category ties setup to the shared transport when multiplexing.
            MultiplexingCategory = AttributeCategory.Transport;
        }

        /// <summary>
        /// Creates a setup attribute from
        /// a value extracted from an "a=setup:" line.
        /// </summary>
        /// <param name="value">The value.</param>
        /// <returns>The setup attribute.</returns>
        public static SetupAttribute FromAttributeValue(string value)
        {
            // The parsed value is kept as-is.
            return new SetupAttribute(value);
        }

        /// <summary>
        /// Gets the attribute value.
        /// </summary>
        /// <returns>The attribute value.</returns>
        protected override string GetAttributeValue()
        {
            return Setup;
        }
	}
}
