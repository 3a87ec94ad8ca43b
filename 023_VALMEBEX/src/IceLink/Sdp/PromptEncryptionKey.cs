using System.Runtime.InteropServices;
using System.Security.Cryptography;

namespace VALMEBEX.IceLink.Sdp
{
    /// <summary>
    /// Represents a prompt encryption key ("k=prompt").
    /// </summary>
    [ComVisible(true)]
    public class PromptEncryptionKey : EncryptionKey
    {
        /// <summary>
        /// Gets the method and value.
        /// </summary>
        /// <returns>The method and value.</returns>
        internal override string GetMethodAndValue()
        {
            // The "prompt" method carries no key value.
            return "prompt";
        }
    }
}
