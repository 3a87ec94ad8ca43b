using System.Runtime.InteropServices;
namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Represents a reference picture selection indication control frame.
    /// </summary>
    /// <seealso href="http://tools.ietf.org/html/rfc4585" />
    [ComVisible(true)]
    public class RpsiControlFrame : PayloadSpecificControlFrame
    {
        #region Properties

        /// <summary>
        /// Gets the feedback message type.
        /// </summary>
        public static byte FeedbackMessageTypeByte
        {
            // Feedback message type 3 of the payload-specific feedback packet identifies RPSI.
            get { return 3; }
        }

        /// <summary>
        /// Gets or sets the reference picture selection indication.
        /// </summary>
        public Rpsi ReferencePictureSelectionIndication { get; set; }

        #endregion

        #region Constructors

        /// <summary>
        /// Creates a new <c>RpsiControlFrame</c> instance.
        /// </summary>
        public RpsiControlFrame()
            : base((int)RpsiControlFrame.FeedbackMessageTypeByte)
        {
        }

        #endregion
    }
}
