/*
 * Contract holding a readable and writable StreamDirection for each of four RTP header extensions,
 * plus a settable HeaderExtensionRegistry.
 */
namespace VALMEBEX.IceLink.Rtp {
	/// <summary>
	/// Represents a generic set of extension parameters.
	/// </summary>
	internal interface IExtensionParameters {
		StreamDirection AbsoluteSenderTimeDirection {
			get;
			set;
		}

		StreamDirection SdesMidDirection {
			get;
			set;
		}

		StreamDirection SdesRtpStreamIdDirection {
			get;
			set;
		}

		StreamDirection SdesRepairedRtpStreamIdDirection {
			get;
			set;
		}

		HeaderExtensionRegistry RtpHeaderExtensionRegistry {
			get;
			set;
		}
	}
}
