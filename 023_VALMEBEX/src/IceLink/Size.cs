namespace VALMEBEX.IceLink {

	/// <summary>
	/// Represents a size.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public class Size {

		/// <summary>
		/// Created on first read of Empty and shared. Size is mutable, so changes to the instance
		/// Empty returns are seen by every later reader.
		/// </summary>
		private static Size _Empty;

		private int _Width;
		private int _Height;

		/// <summary>
		/// An empty size.
		/// </summary>
		public static Size Empty {
			get {
				if (_Empty == null) {
					_Empty = new Size();
				}
				return _Empty;
			}
		}

		/// <summary>
		/// The width.
		/// </summary>
		public int Width {
			get {
				return _Width;
			}
			set {
				// Width is never negative. Both constructors and FromJson go through this setter,
				// so new Size(-1, 2) and {"width":-1} both throw.
				if (value < 0) {
					throw new System.Exception ("Width cannot be less than 0.");
				}
				_Width = value;
			}
		}

		/// <summary>
		/// The height.
		/// </summary>
		public int Height {
			get {
				return _Height;
			}
			set {
				if (value < 0) {
					throw new System.Exception ("Height cannot be less than 0.");
				}
				_Height = value;
			}
		}

		/// <summary>
		/// Default size constructor.
		/// </summary>
		public Size ()
			: base () {
			Width = 0;
			Height = 0;
		}

		/// <summary>
		/// Size constructor.
		/// </summary>
		/// <param name="width">The initial width.</param>
		/// <param name="height">The initial height.</param>
		public Size (int width, int height)
			: base () {
			Width = width;
			Height = height;
		}

		/// <summary>
		/// Converts a Size to a JSON string.
		/// </summary>
		/// <returns>The JSON representation.</returns>
		public string ToJson () {
			return ToJson (this);
		}

		/// <summary>
		/// Converts a Size to a JSON string.
		/// </summary>
		/// <param name="size">The Size.</param>
		/// <returns>The JSON representation.</returns>
		public static string ToJson (Size size) {
			return VALMEBEX.IceLink.JsonSerializer.SerializeObject<VALMEBEX.IceLink.Size> (size, delegate(VALMEBEX.IceLink.Size obj, System.Collections.Generic.Dictionary<string, string> jsonObj) {
				if (size.Width != -1) {
					jsonObj["width"] = VALMEBEX.IceLink.JsonSerializer.SerializeInteger (size.Width);
				}
				if (size.Height != -1) {
					jsonObj["height"] = VALMEBEX.IceLink.JsonSerializer.SerializeInteger (size.Height);
				}
			});
		}

		/// <summary>
		/// Converts a JSON string to a Size.
		/// </summary>
		/// <param name="sizeJson">The JSON representation.</param>
		/// <returns>The Size value.</returns>
		public static VALMEBEX.IceLink.Size FromJson (string sizeJson) {
			return VALMEBEX.IceLink.JsonSerializer.DeserializeObject<VALMEBEX.IceLink.Size> (sizeJson, delegate() {
				return new VALMEBEX.IceLink.Size();
			}, delegate(VALMEBEX.IceLink.Size size, string name, string valueJson) {
				// Unknown keys are ignored, and absent keys stay at the constructor's 0.
				switch (name) {
				case "width":
					// Value throws if DeserializeInteger yields no value. A negative number throws
					// from the Width setter.
					size.Width = VALMEBEX.IceLink.JsonSerializer.DeserializeInteger (valueJson).Value;
					break;
				case "height":
					size.Height = VALMEBEX.IceLink.JsonSerializer.DeserializeInteger (valueJson).Value;
					break;
				}
			});
		}

		/// <summary>
		/// Returns the complete value of the Size in string format.
		/// </summary>
		/// <returns>The string representation.</returns>
		public override string ToString () {
			return string.Format ("{0}x{1}", Width.ToString (), Height.ToString ());
		}

		/// <summary>
		/// Determines whether this size has the same value as another.
		/// </summary>
		/// <param name="size">The other size.</param>
		/// <returns>true if the sizes are the same value, false otherwise.</returns>
		public bool IsEquivalent (
			VALMEBEX.IceLink.Size size
		) {
			return VALMEBEX.IceLink.Size.IsEquivalent (this, size);
		}

		/// <summary>
		/// Determines whether two sizes have the same value.
		/// </summary>
		/// <param name="size1">The first size.</param>
		/// <param name="size2">The second size.</param>
		/// <returns>true if the sizes are the same value, false otherwise.</returns>
		public static bool IsEquivalent (
			VALMEBEX.IceLink.Size size1,
			VALMEBEX.IceLink.Size size2
		) {
			if (size1 == size2) {
				return true;
			}
			if (size1 == default (VALMEBEX.IceLink.Size) || size2 == default (VALMEBEX.IceLink.Size)) {
				return false;
			}
			return VALMEBEX.IceLink.Size.IsEquivalentNoCheck (size1, size2);
		}

		private static bool IsEquivalentNoCheck (
			VALMEBEX.IceLink.Size size1,
			VALMEBEX.IceLink.Size size2
		) {
			// check each of the inner properties
			return size1.Width == size2.Width
			&& size1.Height == size2.Height;
		}

		/// <summary>
		/// Determines whether this object has the same value as another object.
		/// </summary>
		/// <param name="obj">The other object.</param>
		/// <returns>true if the sizes are the same value, false otherwise.</returns>
		public override bool Equals (object obj) {
			return Equals (obj as VALMEBEX.IceLink.Size);
		}

		/// <summary>
		/// Determines whether this size has the same value as another.
		/// </summary>
		/// <param name="size">The other size.</param>
		/// <returns>true if the sizes are the same value, false otherwise.</returns>
		public bool Equals (
			VALMEBEX.IceLink.Size size
		) {
			// if either is null...
			if ((object) size == null) {
				return false;
			}

			// if both are references to the same object...
			if ((object) this == (object) size) {
				return true;
			}

			// otherwise, check each of the inner properties
			return IsEquivalent (size);
		}

		/// <summary>
		/// Gets the hash code.
		/// </summary>
		/// <returns>The hash code.</returns>
		public override int GetHashCode () {
			unchecked {
				// Same seed as Point, so Size(3, 4) and Point(3, 4) hash alike. Equals still never
				// matches across the two types.
				var hashCode = 859600377;
				hashCode = (hashCode * -1521134295) + Width.GetHashCode ();
				hashCode = (hashCode * -1521134295) + Height.GetHashCode ();
				return hashCode;
			}
		}

		/// <summary>
		/// The equality operator.
		/// </summary>
		/// <param name="size1">The first size.</param>
		/// <param name="size2">The second size.</param>
		/// <returns>true if the sizes are the same value, false otherwise.</returns>
		public static bool operator == (Size size1, Size size2) {
			// if either is null...
			if ((object) size1 == null) {
				if ((object) size2 == null) {
					return true;
				} else {
					return false;
				}
			}
			if ((object) size2 == null) {
				return false;
			}

			// otherwise, check each of the inner properties
			return VALMEBEX.IceLink.Size.IsEquivalentNoCheck (size1, size2);
		}

		/// <summary>
		/// The inequality operator.
		/// </summary>
		/// <param name="size1">The first size.</param>
		/// <param name="size2">The second size.</param>
		/// <returns>true if the sizes are not the same value, false otherwise.</returns>
		public static bool operator != (Size size1, Size size2) {
			return !(size1 == size2);
		}

		/// <summary>
		/// Copies the .NET meta-type to a new value.
		/// </summary>
		/// <returns>The new value.</returns>
		public System.Drawing.Size ToStruct () {
			return ToStruct (this);
		}

		/// <summary>
		/// Copies the .NET meta-type to a new value.
		/// </summary>
		/// <param name="size">The value to copy.</param>
		/// <returns>The new value.</returns>
		public static System.Drawing.Size ToStruct (Size size) {
			// null maps to System.Drawing.Size.Empty, which is 0x0, the same as new Size().
			if (size == null) {
				return System.Drawing.Size.Empty;
			}
			return new System.Drawing.Size (size.Width, size.Height);
		}

		/// <summary>
		/// Copies the .NET meta-type to a new value.
		/// </summary>
		/// <param name="size">The value to copy.</param>
		/// <returns>The new value.</returns>
		public static VALMEBEX.IceLink.Size FromStruct (System.Drawing.Size size) {
			// Throws for a negative Width or Height, which System.Drawing.Size allows but this
			// Size rejects.
			return new VALMEBEX.IceLink.Size (size.Width, size.Height);
		}
	}

	/// <summary>
	/// Stream direction helpers.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public class StreamDirectionHelper {

		/// <summary>
		/// Gets a string version of the direction.
		/// </summary>
		/// <param name="direction">The direction.</param>
		/// <returns>The directionString.</returns>
		public static string DirectionToString(StreamDirection direction) {
			// These are the SDP direction attribute names. Unset and any value not listed become
			// "unset", which DirectionFromString maps back to Unset.
			switch (direction) {
			case StreamDirection.SendReceive:
				return "sendrecv";
			case StreamDirection.SendOnly:
				return "sendonly";
			case StreamDirection.ReceiveOnly:
				return "recvonly";
			case StreamDirection.Inactive:
				return "inactive";
			default:
				return "unset";
			}
		}

		/// <summary>
		/// Gets a struct version of the directionString.
		/// </summary>
		/// <param name="directionString">The directionString.</param>
		/// <returns>The direction.</returns>
		public static StreamDirection DirectionFromString(string directionString) {
			// null, "unset" and any unrecognized text all give Unset. Matching is case-sensitive,
			// so "SENDRECV" gives Unset.
			if (directionString != null) {
				switch (directionString) {
				case "sendrecv":
					return StreamDirection.SendReceive;
				case "sendonly":
					return StreamDirection.SendOnly;
				case "recvonly":
					return StreamDirection.ReceiveOnly;
				case "inactive":
					return StreamDirection.Inactive;
				default:
					break;
				}
			}
			return StreamDirection.Unset;
		}

		/// <summary>
		/// Checks if Send is disabled.
		/// </summary>
		/// <param name="directionString">The directionString.</param>
		/// <returns>True if Send is disabled, false otherwise.</returns>
		public static bool IsSendDisabled(string directionString) {
			return IsSendDisabled(DirectionFromString(directionString));
		}

		/// <summary>
		/// Checks if Send is disabled.
		/// </summary>
		/// <param name="direction">The direction.</param>
		/// <returns>True if Send is disabled, false otherwise.</returns>
		public static bool IsSendDisabled(StreamDirection direction) {
			// Unset counts as send enabled here, and IsReceiveDisabled treats it the same way.
			return direction == StreamDirection.Inactive || direction == StreamDirection.ReceiveOnly;
		}

		/// <summary>
		/// Sets whether Send is disabled.
		/// </summary>
		/// <param name="directionString">The directionString.</param>
		/// <param name="disabled">True to disable Send, false otherwise.</param>
		/// <returns>The new directionString.</returns>
		public static string SetSendDisabled(string directionString, bool disabled)
		{
			return DirectionToString(SetSendDisabled(DirectionFromString(directionString), disabled));
		}

		/// <summary>
		/// Sets whether Send is disabled.
		/// </summary>
		/// <param name="direction">The direction.</param>
		/// <param name="disabled">True to disable Send, false otherwise.</param>
		/// <returns>The new direction.</returns>
		public static StreamDirection SetSendDisabled(StreamDirection direction, bool disabled)
		{
			// Toggles only when the current state differs from the requested one. Unset is
			// reported as enabled, so SetSendDisabled(Unset, true) calls ToggleSend, which returns
			// Unset. Unset therefore never changes.
			if (disabled != IsSendDisabled(direction))
			{
				return ToggleSend(direction);
			}
			return direction;
		}

		/// <summary>
		/// Checks if Receive is disabled.
		/// </summary>
		/// <param name="directionString">The directionString.</param>
		/// <returns>True if Receive is disabled, false otherwise.</returns>
		public static bool IsReceiveDisabled(string directionString) {
			return IsReceiveDisabled(DirectionFromString(directionString));
		}

		/// <summary>
		/// Checks if Receive is disabled.
		/// </summary>
		/// <param name="direction">The direction.</param>
		/// <returns>True if Receive is disabled, false otherwise.</returns>
		public static bool IsReceiveDisabled(StreamDirection direction) {
			return direction == StreamDirection.Inactive || direction == StreamDirection.SendOnly;
		}

		/// <summary>
		/// Sets whether Receive is disabled.
		/// </summary>
		/// <param name="directionString">The directionString.</param>
		/// <param name="disabled">True to disable Receive, false otherwise.</param>
		/// <returns>The new directionString.</returns>
		public static string SetReceiveDisabled(string directionString, bool disabled)
		{
			return DirectionToString(SetReceiveDisabled(DirectionFromString(directionString), disabled));
		}

		/// <summary>
		/// Sets whether Receive is disabled.
		/// </summary>
		/// <param name="direction">The direction.</param>
		/// <param name="disabled">True to disable Receive, false otherwise.</param>
		/// <returns>The new direction.</returns>
		public static StreamDirection SetReceiveDisabled(StreamDirection direction, bool disabled)
		{
			// Same rule as SetSendDisabled: Unset stays Unset for either value of disabled.
			if (disabled != IsReceiveDisabled(direction))
			{
				return ToggleReceive(direction);
			}
			return direction;
		}

		/// <summary>
		/// Toggles whether Send is disabled.
		/// </summary>
		/// <param name="directionString">The directionString.</param>
		/// <returns>The new directionString.</returns>
		public static string ToggleSend(string directionString)
		{
			return DirectionToString(ToggleSend(DirectionFromString(directionString)));
		}

		/// <summary>
		/// Toggles whether Send is disabled.
		/// </summary>
		/// <param name="direction">The direction.</param>
		/// <returns>The new direction.</returns>
		public static StreamDirection ToggleSend(StreamDirection direction)
		{
			// Flips the send half and keeps the receive half. Inactive and SendOnly swap, as do
			// SendReceive and ReceiveOnly. Applying it twice returns the input for the four named
			// directions.
			if (direction == StreamDirection.Inactive)
			{
				return StreamDirection.SendOnly;
			}
			if (direction == StreamDirection.SendOnly)
			{
				return StreamDirection.Inactive;
			}
			if (direction == StreamDirection.SendReceive)
			{
				return StreamDirection.ReceiveOnly;
			}
			if (direction == StreamDirection.ReceiveOnly)
			{
				return StreamDirection.SendReceive;
			}
			// Unset and any other value map to Unset.
			return StreamDirection.Unset;
		}

		/// <summary>
		/// Toggles whether Receive is disabled.
		/// </summary>
		/// <param name="directionString">The directionString.</param>
		/// <returns>The new directionString.</returns>
		public static string ToggleReceive(string directionString)
		{
			return DirectionToString(ToggleReceive(DirectionFromString(directionString)));
		}

		/// <summary>
		/// Toggles whether Receive is disabled.
		/// </summary>
		/// <param name="direction">The direction.</param>
		/// <returns>The new direction.</returns>
		public static StreamDirection ToggleReceive(StreamDirection direction)
		{
			// Flips the receive half and keeps the send half. Inactive and ReceiveOnly swap, as do
			// SendReceive and SendOnly.
			if (direction == StreamDirection.Inactive)
			{
				return StreamDirection.ReceiveOnly;
			}
			if (direction == StreamDirection.ReceiveOnly)
			{
				return StreamDirection.Inactive;
			}
			if (direction == StreamDirection.SendReceive)
			{
				return StreamDirection.SendOnly;
			}
			if (direction == StreamDirection.SendOnly)
			{
				return StreamDirection.SendReceive;
			}
			return StreamDirection.Unset;
		}
	}

	/// <summary>
	/// An base helper class for streaming information.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public abstract class StreamInfo : VALMEBEX.IceLink.Info {

		/// <summary>
		/// A user-defined tag to associate with this value.
		/// </summary>
		public string Tag { get; set; }

		/// <summary>
		/// The ID of the transport for sending.
		/// </summary>
		public string TransportId { get; set; }

		/// <summary>
		/// Serializes the properties and fields of an object to JSON.
		/// </summary>
		/// <param name="jsonObject">The JSON object.</param>
		protected override void SerializeProperties(System.Collections.Generic.Dictionary<string, string> jsonObject) {
			// The base keys are written first, so a key of the same name set here overwrites the
			// base value.
			base.SerializeProperties(jsonObject);
			if (Tag != null) {
				jsonObject["tag"] = VALMEBEX.IceLink.JsonSerializer.SerializeString(Tag);
			}
			if (TransportId != null) {
				jsonObject["transportId"] = VALMEBEX.IceLink.JsonSerializer.SerializeString(TransportId);
			}
		}

		/// <summary>
		/// Deserializes the properties and fields of an object from JSON.
		/// </summary>
		/// <param name="key">The key.</param>
		/// <param name="valueJson">The value's JSON.</param>
		protected override void DeserializeProperties(string key, string valueJson) {
			// The base class sees every key first. Keys that neither level knows are ignored.
			base.DeserializeProperties(key, valueJson);
			switch (key) {
			case "tag":
				Tag = VALMEBEX.IceLink.JsonSerializer.DeserializeString(valueJson);
				break;
			case "transportId":
				TransportId = VALMEBEX.IceLink.JsonSerializer.DeserializeString(valueJson);
				break;
			}
		}
	}

	/// <summary>
	/// An base helper class for stream statistics.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public abstract class StreamStats : VALMEBEX.IceLink.BaseStats {

		/// <summary>
		/// The type of stream the statistics represent.
		/// </summary>
		public VALMEBEX.IceLink.StreamType Type {
			get;
			internal set;
		}

		/// <summary>
		/// The transport statistics associated with the stream.
		/// </summary>
		public VALMEBEX.IceLink.TransportStats Transport {
			get;
			internal set;
		}

		/// <summary>
		/// Whether the transportation is relayed.
		/// </summary>
		public bool IsRelayed {
			get {
				TransportStats transport = Transport;
				if (transport == null) {
					return false;
				}
				return transport.IsRelayed;
			}
		}

		/// <summary>
		/// Whether the transportation is reflexive.
		/// </summary>
		public bool IsReflexive {
			get {
				TransportStats transport = Transport;
				if (transport == null) {
					return false;
				}
				return transport.IsReflexive;
			}
		}

		/// <summary>
		/// Whether the transportation is host.
		/// </summary>
		public bool IsHost {
			get {
				TransportStats transport = Transport;
				if (transport == null) {
					return false;
				}
				return transport.IsHost;
			}
		}

		/// <summary>
		/// Serializes the properties and fields of an object to JSON.
		/// </summary>
		/// <param name="jsonObject">The JSON object.</param>
		protected override void SerializeProperties(System.Collections.Generic.Dictionary<string, string> jsonObject) {
			base.SerializeProperties(jsonObject);
			// type is always written, unlike transport. TypeToString gives null for a StreamType
			// outside the five it lists.
			jsonObject["type"] = VALMEBEX.IceLink.JsonSerializer.SerializeString(TypeToString(Type));
			if (this.Transport != null) {
				jsonObject["transport"] = VALMEBEX.IceLink.TransportStats.ToJson (this.Transport);
			}
		}

		/// <summary>
		/// Deserializes the properties and fields of an object from JSON.
		/// </summary>
		/// <param name="key">The key.</param>
		/// <param name="valueJson">The value's JSON.</param>
		protected override void DeserializeProperties(string key, string valueJson) {
			base.DeserializeProperties(key, valueJson);
			switch (key) {
			case "type":
				Type = TypeFromString(VALMEBEX.IceLink.JsonSerializer.DeserializeString(valueJson));
				break;
			case "transport":
				this.Transport = VALMEBEX.IceLink.TransportStats.FromJson (valueJson);
				break;
			}
		}

		private string TypeToString(VALMEBEX.IceLink.StreamType type) {
			switch (type) {
			case StreamType.Audio:
				return "audio";
			case StreamType.Video:
				return "video";
			case StreamType.Application:
				return "application";
			case StreamType.Message:
				return "message";
			case StreamType.Text:
				return "text";
			default:
				return null;
			}
		}

		private VALMEBEX.IceLink.StreamType TypeFromString(string typeString) {
			if (typeString != null) {
				switch (typeString) {
				case "audio":
					return StreamType.Audio;
				case "video":
					return StreamType.Video;
				case "application":
					return StreamType.Application;
				case "message":
					return StreamType.Message;
				case "text":
					return StreamType.Text;
				default:
					break;
				}
			}
			// null and unrecognized strings fall back to Text.
			return StreamType.Text;
		}
	}

	/// <summary>
	/// Represents a transport used to send and/or receive media.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public class TransportInfo : VALMEBEX.IceLink.Info {

		/// <summary>
		/// The local certificate.
		/// </summary>
		public VALMEBEX.IceLink.CertificateInfo LocalCertificate { get; set; }

		/// <summary>
		/// The remote certificate.
		/// </summary>
		public VALMEBEX.IceLink.CertificateInfo RemoteCertificate { get; set; }

		/// <summary>
		/// The set of local candidates.
		/// </summary>
		public VALMEBEX.IceLink.CandidateInfo[] LocalCandidates { get; set; }

		/// <summary>
		/// The set of remote candidates.
		/// </summary>
		public VALMEBEX.IceLink.CandidateInfo[] RemoteCandidates { get; set; }

		/// <summary>
		/// The set of candidate pairs.
		/// </summary>
		public VALMEBEX.IceLink.CandidatePairInfo[] CandidatePairs { get; set; }

		/// <summary>
		/// The ID of the active candidate pair.
		/// </summary>
		public string ActiveCandidatePairId { get; set; }

		/// <summary>
		/// Default TransportInfo constructor.
		/// </summary>
		public TransportInfo ()
			: base () {
		}

		/// <summary>
		/// lastStats is null for the first sample. In that case every child info is built with no
		/// earlier stats.
		/// </summary>
		internal TransportInfo (VALMEBEX.IceLink.TransportStats stats, VALMEBEX.IceLink.TransportStats lastStats)
			: base () {
			// set id
			this.Id = stats.Id;

			// check last values
			bool first = lastStats == null;

			// add certificates
			if (stats.LocalCertificate != null) {
				this.LocalCertificate = new CertificateInfo (stats.LocalCertificate, first ? null : lastStats.LocalCertificate);
			}
			if (stats.RemoteCertificate != null) {
				this.RemoteCertificate = new CertificateInfo(stats.RemoteCertificate, first ? null : lastStats.RemoteCertificate);
			}

			// add local candidates
			if (stats.LocalCandidates != null) {
				// The result keeps the length and order of stats.LocalCandidates.
				this.LocalCandidates = new CandidateInfo[stats.LocalCandidates.Length];
				for (int ii = 0; ii < stats.LocalCandidates.Length; ii++) {
					VALMEBEX.IceLink.CandidateStats localCandidateStats = stats.LocalCandidates[ii];
					VALMEBEX.IceLink.CandidateStats lastLocalCandidateStats = null;
					if (!first) {
						// Earlier stats are matched by Id, not by position, so candidates added,
						// removed or reordered between samples still pair up. A candidate with no
						// match gets null.
						lastLocalCandidateStats = FindMatchingCandidate(lastStats.LocalCandidates, localCandidateStats.Id);
					}
					this.LocalCandidates[ii] = new CandidateInfo(localCandidateStats, lastLocalCandidateStats);
				}
			}

			// add remote candidates
			if (stats.RemoteCandidates != null) {
				this.RemoteCandidates = new CandidateInfo[stats.RemoteCandidates.Length];
				for (int ii = 0; ii < stats.RemoteCandidates.Length; ii++) {
					VALMEBEX.IceLink.CandidateStats remoteCandidateStats = stats.RemoteCandidates[ii];
					VALMEBEX.IceLink.CandidateStats lastRemoteCandidateStats = null;
					if (!first) {
						lastRemoteCandidateStats = FindMatchingCandidate(lastStats.RemoteCandidates, remoteCandidateStats.Id);
					}
					this.RemoteCandidates[ii] = new CandidateInfo(remoteCandidateStats, lastRemoteCandidateStats);
				}
			}

			// add candidate pairs
			if (stats.CandidatePairs != null) {
				this.CandidatePairs = new CandidatePairInfo[stats.CandidatePairs.Length];
				for (int ii = 0; ii < stats.CandidatePairs.Length; ii++) {
					VALMEBEX.IceLink.CandidatePairStats candidatePairStats = stats.CandidatePairs[ii];
					VALMEBEX.IceLink.CandidatePairStats lastCandidatePairStats = null;
					if (!first) {
						// Candidate pairs are matched by Id in the same way.
						lastCandidatePairStats = FindMatchingCandidatePair(lastStats.CandidatePairs, candidatePairStats.Id);
					}
					this.CandidatePairs[ii] = new CandidatePairInfo(candidatePairStats, lastCandidatePairStats);
				}
			}

			// set active candidate pair id
			this.ActiveCandidatePairId = stats.ActiveCandidatePair == null ? null : stats.ActiveCandidatePair.Id;
		}

		private VALMEBEX.IceLink.CandidateStats FindMatchingCandidate(VALMEBEX.IceLink.CandidateStats[] candidates, string id) {
			// check for incoming list of candidates and match to a candidate
			if (candidates != null) {
				foreach (var candidate in candidates) {
					// string == compares contents. If an Id repeats, the first candidate with it
					// wins.
					if (candidate.Id == id) {
						return candidate;
					}
				}
			}
			return null;
		}

		private VALMEBEX.IceLink.CandidatePairStats FindMatchingCandidatePair(VALMEBEX.IceLink.CandidatePairStats[] candidatePairs, string id) {
			// check for incoming list of candidate pairs and match to a candidate pair
			if (candidatePairs != null) {
				foreach (var candidatePair in candidatePairs) {
					if (candidatePair.Id == id) {
						return candidatePair;
					}
				}
			}
			return null;
		}

		/// <summary>
		/// Converts a TransportInfo to a JSON string.
		/// </summary>
		/// <returns>The JSON representation.</returns>
		public string ToJson () {
			return ToJson (this);
		}

		/// <summary>
		/// Serializes the properties and fields of an object to JSON.
		/// </summary>
		/// <param name="jsonObject">The JSON object.</param>
		protected override void SerializeProperties(
			System.Collections.Generic.Dictionary<string, string> jsonObject
		) {
			base.SerializeProperties (jsonObject);

			if (LocalCertificate != null) {
				jsonObject["localCertificate"] = CertificateInfo.ToJson (LocalCertificate);
			}
			if (RemoteCertificate != null) {
				jsonObject["remoteCertificate"] = CertificateInfo.ToJson (RemoteCertificate);
			}
			if (LocalCandidates != null) {
				jsonObject["localCandidates"] = CandidateInfo.ToJsonArray (LocalCandidates);
			}
			if (RemoteCandidates != null) {
				jsonObject["remoteCandidates"] = CandidateInfo.ToJsonArray (RemoteCandidates);
			}
			if (CandidatePairs != null) {
				jsonObject["candidatePairs"] = CandidatePairInfo.ToJsonArray (CandidatePairs);
			}
			if (ActiveCandidatePairId != null) {
				jsonObject["activeCandidatePairId"] = VALMEBEX.IceLink.JsonSerializer.SerializeString (ActiveCandidatePairId);
			}
		}

		/// <summary>
		/// Deserializes the properties and fields of an object from JSON.
		/// </summary>
		/// <param name="key">The key.</param>
		/// <param name="valueJson">The value's JSON.</param>
		protected override void DeserializeProperties(
			string key,
			string valueJson
		) {
			base.DeserializeProperties (key, valueJson);

			switch (key) {
			case "localCertificate":
				LocalCertificate = CertificateInfo.FromJson (valueJson);
				break;
			case "remoteCertificate":
				RemoteCertificate = CertificateInfo.FromJson (valueJson);
				break;
			case "localCandidates":
				LocalCandidates = CandidateInfo.FromJsonArray (valueJson);
				break;
			case "remoteCandidates":
				RemoteCandidates = CandidateInfo.FromJsonArray (valueJson);
				break;
			case "candidatePairs":
				CandidatePairs = CandidatePairInfo.FromJsonArray (valueJson);
				break;
			case "activeCandidatePairId":
				ActiveCandidatePairId = VALMEBEX.IceLink.JsonSerializer.DeserializeString (valueJson);
				break;
			}
		}

		/// <summary>
		/// Converts a TransportInfo to a JSON string.
		/// </summary>
		/// <param name="transportReport">The TransportInfo.</param>
		/// <returns>The JSON representation.</returns>
		public static string ToJson (VALMEBEX.IceLink.TransportInfo transportReport) {
			return VALMEBEX.IceLink.JsonSerializer.SerializeObject<VALMEBEX.IceLink.TransportInfo> (transportReport, delegate(VALMEBEX.IceLink.TransportInfo info, System.Collections.Generic.Dictionary<string, string> dict) {
				// SerializeProperties is virtual, so a subclass passed in here adds its own keys.
				info.SerializeProperties (dict);
			});
		}

		/// <summary>
		/// Converts a JSON string to a TransportInfo.
		/// </summary>
		/// <param name="transportReportJson">The JSON representation.</param>
		/// <returns>The TransportInfo value.</returns>
		public static VALMEBEX.IceLink.TransportInfo FromJson (string transportReportJson) {
			return VALMEBEX.IceLink.JsonSerializer.DeserializeObject<VALMEBEX.IceLink.TransportInfo> (transportReportJson, delegate() {
				return new VALMEBEX.IceLink.TransportInfo();
			}, delegate(VALMEBEX.IceLink.TransportInfo info, string key, string value) {
				// Each key goes through DeserializeProperties, with the base class handling it
				// first.
				info.DeserializeProperties (key, value);
			});
		}

		/// <summary>
		/// Converts a TransportInfo[] to a JSON string.
		/// </summary>
		/// <param name="transportInfos">The TransportInfo[].</param>
		/// <returns>The JSON representation.</returns>
		public static string ToJsonArray (VALMEBEX.IceLink.TransportInfo[] transportInfos) {
			return VALMEBEX.IceLink.JsonSerializer.SerializeObjectArray<VALMEBEX.IceLink.TransportInfo> (transportInfos, VALMEBEX.IceLink.TransportInfo.ToJson);
		}

		/// <summary>
		/// Converts a JSON string to a TransportInfo[].
		/// </summary>
		/// <param name="transportInfosJson">The JSON representation.</param>
		/// <returns>The TransportInfo[] value.</returns>
		public static VALMEBEX.IceLink.TransportInfo[] FromJsonArray (string transportInfosJson) {
			var transportInfos = VALMEBEX.IceLink.JsonSerializer.DeserializeObjectArray<VALMEBEX.IceLink.TransportInfo> (transportInfosJson, VALMEBEX.IceLink.TransportInfo.FromJson);
			// When DeserializeObjectArray returns null, so does this, rather than an empty array.
			if (transportInfos == null) {
				return null;
			}
			return transportInfos.ToArray ();
		}
	}
}
