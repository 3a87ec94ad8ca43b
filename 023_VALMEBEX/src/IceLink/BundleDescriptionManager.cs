using System;
using System.Collections.Generic;
using VALMEBEX.IceLink.Sdp;

namespace VALMEBEX.IceLink
{
	/// <summary>
	/// Works out the BUNDLE groups (RFC 8843) of a session description and moves bundled streams
	/// onto the core transport of their group's tagged stream.
	/// </summary>
	internal static class BundleDescriptionManager
	{
		/// <summary>
		/// Adds a BUNDLE group to a local description. An offer bundles every section that has a
		/// mid; an answer keeps only the mids of the remote offer's first group, in its order.
		/// </summary>
		public static void UpdateDescription(SessionDescription description, BundlePolicy bundlePolicy, SessionDescription remoteDescription, Stream[] streams)
		{
			var message = description.SdpMessage;
			if (message == null || bundlePolicy == BundlePolicy.Disabled)
			{
				return;
			}
			var localMids = new List<string>();
			foreach (var mediaDescription in message.MediaDescriptions)
			{
				var mid = GetMid(mediaDescription);
				if (mid != null && (mediaDescription.Media.TransportPort != 0 || mediaDescription.BundleOnly))
				{
					localMids.Add(mid);
				}
			}
			var mids = localMids;
			if (!description.IsOffer)
			{
				mids = new List<string>();
				var remoteGroups = (remoteDescription == null || remoteDescription.SdpMessage == null) ? null : remoteDescription.SdpMessage.BundleGroups;
				if (remoteGroups != null && remoteGroups.Length > 0)
				{
					foreach (var mid in remoteGroups[0].Mids)
					{
						if (localMids.Contains(mid))
						{
							mids.Add(mid);
						}
					}
				}
			}
			if (mids.Count > 0)
			{
				message.AddSessionAttribute(new GroupAttribute(GroupSemanticsType.Bundling, mids.ToArray()));
			}
		}

		/// <summary>
		/// The BUNDLE groups of a description, each with the streams whose mids it lists; the
		/// stream of the group's first mid is the tagged one.
		/// </summary>
		public static BundleGroup[] ExtractBundleGroups(SessionDescription description, Stream[] streams)
		{
			var groups = new List<BundleGroup>();
			var sdpGroups = (description == null || description.SdpMessage == null) ? null : description.SdpMessage.BundleGroups;
			if (sdpGroups == null)
			{
				return groups.ToArray();
			}
			foreach (var sdpGroup in sdpGroups)
			{
				if (sdpGroup == null)
				{
					continue;
				}
				var group = new BundleGroup { BundleOnly = sdpGroup.BundleOnly };
				foreach (var mid in sdpGroup.Mids)
				{
					foreach (var stream in streams)
					{
						if (stream.MediaStreamIdentification == mid)
						{
							group.Add(stream);
							if (group.TaggedMSection == null)
							{
								group.TaggedMSection = stream;
							}
						}
					}
				}
				if (group.TaggedMSection != null)
				{
					groups.Add(group);
				}
			}
			return groups.ToArray();
		}

		/// <summary>
		/// Applies the bundling that the description manager negotiated for each stream. Item1
		/// lists (core transport to disable, core transport to use, media index) for streams that
		/// are now bundled; Item2 lists streams whose tentative bundle transport is dropped.
		/// </summary>
		public static Pair<List<Triple<CoreTransport, CoreTransport, int?>>, List<Stream>> ReassignTransportsAndUpdateProperties(SessionDescription description, Stream[] streams, bool isLocalDescription)
		{
			var reassigned = new List<Triple<CoreTransport, CoreTransport, int?>>();
			var unbundled = new List<Stream>();
			var groups = ExtractBundleGroups(description, streams);
			foreach (var stream in streams)
			{
				var manager = stream.MediaDescriptionManager as MediaDescriptionManager;
				var group = FindGroup(groups, stream);
				if (manager != null && manager.Bundled && group != null && group.TaggedMSection.Id != stream.Id)
				{
					var target = group.CoreTransport;
					var own = stream.CoreTransportRtp;
					if (target != null && own != null && own.Id != target.Id)
					{
						reassigned.Add(new Triple<CoreTransport, CoreTransport, int?>(own, target, GetMediaIndex(description, stream)));
					}
					stream.BundleCoreTransport = target;
					if (!stream.Bundled)
					{
						stream.ProcessBundledStateChanged(true);
					}
				}
				else if (!description.IsOffer || !isLocalDescription)
				{
					var bundleCoreTransport = stream.BundleCoreTransport;
					if (bundleCoreTransport != null && (stream.CoreTransportRtp == null || stream.CoreTransportRtp.Id != bundleCoreTransport.Id))
					{
						unbundled.Add(stream);
					}
					stream.Bundled = false;
				}
			}
			return new Pair<List<Triple<CoreTransport, CoreTransport, int?>>, List<Stream>>(reassigned, unbundled);
		}

		private static BundleGroup FindGroup(BundleGroup[] groups, Stream stream)
		{
			foreach (var group in groups)
			{
				foreach (var member in group.Streams)
				{
					if (member.Id == stream.Id)
					{
						return group;
					}
				}
			}
			return null;
		}

		private static int? GetMediaIndex(SessionDescription description, Stream stream)
		{
			var mediaDescriptions = description.SdpMessage.MediaDescriptions;
			for (var i = 0; i < mediaDescriptions.Length; i++)
			{
				if (GetMid(mediaDescriptions[i]) == stream.MediaStreamIdentification)
				{
					return i;
				}
			}
			return stream.Index;
		}

		private static string GetMid(Sdp.MediaDescription mediaDescription)
		{
			var attribute = mediaDescription.GetMediaStreamIdentifierAttribute();
			return attribute == null ? null : attribute.IdentificationTag;
		}
	}
}
