using System;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
	/// <summary>
    /// Provides a depacketizer for video streams.
    /// </summary>
	/// <threadsafety instance="false" />
    /// <module>Depacketizers</module>
	[ComVisible(true)]
	public abstract class VideoDepacketizer : VideoPipe
	{
        private bool _requireKeyframe;

		/// <summary>
		/// -1 means no sequence number has been seen yet. Both UpdateSequenceNumber and the
		/// first-frame check in DoProcessFrame rely on this.
		/// </summary>
		private long LastSequenceNumber = -1;

		/// <summary>
		/// Initializes a video depacketizer instance.
		/// </summary>
		/// <param name="format">Video format.</param>
		/// <module>Depacketizers</module>
		public VideoDepacketizer(VideoFormat format)
			: base(CloneFormat(format, true), CloneFormat(format, false))
		{
			// Frames are held back until the first keyframe arrives, so decoding never starts
			// partway through a frame group.
			_requireKeyframe = true;
		}

		/// <summary>
		/// Performs a clone of a given format deep clone.
		/// </summary>
		/// <param name="format">VideoFormat to be cloned.</param>
        /// <param name="isPacketized">Determines the packetization state.</param>
		/// <returns>VideoFormat result.</returns>
		/// <module>Depacketizers</module>
		private static VideoFormat CloneFormat(VideoFormat format, bool isPacketized)
		{
			VideoFormat clonedFormat = format.Clone();
			clonedFormat.IsPacketized = isPacketized;
			return clonedFormat;
		}

		/// <summary>
		/// Performs the action of depackatizing.
		/// </summary>
		/// <param name="inputBuffer">Video buffer to depacketize from. </param>
		/// <param name="newSequenceNumber">Any new sequence number.</param>
		/// <returns>A data buffer.</returns>
        /// <module>Depacketizers</module>
		protected abstract DataBuffer Depacketize(VideoBuffer inputBuffer, out long newSequenceNumber);

		/// <summary>
		/// Determines if a given buffer is a key frame.
		/// </summary>
		/// <param name="inputBuffer">DataBuffer to check for KeyFrame in.</param>
		/// <returns>Boolean indicating whether a buffer contains a key frame.</returns>
		/// <module>Depacketizers</module>
		protected abstract bool IsKeyFrame(DataBuffer inputBuffer);

		/// <summary>
		/// Performs action of processing a video frame.
		/// </summary>
		/// <param name="frame">Frame of Video.</param>
		/// <param name="inputBuffer">VideoBuffer.</param>
		/// <module>Depacketizers</module>
		protected override void DoProcessFrame(VideoFrame frame, VideoBuffer inputBuffer)
		{
			// Depacketize may return null while a frame is still incomplete. In that case
			// newSequenceNumber is whatever the subclass set.
			long newSequenceNumber = -1;
			DataBuffer depacketized = Depacketize(inputBuffer, out newSequenceNumber);

		    // if we're in the first uninitialized frame and the current frame is not a key frame,
		    // send a keyframe request
		    if (LastSequenceNumber == -1 && depacketized != null && !IsKeyFrame(depacketized))
		    {
		        // The first frame is not a keyframe, so a keyframe is requested immediately rather
		        // than waiting.
		        SendPli();
		    }

			// check for packet loss
			int loss = UpdateSequenceNumber(newSequenceNumber);
			// A gap in sequence numbers drops this frame and requests a new keyframe. For example,
			// going from 10 to 13 gives a loss of 2.
			if (loss > 0)
			{
				SendPli();
				return;
			}

			if (depacketized != null)
			{
				if (_requireKeyframe && IsKeyFrame(depacketized)) _requireKeyframe = false;

				if (!_requireKeyframe)
				{
					// A negative loss means the frame arrived out of order, and such frames are
					// dropped without a keyframe request.
					if (loss == 0)
					{
						// The output keeps the input's width and height and uses the unpacketized
						// OutputFormat.
						frame.AddBuffer(new VideoBuffer(inputBuffer.Width, inputBuffer.Height, depacketized, OutputFormat));
						RaiseFrame(frame);
					}
				}
			}
		}

		/// <summary>
		/// Sends a control frame indicating a Key Frame request.
		/// </summary>
		/// <module>Depacketizers</module>
		private void SendPli()
		{
			// if we're missing pieces of a keyframe, request another keyframe
			_requireKeyframe = true;
			RaiseControlFrame(new PliControlFrame());
		}

		/// <summary>
		/// Update current sequence number with the given one. Used to check for lost packets.
		/// </summary>
		/// <param name="sequenceNumber">
		/// Sequence number to update with.
		/// </param>
		/// <returns>
		/// Number of lost packets.
		/// </returns>
		/// <module>Depacketizers</module>
		private int UpdateSequenceNumber(long sequenceNumber)
		{
			int lostPackets = 0;
			// An equal sequence number returns 0 and changes nothing, so a repeat of the last
			// number counts as in order.
			if (sequenceNumber > LastSequenceNumber)
			{
				// if new sequence number greater than previous, there may have been some loss
				if (LastSequenceNumber > -1)
				{
					lostPackets = (int)(sequenceNumber - LastSequenceNumber - 1);
				}
				// LastSequenceNumber only ever increases. Late packets leave it unchanged.
				LastSequenceNumber = sequenceNumber;
			}
			else if (sequenceNumber < LastSequenceNumber)
			{
				// negative loss indicates that this packet was received out of order
				lostPackets = (int)(sequenceNumber - LastSequenceNumber);
			}
			return lostPackets;
		}

		/// <overloads>Initializes a new instance of the <see cref="VideoDepacketizer" /> class.</overloads>
		/// <summary>
		/// Initializes a new instance of the
		/// <see cref="VideoDepacketizer" /> class with
		/// the given source.
		/// </summary>
        /// <param name="source">Source of VideoFrames (see: <see cref="IVideoSource" />).</param>
		/// <module>Depacketizers</module>
		public VideoDepacketizer(IVideoSource source)
			: this(source.OutputFormat)
		{
			AddSource(source);
		}
		
        /// <summary>
        /// Sets NACK PLI attributes on a media description.
        /// </summary>
        /// <param name="mediaDescription">Media description.</param>
        /// <param name="isOffer">Whether or not the description is an offer. If false, the description
        /// is an answer.</param>
        /// <param name="isLocalDescription">Whether or not the description is a local description. If
        /// false, the description is a remote description.</param>
        /// <returns>
        /// Error resulting from the assignment of the description's PLI attributes.
        /// </returns>
		/// <module>Depacketizers</module>
		protected override Error DoProcessSdpMediaDescription(VALMEBEX.IceLink.Sdp.MediaDescription mediaDescription, bool isOffer, bool isLocalDescription)
		{
			// indefinitely signalling PLI messages is recommended, see http://tools.ietf.org/html/draft-ietf-avtcore-rtp-vp8-08
            if (isLocalDescription)
            {
				// Only local descriptions get the NACK PLI attribute. Remote descriptions pass
				// through unchanged.
				mediaDescription.InsertNackPliAttribute(InputFormat);
			}
			return null;
		}
    }
}
