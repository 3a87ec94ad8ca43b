using System.Collections.Generic;
using System.Linq;

namespace VALMEBEX.IceLink
{
	/// <summary>
	/// Represents a WebRTC bundle grouping.
	/// </summary>
    internal class BundleGroup
    {
		/// <summary>
		/// Gets or sets the bundle only flag.
		/// </summary>
		public bool BundleOnly { get; set; }

		/// <summary>
		/// Gets the core transport.
		/// </summary>
		internal CoreTransport CoreTransport
		{
			get
			{
				// The bundle transport is the RTP transport of the tagged section. It is null
				// until a section is tagged.
				if (TaggedMSection != null)
				{
					return TaggedMSection.CoreTransportRtp;
				}
				return null;
			}
		}

		/// <summary>
		/// Gets the tagged M-Line section.
		/// </summary>
		public Stream TaggedMSection { get; set; }

		private List<Stream> _Streams = new List<Stream>();
		/// <summary>
		/// Gets the streams.
		/// </summary>
		public Stream[] Streams
		{
			get
			{
				var taggedMSection = TaggedMSection;
				// When a section is tagged it is placed at index 0 and the rest keep their
				// insertion order, matched by Id so it is not listed twice.
				if (TaggedMSection == null)
				{
					return _Streams.ToArray();
				}
				else
				{
					// The array is sized to the full list, so the tagged section is expected to be
					// one of the added streams.
					var streams = new Stream[_Streams.Count];
					streams[0] = taggedMSection;
					var i = 1;
					foreach (var stream in _Streams)
					{
						if (stream.Id != taggedMSection.Id)
						{
							streams[i] = stream;
							i++;
						}
					}
					return streams;
				}
			}
		}

		/// <summary>
		/// Adds the specified stream.
		/// </summary>
		/// <param name="stream">The stream.</param>
		public void Add(Stream stream)
		{
			_Streams.Add(stream);
		}

		/// <summary>
		/// Gets the media stream identifiers.
		/// </summary>
		/// <value>The media stream identifiers.</value>
		public string[] MediaStreamIdentifiers
		{
			get
			{
				// Streams builds a new array on each access, so this getter rebuilds it on every
				// loop pass.
				var identifiers = new string[Streams.Length];
				for (var i = 0; i < Streams.Length; i++)
				{
					identifiers[i] = Streams[i].MediaStreamIdentification;
				}
				return identifiers;
			}
		}

		/// <summary>
		/// Removes the specified stream.
		/// </summary>
		/// <param name="stream">The stream.</param>
		public bool Remove(Stream stream)
		{
			var id = stream.MediaStreamIdentification;
			return Remove(id);
		}

		/// <summary>
		/// Removes the specified identifier.
		/// </summary>
		/// <param name="id">The identifier.</param>
		public bool Remove(string id)
		{
			// Removing the tagged stream also clears the tag, so CoreTransport becomes null.
			if (TaggedMSection != null && TaggedMSection.MediaStreamIdentification == id)
			{
				TaggedMSection = null;
			}
			Stream streamToRemovePre = null;
			// Matching is by media stream identification. If several streams share the id, only
			// the last match is removed.
			foreach (var stream in _Streams)
			{
				if (stream.MediaStreamIdentification == id)
				{
					streamToRemovePre = stream;
				}
			}
			if (streamToRemovePre != null)
			{
				var streamToRemove = streamToRemovePre;
				return _Streams.Remove(streamToRemove);
			}
			// Returns false when no stream has this id, but the tag may still have been cleared
			// above.
			return false;
		}
    }
}
