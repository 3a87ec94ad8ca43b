/*
 * Wraps one SDP media description and reads two facts from it on demand: which kind of stream it
 * describes, and its media stream identification tag. Both are recomputed on each read from the
 * current MediaDescription.
 */
using System;
using System.Linq;
using System.Runtime.InteropServices;
using VALMEBEX.IceLink.Sdp;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Stream description.
    /// </summary>
    [ComVisible(true)]
    public class StreamDescription
    {
        /// <summary>
        /// The media description.
        /// </summary>
        public MediaDescription MediaDescription { get; set; }

        /// <summary>
        /// The stream type.
        /// </summary>
        public StreamType StreamType
        {
            get
            {
                var mediaDescription = MediaDescription;
                if (mediaDescription != null)
                {
                    // The checks run in a fixed order and the first true flag wins, so a
                    // description flagged as more than one kind reports the earliest.
                    if (mediaDescription.IsApplication) return StreamType.Application;
                    if (mediaDescription.IsAudio) return StreamType.Audio;
                    if (mediaDescription.IsVideo) return StreamType.Video;
                    if (mediaDescription.IsMessage) return StreamType.Message;
                    if (mediaDescription.IsText) return StreamType.Text;
                }
                // Reached when there is no description or no flag matches, so reading StreamType
                // can throw.
                throw new Exception("Could not identify the stream type from the media description.");
            }
        }

        /// <summary>
        /// The identifier value from the mline "mids" or "a=mid" attribute.
        /// </summary>
        public string MediaDescriptionIdentifier
        {
            get
            {
                var mediaDescription = MediaDescription;
                if (mediaDescription != null)
                {
                    var idAttrib = mediaDescription.GetMediaStreamIdentifierAttribute();
                    if (idAttrib != null)
                    {
                        return idAttrib.IdentificationTag;
                    }
                }

                // Null means either no description or no identification attribute; callers cannot
                // tell which.
                return null;
            }
        }

        /// <summary>
        /// Creates a StreamDescription.
        /// </summary>
        /// <param name="description">The description.</param>
        public StreamDescription(MediaDescription description)
        {
            // The value is not checked, so a null description is accepted and shows up later when
            // StreamType is read.
            MediaDescription = description;
        }
    }
}
