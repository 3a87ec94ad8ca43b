using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using VALMEBEX.IceLink.Sdp.Ice;

namespace VALMEBEX.IceLink
{
	/// <summary>
	/// Represents an ICE candidate.
	/// </summary>
	[ComVisible(true)]
	public class Candidate
	{
		/// <summary>
		/// Whether the candidate has been dispatched.
		/// </summary>
		public bool Dispatched
		{
			get;
			set;
		}

		/// <summary>
		/// The index of the media section to which the candidate belongs.
		/// </summary>
		public int SdpMediaIndex
		{
			get;
			set;
		}

		private CandidateAttribute _SdpCandidateAttribute;
		/// <summary>
		/// The candidate attribute.
		/// </summary>
		public CandidateAttribute SdpCandidateAttribute
		{
			get
			{
				return _SdpCandidateAttribute;
			}
			set
			{
				// Protocol is set from the value here, so it changes only through this setter.
				// Assigning null throws a NullReferenceException before anything is stored.
				Protocol = CandidateUtility.ProtocolTypeFromString(value.Protocol);
				_SdpCandidateAttribute = value;
			}
		}

		private ProtocolType _RelayProtocol = ProtocolType.Unknown;
		/// <summary>
		/// The protocol used to relay media.
		/// </summary>
		[Obsolete]
		public ProtocolType TurnTransportProtocol
		{
			get
			{
				// This reads and writes the same backing field as RelayProtocol.
				return RelayProtocol;
			}
			set
			{
				RelayProtocol = value;
			}
		}
		/// <summary>
		/// The protocol used to relay media.
		/// </summary>
		public ProtocolType RelayProtocol
		{
			get
			{
				return _RelayProtocol;
			}
			set
			{
				_RelayProtocol = value;
			}
		}

		private ProtocolType _Protocol = ProtocolType.Unknown;
		internal ProtocolType Protocol
		{
			get
			{
				return _Protocol;
			}
			set
			{
				_Protocol = value;
			}
		}

		public string ToJson()
		{
			return ToJson(this);
		}

		/// <summary>
		/// Converts a <see cref="Candidate" /> to JSON.
		/// </summary>
		/// <param name="candidate">The candidate to convert.</param>
		/// <returns>The JSON.</returns>
		static public string ToJson(Candidate candidate)
		{
			return JsonSerializer.SerializeObject<Candidate>(candidate, new Action2<Candidate, Dictionary<string, string>>((c, jsonObject) =>
			{
				var ep = candidate.SdpCandidateAttribute;
				if (ep != null)
				{
					var epString = ep.ToString();
					// The JSON form always carries the "a=" prefix, whether or not ToString
					// includes it.
					if (!epString.StartsWith("a="))
					{
						epString = "a=" + epString;
					}
					jsonObject["sdpCandidateAttribute"] = JsonSerializer.SerializeString(epString);
				}
				jsonObject["sdpMediaIndex"] = JsonSerializer.SerializeInteger(new int?(candidate.SdpMediaIndex));
			}));
		}

		/// <summary>
		/// Creates a <see cref="Candidate" /> from JSON.
		/// </summary>
		/// <param name="candidateJson">The JSON.</param>
		/// <returns>The candidate.</returns>
		static public Candidate FromJson(string candidateJson)
		{
			return JsonSerializer.DeserializeObject<Candidate>(candidateJson, new Function0<Candidate>(() =>
			{
				return new Candidate();
			}), new Action3<Candidate, string, string>((candidate, name, valueJson) =>
			{
				// Unrecognised field names are ignored.
				switch (name)
				{
					case "sdpCandidateAttribute":
					{
						var ep = JsonSerializer.DeserializeString(valueJson);
						if (ep != null)
						{
							// A missing "a=" prefix is added so both prefixed and bare lines are
							// accepted.
							if (!ep.StartsWith("a="))
							{
								ep = "a=" + ep;
							}
							// The line must parse to a CandidateAttribute. Any other attribute
							// type reaches the setter as null.
							candidate.SdpCandidateAttribute = Sdp.Attribute.Parse(ep) as CandidateAttribute;
						}
						break;
					}
					case "sdpMediaIndex":
					{
						// Calling .Value throws an InvalidOperationException when the integer
						// deserializes to null.
						candidate.SdpMediaIndex = JsonSerializer.DeserializeInteger(valueJson).Value;
						break;
					}
				}
			}));
		}

	}
}
