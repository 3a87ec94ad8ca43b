/*
 * Keeps the local streams in a dictionary keyed by id and in ordered lists per media type, and
 * matches them to SDP media descriptions by their position within each type through a shared
 * stream matcher. AddStream and RemoveStream change the dictionary and the lists together and then
 * reset the matcher to the new stream count. ProcessDescription validates a description, rebuilds
 * the matcher's indexes only for offers, and then processes audio, video and data streams in that
 * order, stopping at the first error. Other members assign MIDs, sort out new and vanished streams
 * during renegotiation, reorder media descriptions into the offerer's order, and edit codecs in
 * the local description.
 */
using System;
using System.Collections.Generic;

namespace VALMEBEX.IceLink
{
    abstract class SessionDescriptionManagerBase<TStream, TAudioStream, TVideoStream, TDataStream, TDataChannel>
        where TStream : StreamBase
        where TAudioStream : TStream, IAudioStream
        where TVideoStream : TStream, IVideoStream
        where TDataStream : TStream, IDataStream<TDataChannel>
        where TDataChannel : IDataChannel<TDataChannel>
    {
        #region Constructors

        public SessionDescriptionManagerBase()
        {
            // Starts with a count of zero; the first AddStream resets the matcher to the real
            // stream count.
            _StreamMatcher = new SessionDescriptionStreamMatcher<TStream>(0);
        }

        #endregion

        #region Abstract Methods

        protected abstract TStream[] AudioStreams { get; }

        protected abstract TStream[] VideoStreams { get; }

        protected abstract TStream[] DataStreams { get; }

        /// <summary>
        /// Must return the same dictionary on each read, since AddStream and RemoveStream change it
        /// and ValidateBaseDescription compares its count with the number of media descriptions.
        /// </summary>
        protected abstract Dictionary<string, TStream> Streams { get; }

        /// <summary>
        /// Derived classes supply this handler; it runs for each matched stream before the stream's
        /// own processing, and a non-null Error stops ProcessDescription.
        /// </summary>
        protected abstract Error ProcessSdpMediaDescriptionForStream(TStream stream, Sdp.MediaDescription sdpMediaDescription, int sdpMediaIndex, bool isLocalDescription, bool isRenegotiation);

        #endregion

        #region Fields

        /// <summary>
        /// Shared matching state: which internal stream index pairs with which offerer
        /// media-description index, read later by GetOffererStreamIndexFor and
        /// AddMediaDescriptions.
        /// </summary>
        protected SessionDescriptionStreamMatcher<TStream> _StreamMatcher;

        /// <summary>
        /// All streams in the order they were added; the per-type lists below keep that same
        /// relative order, and a stream's position in its type list is the local index used for
        /// matching.
        /// </summary>
        protected List<TStream> _StreamIndex = new List<TStream>();
        protected List<TStream> _AudioStreamIndex = new List<TStream>();
        protected List<TStream> _VideoStreamIndex = new List<TStream>();
        protected List<TStream> _DataStreamIndex = new List<TStream>();

        #endregion

        #region Private Methods

        /// <summary>
        /// Every stream goes into _StreamIndex and into exactly one type list; a type other than
        /// audio, video or application throws.
        /// </summary>
        private void AddToIndex(TStream stream)
        {
            _StreamIndex.Add(stream);
            if (stream.Type == StreamType.Audio)
            {
                _AudioStreamIndex.Add(stream);
            }
            else if (stream.Type == StreamType.Video)
            {
                _VideoStreamIndex.Add(stream);
            }
            else if (stream.Type == StreamType.Application)
            {
                _DataStreamIndex.Add(stream);
            }
            else
            {
                throw new Exception("Unsupported stream type.");
            }
        }

        /// <summary>
        /// List.Remove drops only the first occurrence and does nothing if the stream is absent.
        /// </summary>
        private void RemoveFromIndex(TStream stream)
        {
            _StreamIndex.Remove(stream);
            if (stream.Type == StreamType.Audio)
            {
                _AudioStreamIndex.Remove(stream);
            }
            else if (stream.Type == StreamType.Video)
            {
                _VideoStreamIndex.Remove(stream);
            }
            else if (stream.Type == StreamType.Application)
            {
                _DataStreamIndex.Remove(stream);
            }
            else
            {
                throw new Exception("Unsupported stream type.");
            }
        }

        #endregion

        #region Internal Methods

        internal int GetOffererStreamIndexFor(int answererStreamIndex)
        {
            return _StreamMatcher.GetOffererStreamIndexFor(answererStreamIndex);
        }

        /// <summary>
        /// Resets the given matcher to the stream count, fills its internal per-type indexes from
        /// the streams, and fills the offerer indexes from the descriptions only if that first step
        /// returned no error.
        /// </summary>
        internal Error PopulateStreamTypeIndexes(Sdp.MediaDescription[] descriptions, List<TStream> streams, SessionDescriptionStreamMatcher<TStream> streamMatcher)
        {
            streamMatcher.Reset(streams.Count);
            var err = streamMatcher.PopulateInternalStreamTypeIndexes(streams);
            if (err == null)
            {
                err = streamMatcher.PopulateOffererStreamTypeIndexes(descriptions);
            }
            return err;
        }

        #endregion

        #region Public Methods

        public void AddStream(TStream stream)
        {
            // Dictionary.Add throws on a duplicate id before the index lists or matcher are
            // touched.
            Streams.Add(stream.Id, stream);
            AddToIndex(stream);
            // The stream count has changed, so earlier matching is discarded.
            ResetStreamMatcher();
        }

        public bool RemoveStream(TStream stream)
        {
            // An unknown id returns false and leaves the lists and matcher unchanged.
            if (Streams.Remove(stream.Id))
            {
                RemoveFromIndex(stream);
                ResetStreamMatcher();
                return true;
            }
            return false;
        }

        /// <summary>
        /// Returns the media descriptions whose MID matches no existing stream, together with the
        /// existing streams, as objects, that no media description referred to. Example for a first
        /// negotiation with m-lines audio, video, audio and no MID attributes: the MIDs become
        /// audio0, video0 and audio1, and are written onto the first two audio streams and the
        /// first video stream.
        /// </summary>
        internal Pair<StreamDescription[], object[]> ParseSessionDescriptionForStreamChangesAndUpdateMids(SessionDescription newRemoteDescription, TStream[] existingAudioStreams, TStream[] existingVideoStreams, TStream[] existingDataStreams)
        {
            var isRenegotiation = newRemoteDescription.Renegotiation;
            var mLines = newRemoteDescription.SdpMessage.MediaDescriptions;

            // A MID shared by several streams keeps only the last one added, with data streams
            // overwriting video and video overwriting audio.
            var existingStreamsByMid = new Dictionary<string, TStream>();
            // Counters start at -1 so the first increment gives 0, which is both the fallback MID
            // suffix and the array index of that type's stream.
            var audioTypeC = -1;
            var videoTypeC = -1;
            var dataTypeC = -1;

            // Index existing streams by MID.
            foreach (var stream in existingAudioStreams)
            {
                if (!string.IsNullOrEmpty(stream.MediaStreamIdentification))
                {
                    existingStreamsByMid[stream.MediaStreamIdentification] = stream;
                }
            }
            foreach (var stream in existingVideoStreams)
            {
                if (!string.IsNullOrEmpty(stream.MediaStreamIdentification))
                {
                    existingStreamsByMid[stream.MediaStreamIdentification] = stream;
                }
            }
            foreach (var stream in existingDataStreams)
            {
                if (!string.IsNullOrEmpty(stream.MediaStreamIdentification))
                {
                    existingStreamsByMid[stream.MediaStreamIdentification] = stream;
                }
            }

            // Find existing streams with matching MIDs, or assign MIDs to existing streams when not renegotiating.
            var existingStreamsFound = new List<TStream>();
            var newStreamsFound = new List<StreamDescription>();
            foreach (var mLine in mLines)
            {
                string mType = mLine.Media.MediaType;
                var msidAttribute = mLine.GetMediaStreamIdentifierAttribute();
                // An empty string here means no MID attribute; an attribute whose tag is empty
                // also falls through to the generated fallback below.
                string msid = string.Empty;
                if (msidAttribute != null)
                {
                    msid = msidAttribute.IdentificationTag;
                }

                // The type is trimmed and then compared case-sensitively.
                mType = mType.Trim();
                if (mType == "audio")
                {
                    audioTypeC++;

                    if (msid == string.Empty)
                    {
                        msid = "audio" + audioTypeC.ToString();
                    }

                    if (isRenegotiation)
                    {
                        ProcessMSection(existingStreamsFound, newStreamsFound, existingStreamsByMid, mLine, msid);
                    }
                    else
                    {
                        // Outside renegotiation, the n-th audio m-line's MID goes to the n-th
                        // existing audio stream, so there must be at least as many existing audio
                        // streams as audio m-lines.
                        existingAudioStreams[audioTypeC].MediaStreamIdentification = msid;
                    }
                }
                else if(mType == "video")
                {
                    videoTypeC++;

                    if (msid == string.Empty)
                    {
                        msid = "video" + videoTypeC.ToString();
                    }

                    if (isRenegotiation)
                    {
                        ProcessMSection(existingStreamsFound, newStreamsFound, existingStreamsByMid, mLine, msid);
                    }
                    else
                    {
                        existingVideoStreams[videoTypeC].MediaStreamIdentification = msid;
                    }
                }
                else if(mType == "application")
                {
                    dataTypeC++;

                    if (msid == string.Empty)
                    {
                        msid = "application" + dataTypeC.ToString();
                    }

                    if (isRenegotiation)
                    {
                        ProcessMSection(existingStreamsFound, newStreamsFound, existingStreamsByMid, mLine, msid);
                    }
                    else
                    {
                        existingDataStreams[dataTypeC].MediaStreamIdentification = msid;
                    }
                }
                else
                {
                    // An unknown media type throws instead of returning an Error, so the whole
                    // parse stops.
                    throw new Exception(string.Format("Unsupported stream type {0}", mType));
                }
            }

            // Remove existing streams found.
            foreach (var stream in existingStreamsFound)
            {
                // What remains are streams with a MID that no m-line named; outside renegotiation
                // nothing is added to the found list, so every stream that had a MID before this
                // call remains.
                existingStreamsByMid.Remove(stream.MediaStreamIdentification);
            }

            // Build final list of stream changes.
            var finalChanges = new List<object>();
            foreach (var change in existingStreamsByMid.Values)
            {
                finalChanges.Add(change);
            }

            return new Pair<StreamDescription[], object[]>(newStreamsFound.ToArray(), finalChanges.ToArray());
        }

        private void ProcessMSection(List<TStream> foundStreams, List<StreamDescription> newStreams, Dictionary<string, TStream> streamsByMid, Sdp.MediaDescription mSection, string mid)
        {
            // A known MID marks that stream as still present; an unknown MID turns the m-line into
            // a new StreamDescription.
            TStream stream;
            if (streamsByMid.TryGetValue(mid, out stream))
            {
                foundStreams.Add(stream);
            }
            else
            {
                newStreams.Add(new StreamDescription(mSection));
            }
        }

        internal void AddMediaDescriptions(Sdp.Message msg, Sdp.MediaDescription[] descriptions)
        {
            // Places description i at the offerer's index for stream i. Example: if the matcher
            // maps 0 to 1 and 1 to 0, the input [a, b] is added as [b, a]. Every slot is filled
            // only if the mapping covers each index from 0 to size-1 once.
            var size = descriptions.Length;
            var sorted = new Sdp.MediaDescription[size];
            for (var i = 0; i < size; i++)
            {
                var index = _StreamMatcher.GetOffererStreamIndexFor(i);
                sorted[index] = descriptions[i];
            }
            foreach (var desc in sorted)
            {
                msg.AddMediaDescription(desc);
            }
        }

        private void ResetStreamMatcher()
        {
            // Called after each add or remove, so the matcher's size always follows Streams.Count.
            if (_StreamMatcher != null)
            {
                _StreamMatcher.Reset(Streams.Count);
            }
            else
            {
                _StreamMatcher = new SessionDescriptionStreamMatcher<TStream>(Streams.Count);
            }
        }

        public Error ProcessDescription(SessionDescription description, bool isLocalDescription)
        {
            var err = ValidateBaseDescription(description, isLocalDescription);
            if (err != null)
            {
                return err;
            }

            var mLines = description.SdpMessage.MediaDescriptions;
            // Only offers rebuild the offerer indexes; an answer reuses the matching recorded
            // while the previous offer was processed.
            if (description.IsOffer)
            {
                err = PopulateStreamTypeIndexes(mLines, _StreamIndex, _StreamMatcher);
                if (err != null)
                {
                    return err;
                }
            }

            // Passing true makes each stream also run its own ProcessSdpMediaDescription after the
            // handler; if one type fails, the types before it stay processed.
            err = MatchAndProcessDescriptionPerType(_AudioStreamIndex, description, isLocalDescription, _StreamMatcher, ProcessSdpMediaDescriptionForStream, true);
            if (err != null)
            {
                return err;
            }

            err = MatchAndProcessDescriptionPerType(_VideoStreamIndex, description, isLocalDescription, _StreamMatcher, ProcessSdpMediaDescriptionForStream, true);
            if (err != null)
            {
                return err;
            }

            err = MatchAndProcessDescriptionPerType(_DataStreamIndex, description, isLocalDescription, _StreamMatcher, ProcessSdpMediaDescriptionForStream, true);
            if (err != null)
            {
                return err;
            }

            return null;
        }

        internal Error MatchAndProcessDescriptionPerType(List<TStream> streams, SessionDescription description, bool isLocalDescription, SessionDescriptionStreamMatcher<TStream> streamMatcher, Function5<TStream, Sdp.MediaDescription, int, bool, bool, Error> processSdpMediaDescriptionForStreamHandler, bool processSdpMediaDescriptionInternal)
        {
            // A missing handler is a programming error, so it throws instead of returning an
            // Error.
            if (processSdpMediaDescriptionForStreamHandler == null)
            {
                throw new Exception("ProcessSdpMediaDescriptionForStreamHandler is not set.");
            }

            var localIndex = 0;
            var msg = description.SdpMessage;
            var mLines = msg.MediaDescriptions;
            foreach (var stream in streams)
            {
                var type = stream.Type;
                var mLineMediaIndex = streamMatcher.GetOffererStreamMediaIndexForStream(type, localIndex);
                // -1 means the offer has no m-line for this stream's position within the type.
                if (mLineMediaIndex == -1)
                {
                    return new Error(ErrorCode.RemoteDescriptionError, new Exception(string.Format("SDP offer did not contain stream of type {0} or stream of this type is not supported.", type.ToString())));
                }
                var streamIndex = streamMatcher.GetInternalStreamMediaIndexForStream(type, localIndex);
                streamMatcher.SetMatchingIndexes(streamIndex, mLineMediaIndex);

                var mLine = mLines[mLineMediaIndex];
                // The first error is returned at once, so later streams in the list are not
                // processed.
                var err = processSdpMediaDescriptionForStreamHandler(stream, mLine, mLineMediaIndex, isLocalDescription, description.Renegotiation);
                if (err != null)
                {
                    return err;
                }
                if (processSdpMediaDescriptionInternal)
                {
                    err = stream.ProcessSdpMediaDescription(msg, mLine, mLineMediaIndex, isLocalDescription, description.IsOffer, description.Renegotiation);
                    if (err != null)
                    {
                        return err;
                    }
                }

                localIndex++;
            }

            return null;
        }

        internal static void UpdateTrickleIcePolicy(Sdp.Message message, TrickleIcePolicy policy)
        {
            // Full and half trickle both advertise trickle ICE support; any other policy clears
            // the flag.
            if (policy == TrickleIcePolicy.FullTrickle || policy == TrickleIcePolicy.HalfTrickle)
            {
                message.SupportsTrickleIce = true;
            }
            else
            {
                message.SupportsTrickleIce = false;
            }
        }

        /// <summary>
        /// Checks in order that an SDP message exists, that there are local streams and media
        /// descriptions, and that the two counts are equal, returning the first failure. Only total
        /// counts are compared; a mismatch between the types shows up later, when matching returns
        /// -1.
        /// </summary>
        private Error ValidateBaseDescription(SessionDescription description, bool isLocalDescription)
        {
            var msg = description.SdpMessage;
            if (msg == null)
            {
                return new Error(ErrorCode.LocalDescriptionError, new Exception(string.Format("{0} session description is empty.", isLocalDescription ? "Local" : "Remote")));
            }

            var localStreams = Streams;
            if (localStreams == null || localStreams.Count == 0)
            {
                return new Error(ErrorCode.ConnectionInvalidArchitecture, new Exception("At least one local stream is required for the connection to conduct signalling exchange."));
            }

            var mLines = msg.MediaDescriptions;
            if (mLines == null || mLines.Length == 0)
            {
                return new Error(ErrorCode.ConnectionInvalidArchitecture, new Exception("At least one media description is required for the connection to conduct signalling exchange."));
            }

            var localTypeCount = localStreams.Count;
            var remoteTypeCount = mLines.Length;
            if (localTypeCount != remoteTypeCount)
            {
                return new Error(ErrorCode.ConnectionInvalidArchitecture, new Exception(string.Format("There is a mismatch between the number of local streams ({0}) and the number of media descriptions ({1}).", localTypeCount.ToString(), remoteTypeCount.ToString())));
            }

            return null;
        }

        public void UpdateLocalDescription(SessionDescription localDescription)
        {
            var username = localDescription.SdpMessage.Origin.Username;
            // Example: an origin username of "-" becomes "IceLink-" plus the build version, while
            // "user" becomes "user_IceLink-" plus the version.
            username = (username.Trim() == "-") ? "IceLink-" + Build.Version :  username + "_IceLink-" + Build.Version;
            localDescription.SdpMessage.Origin.Username = username;

            // The i-th audio stream is paired with the i-th audio description of the local SDP by
            // position, so the description needs at least as many audio sections as there are
            // audio streams.
            var audioStreams = AudioStreams;
            if (audioStreams != null)
            {
                for (var i = 0; i < audioStreams.Length; i++)
                {
                    // The cast goes through object because TStream is not statically known to be
                    // TAudioStream.
                    var stream = (TAudioStream)(object)audioStreams[i];
                    if (stream.OpusDisabled)
                    {
                        localDescription.SdpMessage.AudioDescriptions[i].PurgeFormat(AudioFormat.OpusName);
                    }
                    if (stream.G722Disabled)
                    {
                        localDescription.SdpMessage.AudioDescriptions[i].PurgeFormat(AudioFormat.G722Name);
                    }
                    if (stream.PcmuDisabled)
                    {
                        localDescription.SdpMessage.AudioDescriptions[i].PurgeFormat(AudioFormat.PcmuName);
                    }
                    if (stream.PcmaDisabled)
                    {
                        localDescription.SdpMessage.AudioDescriptions[i].PurgeFormat(AudioFormat.PcmaName);
                    }
                    // Disabled codecs are purged first, so only the remaining formats are
                    // reordered by the preferred list.
                    var preferredCodecs = stream.PreferredCodecs;
                    if (preferredCodecs != null)
                    {
                        localDescription.SdpMessage.AudioDescriptions[i].OrderFormats(preferredCodecs);
                    }
                }
            }

            var videoStreams = VideoStreams;
            if (videoStreams != null)
            {
                for (var i = 0; i < videoStreams.Length; i++)
                {
                    // The video streams are paired with the VideoDescriptions by position in the
                    // same way, with disabled codecs purged before the preferred order is applied.
                    var stream = (TVideoStream)(object)videoStreams[i];
                    if (stream.Vp8Disabled)
                    {
                        localDescription.SdpMessage.VideoDescriptions[i].PurgeFormat(VideoFormat.Vp8Name);
                    }
                    if (stream.Vp9Disabled)
                    {
                        localDescription.SdpMessage.VideoDescriptions[i].PurgeFormat(VideoFormat.Vp9Name);
                    }
                    if (stream.H264Disabled)
                    {
                        localDescription.SdpMessage.VideoDescriptions[i].PurgeFormat(VideoFormat.H264Name);
                    }
                    var preferredCodecs = stream.PreferredCodecs;
                    if (preferredCodecs != null)
                    {
                        localDescription.SdpMessage.VideoDescriptions[i].OrderFormats(preferredCodecs);
                    }
                }
            }
        }
        #endregion
    }
}
