namespace VALMEBEX.IceLink {

	/// <summary>
	/// Session description.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public class SessionDescription {

		/// <summary>
		/// The session id of the Sdp message, or -1 if it's not set.
		/// </summary>
		public long SessionId {
			// -1 when there is no message or the message has no origin. Otherwise this is the
			// origin's own session id.
			get {
				if (SdpMessage != null) {
					if (SdpMessage.Origin != null) {
						return SdpMessage.Origin.SessionId;
					}
				}
				return -1;
			}
		}

		/// <summary>
		/// The session version of the Sdp message, or -1 if it's not set.
		/// </summary>
		public long SessionVersion {
			get {
				if (SdpMessage != null) {
					if (SdpMessage.Origin != null) {
						return SdpMessage.Origin.SessionVersion;
					}
				}
				return -1;
			}
		}

		/// <summary>
		/// Not written by ToJson and not read by FromJson, so it is false after a JSON round trip.
		/// </summary>
		internal bool Renegotiation { get; set; }

		/// <summary>
		/// The Sdp message.
		/// </summary>
		public VALMEBEX.IceLink.Sdp.Message SdpMessage { get; set; }

		/// <summary>
		/// The type.
		/// </summary>
		public VALMEBEX.IceLink.SessionDescriptionType Type { get; set; }

		/// <summary>
		/// The tie-breaker value.
		/// </summary>
		public string TieBreaker { get; set; }

		/// <summary>
		/// Whether the session description type is offer.
		/// </summary>
		public bool IsOffer {
			get {
				return Type == VALMEBEX.IceLink.SessionDescriptionType.Offer;
			}
		}

		/// <summary>
		/// Whether the Sdp message contains audio.
		/// </summary>
		public bool HasAudio {
			get {
				VALMEBEX.IceLink.Sdp.Message sdpMessage = SdpMessage;
				if (sdpMessage == null) {
					return false;
				}
				return sdpMessage.AudioDescription != null;
			}
		}

		/// <summary>
		/// Whether the Sdp message contains video.
		/// </summary>
		public bool HasVideo {
			get {
				VALMEBEX.IceLink.Sdp.Message sdpMessage = SdpMessage;
				if (sdpMessage == null) {
					return false;
				}
				return sdpMessage.VideoDescription != null;
			}
		}

		/// <summary>
		/// Whether the Sdp message contains data.
		/// </summary>
		public bool HasData {
			get {
				VALMEBEX.IceLink.Sdp.Message sdpMessage = SdpMessage;
				if (sdpMessage == null) {
					return false;
				}
				// Any one of the application, text or message descriptions counts as data.
				return sdpMessage.ApplicationDescription != null
					|| sdpMessage.TextDescription != null
					|| sdpMessage.MessageDescription != null;
			}
		}

		/// <summary>
		/// Converts a SessionDescription to a JSON string.
		/// </summary>
		/// <returns>The JSON representation.</returns>
		public string ToJson () {
			return ToJson (this);
		}

		/// <summary>
		/// Converts a SessionDescription to a JSON string.
		/// </summary>
		/// <param name="sessionDescription">The SessionDescription.</param>
		/// <returns>The JSON representation.</returns>
		public static string ToJson (SessionDescription sessionDescription) {
			return VALMEBEX.IceLink.JsonSerializer.SerializeObject<VALMEBEX.IceLink.SessionDescription> (sessionDescription, delegate(VALMEBEX.IceLink.SessionDescription sd, System.Collections.Generic.Dictionary<string, string> jsonObject) {
				if (sessionDescription.SdpMessage != null) {
					jsonObject["sdpMessage"] = VALMEBEX.IceLink.JsonSerializer.SerializeString (sessionDescription.SdpMessage.ToString ());
				}
				if (sessionDescription.TieBreaker != null) {
					jsonObject["tieBreaker"] = VALMEBEX.IceLink.JsonSerializer.SerializeString (sessionDescription.TieBreaker);
				}
				// Always written, unlike the other keys. Only Offer maps to true, and FromJson
				// maps false to Answer, so any other Type reads back as Answer.
				jsonObject["isOffer"] = VALMEBEX.IceLink.JsonSerializer.SerializeBoolean (sessionDescription.IsOffer);
			});
		}

		/// <summary>
		/// Converts a JSON string to a SessionDescription.
		/// </summary>
		/// <param name="sessionDescriptionJson">The JSON representation.</param>
		/// <returns>The SessionDescription value.</returns>
		public static VALMEBEX.IceLink.SessionDescription FromJson (string sessionDescriptionJson) {
			return VALMEBEX.IceLink.JsonSerializer.DeserializeObject<VALMEBEX.IceLink.SessionDescription> (sessionDescriptionJson, delegate() {
				return new VALMEBEX.IceLink.SessionDescription();
			}, delegate(VALMEBEX.IceLink.SessionDescription sessionDescription, string name, string valueJson) {
				switch (name) {
				case "sdpMessage":
					// The message travels as its SDP text and is parsed again, so the result holds
					// a new Message object.
					sessionDescription.SdpMessage = VALMEBEX.IceLink.Sdp.Message.Parse (VALMEBEX.IceLink.JsonSerializer.DeserializeString (valueJson));
					break;
				case "tieBreaker":
					sessionDescription.TieBreaker = VALMEBEX.IceLink.JsonSerializer.DeserializeString (valueJson);
					break;
				case "isOffer":
					// Comparing with true also covers a result with no value, which gives Answer.
					sessionDescription.Type = VALMEBEX.IceLink.JsonSerializer.DeserializeBoolean (valueJson) == true ? VALMEBEX.IceLink.SessionDescriptionType.Offer : VALMEBEX.IceLink.SessionDescriptionType.Answer;
					break;
				}
			});
		}
	}
}
