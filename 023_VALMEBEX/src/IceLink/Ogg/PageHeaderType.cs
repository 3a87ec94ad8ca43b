using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Ogg
{
    /// <summary>
    /// Represents a page header type.
    /// </summary>
    [ComVisible(true)]
    public class PageHeaderType
    {
        /// <summary>
        /// Gets the none value.
        /// </summary>
        /// <value>
        /// The none value.
        /// </value>
        public static byte None
        {
            get
            {
                return 0x00;
            }
        }
        
        /// <summary>
        /// Gets the is continued value.
        /// </summary>
        /// <value>
        /// The is continued value.
        /// </value>
        public static byte IsContinued
        {
            get
            {
                return 0x01;
            }
        }
        
        /// <summary>
        /// Gets the first page value.
        /// </summary>
        /// <value>
        /// The first page value.
        /// </value>
        public static byte FirstPage
        {
            get
            {
                return 0x02;
            }
        }
        
        /// <summary>
        /// Gets the last page value.
        /// </summary>
        /// <value>
        /// The last page value.
        /// </value>
        public static byte LastPage
        {
            get
            {
                return 0x04;
            }
        }
        
        /// <summary>
        /// Gets the all value.
        /// </summary>
        /// <value>
        /// The all value.
        /// </value>
        public static byte All
        {
            // All is the union of the three flags: 0x01, 0x02 and 0x04.
            get
            {
                return 0x07;
            }
        }
    }
}
