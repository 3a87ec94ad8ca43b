namespace VALMEBEX.IceLink.Rtp {
	/// <summary>
	/// Represents a generic set of parameters with formats.
	/// </summary>
	/// <typeparam name="TFormat">Either AudioFormat or VideoFormat</typeparam>
	internal interface IFormatParameters<TFormat> where TFormat : MediaFormat<TFormat> {
		TFormat[] NegotiatedFormats {
			get;
		}

		TFormat RedFormat {
			get;
		}

		TFormat UlpFecFormat {
			get;
		}

		/// <summary>
		/// Same signature as IParameters.HasNegotiatedPayloadType, so one method can implement
		/// both.
		/// </summary>
		bool HasNegotiatedPayloadType(int payloadType);

		void SetNegotiatedFormat(int payloadType, TFormat format);

		/// <summary>
		/// Reverse of GetNegotiatedPayloadType: payload type in, format out.
		/// </summary>
		TFormat GetNegotiatedFormat(int payloadType);

		int GetNegotiatedPayloadType(TFormat format);
	}
}
