/*
 * Holds the RTP state negotiated for a stream: the local and remote synchronization sources, each
 * with a parallel stream id and repaired stream id, the local contributing sources, and the map
 * from payload type to media format. Each of the three source groups has its own lock; adding or
 * removing builds a new array and swaps it in, while updates write ids into the existing arrays in
 * place. Slot i of a synchronization source array is kept paired with slot i of its two id arrays,
 * with null ids stored as null entries to hold that alignment. Negotiated formats live both in a
 * payload-type dictionary and in a format collection, which SetNegotiatedFormat keeps in step.
 */
using System;

namespace VALMEBEX.IceLink.Rtp
{
    internal class Parameters<TFormat, TFormatCollection> : IParameters, IFormatParameters<TFormat>
        where TFormat : MediaFormat<TFormat>
        where TFormatCollection : MediaFormatCollection<TFormat, TFormatCollection>
    {
        /// <summary>
        /// There is one lock per source group, so remote, local and contributing changes do not
        /// block one another; the Has* checks run inside the matching lock when called from Add,
        /// Update and Remove.
        /// </summary>
        private object _RemoteSynchronizationSourcesLock = new object();
        private object _LocalSynchronizationSourcesLock = new object();
        private object _LocalContributingSourcesLock = new object();
        /// <summary>
        /// _PayloadTypeRegistry maps a payload type to its format and _NegotiatedFormats holds the
        /// same formats as a collection; SetNegotiatedFormat changes both together.
        /// </summary>
        private ManagedConcurrentDictionary<int, TFormat> _PayloadTypeRegistry;
        private TFormatCollection _NegotiatedFormats;

        public string CanonicalName { get; set; }

        /// <summary>
        /// Each Add or Remove replaces these arrays with new ones, so a reference taken earlier
        /// keeps its old content; the Update methods, however, overwrite slots of the current id
        /// arrays.
        /// </summary>
        public long[] RemoteSynchronizationSources { get; private set; }

        public string[] RemoteRtpStreamIds { get; private set; }

        public string[] RemoteRepairedRtpStreamIds { get; private set; }

        public long[] LocalSynchronizationSources { get; private set; }

        public string[] LocalRtpStreamIds { get; private set; }

        public string[] LocalRepairedRtpStreamIds { get; private set; }
        
        public long[] LocalContributingSources { get; private set; }

        public TFormat[] NegotiatedFormats
        {
            get { return _NegotiatedFormats.Values; }
        }

        public TFormat RedFormat { get; set; }

        public TFormat UlpFecFormat { get; set; }

        /// <summary>
        /// Requires an empty collection so that _NegotiatedFormats starts out matching the empty
        /// _PayloadTypeRegistry; a non-empty one throws. Every source array starts empty rather
        /// than null.
        /// </summary>
        public Parameters(TFormatCollection emptyFormatCollection)
        {
            if (emptyFormatCollection.Count != 0)
            {
                throw new Exception("Format collection must be empty.");
            }

            RemoteSynchronizationSources = new long[] { };
            RemoteRtpStreamIds = new string[] { };
            RemoteRepairedRtpStreamIds = new string[] { };
            LocalSynchronizationSources = new long[] { };
            LocalRtpStreamIds = new string[] { };
            LocalRepairedRtpStreamIds = new string[] { };
            LocalContributingSources = new long[] { };
            _PayloadTypeRegistry = new ManagedConcurrentDictionary<int, TFormat>();
            _NegotiatedFormats = emptyFormatCollection;
        }
        
        /// <summary>
        /// A negative value is never reported as present, so AddRemoteSynchronizationSource never
        /// treats it as a duplicate.
        /// </summary>
        public bool HasRemoteSynchronizationSource(long remoteSynchronizationSource)
        {
            if (remoteSynchronizationSource < 0)
            {
                return false;
            }
            foreach (var current in RemoteSynchronizationSources)
            {
                if (current == remoteSynchronizationSource)
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// A null id is never found, so Add and Update let any number of entries carry null ids.
        /// Strings are compared with ==, which is ordinal and case-sensitive.
        /// </summary>
        public bool HasRemoteRtpStreamId(string remoteRtpStreamId)
        {
            if (remoteRtpStreamId == null)
            {
                return false;
            }
            foreach(var current in RemoteRtpStreamIds)
            {
                if (current == remoteRtpStreamId)
                {
                    return true;
                }
            }
            return false;
        }

        public bool HasRemoteRepairedRtpStreamId(string remoteRepairedRtpStreamId)
        {
            if (remoteRepairedRtpStreamId == null)
            {
                return false;
            }
            foreach (var current in RemoteRepairedRtpStreamIds)
            {
                if (current == remoteRepairedRtpStreamId)
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Unlike the remote check, a negative value is searched for like any other.
        /// </summary>
        public bool HasLocalSynchronizationSource(long localSynchronizationSource)
        {
            foreach (var current in LocalSynchronizationSources)
            {
                if (current == localSynchronizationSource)
                {
                    return true;
                }
            }
            return false;
        }

        public bool HasLocalRtpStreamId(string localRtpStreamId)
        {
            if (localRtpStreamId == null)
            {
                return false;
            }
            foreach (var current in LocalRtpStreamIds)
            {
                if (current == localRtpStreamId)
                {
                    return true;
                }
            }
            return false;
        }

        public bool HasLocalRepairedRtpStreamId(string localRepairedRtpStreamId)
        {
            if (localRepairedRtpStreamId == null)
            {
                return false;
            }
            foreach (var current in LocalRepairedRtpStreamIds)
            {
                if (current == localRepairedRtpStreamId)
                {
                    return true;
                }
            }
            return false;
        }

        public bool HasLocalContributingSource(long localContributingSource)
        {
            foreach (var current in LocalContributingSources)
            {
                if (current == localContributingSource)
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Routes to the local or remote list; both return false without changing anything when the
        /// source or any non-null id is already present.
        /// </summary>
        public bool AddSynchronizationSource(long synchronizationSource, string rtpStreamId, string repairedRtpStreamId, bool local)
        {
            if (local)
            {
                return AddLocalSynchronizationSource(synchronizationSource, rtpStreamId, repairedRtpStreamId);
            }
            else
            {
                return AddRemoteSynchronizationSource(synchronizationSource, rtpStreamId, repairedRtpStreamId);
            }
        }

        /// <summary>
        /// All three checks run before any array is replaced, so a rejected call leaves the lists
        /// as they were. Example: adding (1234, "a", null) to empty lists gives [1234], ["a"],
        /// [null]; a later (5678, "a", "r") returns false because "a" is taken.
        /// </summary>
        public bool AddRemoteSynchronizationSource(long remoteSynchronizationSource,
            string remoteRtpStreamId, string remoteRepairedRtpStreamId)
        {
            lock (_RemoteSynchronizationSourcesLock)
            {
                if (HasRemoteSynchronizationSource(remoteSynchronizationSource))
                {
                    return false;
                }

                if (HasRemoteRtpStreamId(remoteRtpStreamId))
                {
                    return false;
                }

                if (HasRemoteRepairedRtpStreamId(remoteRepairedRtpStreamId))
                {
                    return false;
                }
                
                this.RemoteSynchronizationSources = AddLongValue(RemoteSynchronizationSources, remoteSynchronizationSource);
                this.RemoteRtpStreamIds = AddStringValue(RemoteRtpStreamIds, remoteRtpStreamId);
                this.RemoteRepairedRtpStreamIds = AddStringValue(RemoteRepairedRtpStreamIds, remoteRepairedRtpStreamId);

                return true;
            }
        }

        public bool AddLocalSynchronizationSource(long localSynchronizationSource,
            string localRtpStreamId, string localRepairedRtpStreamId)
        {
            lock (_LocalSynchronizationSourcesLock)
            {
                if (HasLocalSynchronizationSource(localSynchronizationSource))
                {
                    return false;
                }

                if (HasLocalRtpStreamId(localRtpStreamId))
                {
                    return false;
                }

                if (HasLocalRepairedRtpStreamId(localRepairedRtpStreamId))
                {
                    return false;
                }

                LocalSynchronizationSources = AddLongValue(LocalSynchronizationSources, localSynchronizationSource);
                LocalRtpStreamIds = AddStringValue(LocalRtpStreamIds, localRtpStreamId);
                LocalRepairedRtpStreamIds = AddStringValue(LocalRepairedRtpStreamIds, localRepairedRtpStreamId);

                return true;
            }
        }

        /// <summary>
        /// Contributing sources carry no ids, so only the value itself is checked for duplicates.
        /// </summary>
        public bool AddLocalContributingSource(long localContributingSource)
        {
            lock (_LocalContributingSourcesLock)
            {
                if (HasLocalContributingSource(localContributingSource))
                {
                    return false;
                }

                this.LocalContributingSources = AddLongValue(LocalContributingSources, localContributingSource);

                return true;
            }
        }

        /// <summary>
        /// The source must exist, and each new non-null id must be unused by every entry, this one
        /// included, so setting an entry's current id again returns false. A null argument keeps
        /// that slot's existing value. The slot is found by position in
        /// RemoteSynchronizationSources and written in place.
        /// </summary>
        public bool UpdateRemoteSynchronizationSource(long remoteSynchronizationSource,
           string remoteRtpStreamId, string remoteRepairedRtpStreamId)
        {
            lock (_RemoteSynchronizationSourcesLock)
            {
                if (!HasRemoteSynchronizationSource(remoteSynchronizationSource))
                {
                    return false;
                }

                if (HasRemoteRtpStreamId(remoteRtpStreamId))
                {
                    return false;
                }

                if (HasRemoteRepairedRtpStreamId(remoteRepairedRtpStreamId))
                {
                    return false;
                }

                var index = GetLongValueIndex(RemoteSynchronizationSources, remoteSynchronizationSource);
                if (remoteRtpStreamId != null)
                {
                    RemoteRtpStreamIds[index] = remoteRtpStreamId;
                }
                if (remoteRepairedRtpStreamId != null)
                {
                    RemoteRepairedRtpStreamIds[index] = remoteRepairedRtpStreamId;
                }

                return true;
            }
        }

        /// <summary>
        /// Same rules as the remote update, except that the slot is found with Array.IndexOf and a
        /// negative source can match.
        /// </summary>
        public bool UpdateLocalSynchronizationSource(long localSynchronizationSource,
           string localRtpStreamId, string localRepairedRtpStreamId)
        {
            lock (_LocalSynchronizationSourcesLock)
            {
                if (!HasLocalSynchronizationSource(localSynchronizationSource))
                {
                    return false;
                }

                if (HasLocalRtpStreamId(localRtpStreamId))
                {
                    return false;
                }

                if (HasLocalRepairedRtpStreamId(localRepairedRtpStreamId))
                {
                    return false;
                }

                var index = Array.IndexOf(LocalSynchronizationSources, localSynchronizationSource);
                if (localRtpStreamId != null)
                {
                    LocalRtpStreamIds[index] = localRtpStreamId;
                }
                if (localRepairedRtpStreamId != null)
                {
                    LocalRepairedRtpStreamIds[index] = localRepairedRtpStreamId;
                }

                return true;
            }
        }

        /// <summary>
        /// The index at which the source was removed is reused to drop the same slot from both id
        /// arrays, keeping the three arrays aligned.
        /// </summary>
        public bool RemoveRemoteSynchronizationSource(long remoteSynchronizationSource)
        {
            lock (_RemoteSynchronizationSourcesLock)
            {
                if (!HasRemoteSynchronizationSource(remoteSynchronizationSource))
                {
                    return false;
                }

                var removedIndex = 0;
                RemoteSynchronizationSources = RemoveLongValue(RemoteSynchronizationSources, remoteSynchronizationSource, out removedIndex);
                RemoteRtpStreamIds = RemoveStringValueAt(RemoteRtpStreamIds, removedIndex);
                RemoteRepairedRtpStreamIds = RemoveStringValueAt(RemoteRepairedRtpStreamIds, removedIndex);

                return true;
            }
        }

        public bool RemoveLocalSynchronizationSource(long localSynchronizationSource)
        {
            lock (_LocalSynchronizationSourcesLock)
            {
                if (!HasLocalSynchronizationSource(localSynchronizationSource))
                {
                    return false;
                }

                var removedIndex = 0;
                LocalSynchronizationSources = RemoveLongValue(LocalSynchronizationSources, localSynchronizationSource, out removedIndex);
                LocalRtpStreamIds = RemoveStringValueAt(LocalRtpStreamIds, removedIndex);
                LocalRepairedRtpStreamIds = RemoveStringValueAt(LocalRepairedRtpStreamIds, removedIndex);

                return true;
            }
        }

        public bool RemoveLocalContributingSource(long localContributingSource)
        {
            lock (_LocalContributingSourcesLock)
            {
                if (!HasLocalContributingSource(localContributingSource))
                {
                    return false;
                }

                LocalContributingSources = RemoveLongValue(LocalContributingSources, localContributingSource);

                return true;
            }
        }
        
        /// <summary>
        /// Returns -1 when the value is not found or is negative.
        /// </summary>
        private static int GetLongValueIndex(long[] array, long value)
        {
            if (value < 0)
            {
                return -1;
            }
            for (int i = 0; i < array.Length; i++)
            {
                if (array[i] == value)
                {
                    return i;
                }
            }
            return -1;
        }

        /// <summary>
        /// Copies into a new array one element longer and puts the value last, so insertion order
        /// is kept and the input array is not modified.
        /// </summary>
        private static long[] AddLongValue(long[] array, long value)
        {
            var tmp = new long[array.Length + 1];
            var readIndex = 0;
            var writeIndex = 0;
            while (readIndex < array.Length)
            {
                tmp[writeIndex++] = array[readIndex++];
            }
            tmp[writeIndex] = value;
            return tmp;
        }

        private static long[] RemoveLongValue(long[] array, long value)
        {
            var removedIndex = 0;
            return RemoveLongValue(array, value, out removedIndex);
        }

        /// <summary>
        /// Array.IndexOf gives the first match or -1; with -1, RemoveLongValueAt hands back the
        /// same array instance.
        /// </summary>
        private static long[] RemoveLongValue(long[] array, long value, out int valueIndex)
        {
            valueIndex = Array.IndexOf(array, value);
            return RemoveLongValueAt(array, valueIndex);
        }

        /// <summary>
        /// Example: [5, 7, 9] with index 1 gives [5, 9]; the slot at valueIndex is skipped and the
        /// rest keep their order.
        /// </summary>
        private static long[] RemoveLongValueAt(long[] array, int valueIndex)
        {
            if (valueIndex < 0)
            {
                return array;
            }

            var tmp = new long[array.Length - 1];
            var readIndex = 0;
            var writeIndex = 0;
            while (readIndex < array.Length)
            {
                if (readIndex == valueIndex)
                {
                    readIndex++;
                    continue;
                }
                tmp[writeIndex++] = array[readIndex++];
            }

            return tmp;
        }

        /// <summary>
        /// A null value is never found, so removing null by value returns the array unchanged.
        /// </summary>
        private static int GetStringValueIndex(string[] array, string value)
        {
            if (value == null)
            {
                return -1;
            }
            for (int i = 0; i < array.Length; i++)
            {
                if (array[i] == value)
                {
                    return i;
                }
            }
            return -1;
        }

        /// <summary>
        /// Appends the value, null included, in a new array one element longer.
        /// </summary>
        private static string[] AddStringValue(string[] array, string value)
        {
            var tmp = new string[array.Length + 1];
            var readIndex = 0;
            var writeIndex = 0;
            while (readIndex < array.Length)
            {
                tmp[writeIndex++] = array[readIndex++];
            }
            tmp[writeIndex] = value;
            return tmp;
        }

        private static string[] RemoveStringValue(string[] array, string value)
        {
            var removedIndex = 0;
            return RemoveStringValue(array, value, out removedIndex);
        }

        private static string[] RemoveStringValue(string[] array, string value, out int valueIndex)
        {
            valueIndex = GetStringValueIndex(array, value);
            return RemoveStringValueAt(array, valueIndex);
        }

        /// <summary>
        /// Same skip-one copy as RemoveLongValueAt; a negative index returns the input array
        /// itself.
        /// </summary>
        private static string[] RemoveStringValueAt(string[] array, int valueIndex)
        {
            if (valueIndex < 0)
            {
                return array;
            }

            var tmp = new string[array.Length - 1];
            var readIndex = 0;
            var writeIndex = 0;
            while (readIndex < array.Length)
            {
                if (readIndex == valueIndex)
                {
                    readIndex++;
                    continue;
                }
                tmp[writeIndex++] = array[readIndex++];
            }

            return tmp;
        }

        public bool HasNegotiatedPayloadType(int payloadType)
        {
            return _PayloadTypeRegistry.ContainsKey(payloadType);
        }

        /// <summary>
        /// A null format removes that payload type. A non-null one is recorded and stamped with the
        /// payload type only when AddOrUpdate hands back this same instance; a format that was
        /// displaced is removed from the negotiated collection.
        /// </summary>
        public void SetNegotiatedFormat(int payloadType, TFormat format)
        {
            // In the null branch this receives the removed format; otherwise it holds whatever was
            // under this payload type before AddOrUpdate, so that format can be taken out of the
            // collection.
            TFormat dummy;

            if (format == null)
            {
                if (_PayloadTypeRegistry.TryRemove(payloadType, out dummy))
                {
                    _NegotiatedFormats.Remove(dummy);
                }
            }
            else
            {
                _PayloadTypeRegistry.TryGetValue(payloadType, out dummy);
                if (_PayloadTypeRegistry.AddOrUpdate(payloadType, format) == format)
                {
                    if (dummy != null)
                    {
                        _NegotiatedFormats.Remove(dummy);
                    }
                    // Stamping the payload type on the format lets GetNegotiatedPayloadType read
                    // it back from the collection.
                    format.RegisteredPayloadType = payloadType;
                    _NegotiatedFormats.Add(format);
                }
            }
        }

        public TFormat GetNegotiatedFormat(int payloadType)
        {
            TFormat format = null;
            _PayloadTypeRegistry.TryGetValue(payloadType, out format);
            return format;
        }

        /// <summary>
        /// Returns the payload type of the first negotiated format, in collection order, that
        /// IsCompatible accepts, so the argument need not be the registered instance itself; null
        /// or no match gives -1.
        /// </summary>
        public int GetNegotiatedPayloadType(TFormat format)
        {
            if (format == null)
            {
                return -1;
            }

            foreach (var dynamicPayloadType in _NegotiatedFormats.Values)
            {
                if (format.IsCompatible(dynamicPayloadType))
                {
                    return dynamicPayloadType.RegisteredPayloadType;
                }
            }

            return -1;
        }
    }
}
