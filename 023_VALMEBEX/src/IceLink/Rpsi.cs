using System.Runtime.InteropServices;
namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Represents a reference picture selection indication.
    /// </summary>
    /// <seealso href="http://tools.ietf.org/html/rfc4585" />
    [ComVisible(true)]
    public class Rpsi
    {
        /// <summary>
        /// Creates a new <c>Rpsi</c> instance.
        /// </summary>
        public Rpsi()
        {
        }
    }
}
