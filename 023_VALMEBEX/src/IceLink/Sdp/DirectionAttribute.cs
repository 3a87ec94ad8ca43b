namespace VALMEBEX.IceLink.Sdp {

    /// <summary>
    /// Direction attribute.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public abstract class DirectionAttribute : Attribute {
        /// <summary>
        /// Gets the stream direction for the attribute.
        /// </summary>
        public abstract StreamDirection StreamDirection {
            get;
        }

        /// <summary>
        /// Generates a direction attribute for the specified direction.
        /// </summary>
        /// <param name="direction">The direction.</param>
        /// <returns>A direction attribute.</returns>
        public static DirectionAttribute GenerateDirectionAttribute(StreamDirection direction) {
            // Unset has no attribute of its own, so it is written as inactive. That means Unset
            // never survives a write and a later parse.
            if (direction == StreamDirection.Inactive || direction == StreamDirection.Unset) {
                if (direction == StreamDirection.Unset) {
                    Log.Debug("Attempted to create Sdp Direction attribute with unset direction. Creating Inactive direction attribute instead.");
                }
                return new InactiveAttribute();
            } else if (direction == StreamDirection.SendOnly) {
                return new SendOnlyAttribute();
            } else if (direction == StreamDirection.ReceiveOnly) {
                return new ReceiveOnlyAttribute();
            } else if (direction == StreamDirection.SendReceive) {
                return new SendReceiveAttribute();
            } else {
                // Any direction value other than the five handled here throws.
                throw new System.Exception("Unexpected Sdp.StreamDirection");
            }
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="DirectionAttribute"/> class.
        /// </summary>
        protected DirectionAttribute() {
        }
    }

}
