/*
 * Maps, in both directions, between each stream's position in the local list and the position of
 * its media section in a remote offer. Reset sizes both arrays to the stream count and fills them
 * with the identity mapping, and SetMatchingIndexes then overwrites single pairs. Per-type lists
 * record where audio, video and application entries sit in the local list and in the offer, so the
 * k-th stream of a type can be paired with the k-th section of that type. The Populate methods
 * only append, so they need a Reset first when their input changes.
 */
using System;
using System.Collections.Generic;

namespace VALMEBEX.IceLink
{
	internal class SessionDescriptionStreamMatcher<TStream> where TStream : StreamBase
	{
		//these are converted from simple arrays, to lists, so they can expand.
		//expanding these lists suggests that there are multiple streams in one description.
		private List<int> _OffererAudioStreamIndex = new List<int>();
		private List<int> _OffererVideoStreamIndex = new List<int>();
		private List<int> _OffererDataStreamIndex = new List<int>();

		/// <summary>
		/// Indexed by local stream position and holding the offer media index; identity after
		/// Reset.
		/// </summary>
		private int[] _OffererStreamIndexByInternalIndex;

		private List<int> _InternalAudioStreamIndex = new List<int>();
		private List<int> _InternalVideoStreamIndex = new List<int>();
		private List<int> _InternalDataStreamIndex = new List<int>();

		/// <summary>
		/// Inverse of _OffererStreamIndexByInternalIndex, indexed by offer media position.
		/// </summary>
		private int[] _InternalStreamIndexByOfferIndex;

		public SessionDescriptionStreamMatcher(int numStreams)
		{
			Reset(numStreams);
		}

		/// <summary>
		/// Reuses the current size, so it depends on an earlier Reset(int), which the constructor
		/// performs.
		/// </summary>
		public void Reset()
		{
			Reset(this._OffererStreamIndexByInternalIndex.Length);
		}

		public void Reset(int numStreams)
		{
			_OffererAudioStreamIndex.Clear();
			_OffererVideoStreamIndex.Clear();
			_OffererDataStreamIndex.Clear();
			_OffererStreamIndexByInternalIndex = new int[numStreams];

			_InternalAudioStreamIndex.Clear();
			_InternalVideoStreamIndex.Clear();
			_InternalDataStreamIndex.Clear();
			_InternalStreamIndexByOfferIndex = new int[numStreams];

			for (int i = 0; i < numStreams; i++)
			{
				_OffererStreamIndexByInternalIndex[i] = i;
				_InternalStreamIndexByOfferIndex[i] = i;
			}
		}

		/// <summary>
		/// Gets the offerer (remote) stream index for a given internal index.
		/// </summary>
		/// <param name="internalStreamIndex">Internal index to get offerer index for.</param>
		/// <returns>The offerer (remote) stream index, or -1 if none exists.</returns>
		public int GetOffererStreamIndexFor(int internalStreamIndex)
		{
			// Any index at or past the stream count returns -1.
			if (_OffererStreamIndexByInternalIndex.Length > internalStreamIndex)
			{
				return _OffererStreamIndexByInternalIndex[internalStreamIndex];
			}
			return -1;
		}

		/// <summary>
		/// Gets the internal stream index for a given offerer (remote) index.
		/// </summary>
		/// <param name="offererStreamIndex">Offerer (remote) index to get internal index for.</param>
		/// <returns>The internal stream index, or -1 if none exists.</returns>
		public int GetInternalStreamIndexFor(int offererStreamIndex)
		{
			if (_InternalStreamIndexByOfferIndex.Length > offererStreamIndex)
			{
				return _InternalStreamIndexByOfferIndex[offererStreamIndex];
			}
			return -1;
		}

		/// <summary>
		/// Writes both directions. An internal index past the stream count throws the explicit
		/// exception, and an offerer index past the array throws IndexOutOfRangeException.
		/// </summary>
		public void SetMatchingIndexes(int internalStreamIndex, int offererStreamIndex)
		{
			if (_OffererStreamIndexByInternalIndex.Length > internalStreamIndex)
			{
				_OffererStreamIndexByInternalIndex[internalStreamIndex] = offererStreamIndex;
				_InternalStreamIndexByOfferIndex[offererStreamIndex] = internalStreamIndex;
			}
			else
			{
				throw new Exception(string.Format("Cannot set offerer stream index for the internal stream index {0}. Number of streams exceeded.", internalStreamIndex.ToString()));
			}
		}

		/// <summary>
		/// Stops at the first stream whose type is not audio, video or application and returns an
		/// error; positions added before it stay in the lists.
		/// </summary>
		internal Error PopulateInternalStreamTypeIndexes(System.Collections.Generic.List<TStream> streams)
		{
			for (int i = 0; i < streams.Count; i++)
			{
				StreamType type = streams[i].Type;
				if (type == StreamType.Audio)
				{
					_InternalAudioStreamIndex.Add(i);
				}
				else if (type == StreamType.Video)
				{
					_InternalVideoStreamIndex.Add(i);
				}
				else if (type == StreamType.Application)
				{
					_InternalDataStreamIndex.Add(i);
				}
				else
				{
					return new Error(ErrorCode.ConnectionInvalidArchitecture, new System.Exception(string.Format("Sdp offer contains a stream of type {0}. Processing of such streams is not currently supported.", type.ToString())));
				}
			}
			return null;
		}

		/// <summary>
		/// Example: media sections [audio, video, audio] give audio positions [0, 2] and video
		/// position [1].
		/// </summary>
		internal Error PopulateOffererStreamTypeIndexes(Sdp.MediaDescription[] sdpMediaDescriptions)
		{
			for (int i = 0; i < sdpMediaDescriptions.Length; i++)
			{
				StreamType type = Sdp.MediaType.ToStreamType(sdpMediaDescriptions[i].Media.MediaType);
				if (type == StreamType.Audio)
				{
					_OffererAudioStreamIndex.Add(i);
				}
				else if (type == StreamType.Video)
				{
					_OffererVideoStreamIndex.Add(i);
				}
				else if (type == StreamType.Application)
				{
					_OffererDataStreamIndex.Add(i);
				}
				else
				{
					return new Error(ErrorCode.ConnectionInvalidArchitecture, new System.Exception(string.Format("Sdp offer contains a stream of type {0}. Processing of such streams is not currently supported.", type.ToString())));
				}
			}
			return null;
		}

		/// <summary>
		/// Returns the offer position of the indexInType-th section of that type, e.g. (Audio, 1)
		/// gives 2 for the example above. Other types return -1, and an indexInType past the list
		/// throws.
		/// </summary>
		internal int GetOffererStreamMediaIndexForStream(StreamType type, int indexInType)
		{
			if (type == StreamType.Audio)
			{
				return _OffererAudioStreamIndex[indexInType];
			}
			else if (type == StreamType.Video)
			{
				return _OffererVideoStreamIndex[indexInType];
			}
			else if (type == StreamType.Application)
			{
				return _OffererDataStreamIndex[indexInType];
			}
			return -1;
		}

		internal int GetInternalStreamMediaIndexForStream(StreamType type, int indexInType)
		{
			if (type == StreamType.Audio)
			{
				return _InternalAudioStreamIndex[indexInType];
			}
			else if (type == StreamType.Video)
			{
				return _InternalVideoStreamIndex[indexInType];
			}
			else if (type == StreamType.Application)
			{
				return _InternalDataStreamIndex[indexInType];
			}
			return -1;
		}
	}
}
