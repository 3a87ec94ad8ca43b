using System;

namespace VALMEBEX.IceLink.Fec {
	internal class ProtectionParameters {

		/// <summary>
		/// An integer value between 0 and 255 to represent the target FEC packet
		//rate, where 255 would mean that the number of FEC packets sent equals
		//the number of media packets sent. In cases where the rate is non-zero but
		//there are too few media packets to protect over the given OverheadPeriod, higher
		//FecFramesMask values will be sent to try and meet the target rate.
		/// </summary>
		public int FecRate {
			get;
			set;
		}

		/// <summary>
		/// True to use UEP error protection which will protect more important FEC packets
		//more than less important packets. For example, packets that contain I-frame data
		//will be protected more than P-frame data, so that if any errors are injected into
		//the media stream, data from important packets can more easily be recovered.
		/// </summary>
		public bool UseUepProtection {
			get;
			set;
		}

		/// <summary>
		/// An integer to represent the maximum number of media frames to protect using a
		//single FEC frameset.
		/// </summary>
		public int MaxFecFrames {
			get;
			set;
		}

		/// <summary>
		/// Specifies the type of bitmask to scatter FEC packets with. This is about balancing
		//between packet error rates and the number of packets a missing stream of packets
		//affects.
		/// </summary>
		public MaskType FecMaskType {
			get;
			set;
		}

		/// <summary>
		/// Initializes a default instance of the Fec.ProtectionParameters class.
		/// </summary>
		public ProtectionParameters() {
			this.FecRate = 15;
			this.UseUepProtection = false;
			this.MaxFecFrames = 1;
			this.FecMaskType = MaskType.Random;
		}
	}
}
