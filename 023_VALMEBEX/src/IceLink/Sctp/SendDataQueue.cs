using System.Threading;
using System.Collections.Generic;

namespace VALMEBEX.IceLink.Sctp
{
    /// <summary>
    /// Represents a queue for outbound (send) Data Chunks.
    /// </summary>
    internal class SendDataQueue : DataQueue
    {
        #region Fields

        /// <summary>
        /// Shared logger for every send queue; verbose messages are built only when verbose logging
        /// is enabled.
        /// </summary>
        private static ILog _log = Log.GetLogger (typeof (SendDataQueue));
        /// <summary>
        /// Starts at -1 so the first Add always replaces it through DataChunk.MaxTsns; after that
        /// it only grows in TSN order.
        /// </summary>
        private long _GreatestTsnAdded = -1;
        /// <summary>
        /// Volatile so a reader sees a set flag, but it is set and cleared under _Lock; Cwnd
        /// recomputes only while it is true, and it starts true so the first read computes.
        /// </summary>
        private volatile bool _Dirty = true;
        /// <summary>
        /// Cached result of CalculateCWND; -1 means not yet computed and is never returned because
        /// _Dirty starts true.
        /// </summary>
        private long _Cwnd = -1;
        /// <summary>
        /// Most recent SACK seen. Null means no SACK has arrived yet, and several members fall back
        /// to "nothing acknowledged" (-1) in that case.
        /// </summary>
        private SackChunk _OldSackChunk = null;

        #endregion

        #region Properties
        /// <summary>
        /// Gets a value indicating whether or not non-sent <see cref="DataChunk"/> are in queue.
        /// </summary>
        /// <value>
        /// <c>true</c> if non-sent data are in queue; otherwise, <c>false</c>.
        /// </value>
        public bool NonsentDataAvailable
        {
            get
            {
                bool available = false;
                lock (_Lock)
                {
                    // Before any SACK, every queued chunk counts, so any queued chunk at all means
                    // data is available.
                    if (_OldSackChunk == null)
                    {
                        available = _TsnDataLinkedList.Count != 0;
                    }
                    else
                    {
                        long cum = _OldSackChunk.CumulativeTsnAck;
                        // Gap blocks are taken as ascending, so the end of the last block is the
                        // highest TSN the peer has reported; only later chunks are scanned.
                        if (_OldSackChunk.GapAckBlocks.Length != 0)
                        {
                            cum = _OldSackChunk.GapAckBlocks[_OldSackChunk.GapAckBlocks.Length - 1].AbsoluteGapAckBlockEnd;
                        }
                        DataChunk chunk = GetNextChunk(cum);
                        while (chunk != null && !available)
                        {
                            // A transmission time of zero or less means the chunk was never marked
                            // transmitted.
                            if (chunk.TransmissionTime <= 0)
                            {
                                available = true;
                            }
                            else
                            {
                                chunk = GetNextChunk(chunk.Tsn);
                            }
                        }
                    }
                }
                return available;
            }
        }

        /// <summary>
        /// Gets a value indicating whether all sent <see cref="DataChunk"/> are acknowledged.
        /// </summary>
        /// <value>
        /// <c>true</c> if all sent data are acknowledged; otherwise, <c>false</c>.
        /// </value>
        public bool AllSentAcked
        {
            get
            {
                return Cwnd == 0;
            }
        }

        /// <summary>
        /// Counts chunks that were sent but are not covered by the last SACK and caches the count
        /// in _Cwnd. The count is in chunks, not bytes. Callers must hold _Lock or call through
        /// Cwnd, which takes it.
        /// </summary>
        private void CalculateCWND()
        {
            long cwnd = 0;
            DataChunk chunk = null;
            lock (_Lock)
            {
                // If we do not have any "old" selective acknowledgement information yet
                if (_OldSackChunk == null)
                {
                    // Obtain the first node of the TSN queue
                    LinkedListNode<DataChunk> node = _TsnDataLinkedList.First;
                    // Starting with the first item in the queue, count the DataChunks that have been marked as sent
                    while (node != null)
                    {
                        // Before any SACK, counting stops at the first unsent chunk, so sent
                        // chunks queued after an unsent one are not counted.
                        if (node.Value.TransmissionTime > 0)
                        {
                            cwnd++;
                            node = node.Next;
                        }
                        else
                        {
                            node = null;
                        }
                    }
                }
                else
                {
                    // Otherwise we have "old" selective acknowledgement information
                    // Add all unacknowledged TSNs before the selected range
                    long cum = _OldSackChunk.CumulativeTsnAck;

                    // Use the old acknowledlegement to determine the missing blocks since they are relative to the old
                    foreach (GapAckBlock gapBlock in _OldSackChunk.GapAckBlocks)
                    {
                        // Add all sequential DataChunks (have them marked as "sent")
                        // TSNs that are "after" the last cumulative TSN received EXCEPT if they are in the selection of "gap ranges"
                        // Both endpoints of a Gap Ack Block are inclusive.
                        for (long i = gapBlock.AbsoluteGapAckBlockStart, j = DataChunk.IncrementTSN(cum);
                             DataChunk.CompareTsns(j, i) == 2; j = DataChunk.IncrementTSN(j))
                        {
                            // Walks each hole between the running cumulative point and the next
                            // gap start. Example: cum 10 and a gap starting at 14 visit TSNs 11,
                            // 12 and 13; only chunks that are present and sent are counted.
                            chunk = GetChunk(j);
                            if (chunk != null && chunk.TransmissionTime > 0)
                            {
                                cwnd++;
                            }
                        }

                        // Set the cumulative to the end of the latest gap ack block
                        cum = gapBlock.AbsoluteGapAckBlockEnd;
                    }

                    // Add all DataChunks after the last gap ack block/cumulative TSN from the SACK
                    // Since we figured in all of the gap ack blocks above, we add the extra unacknowledged DataChunks here.
                    // All data after the last gap ack block has "not been reported" rather than "been counted as lost" (via a lost report).
                    chunk = GetChunk(DataChunk.IncrementTSN(cum));
                    // Past the last reported TSN the chain stops at the first missing or unsent
                    // chunk.
                    while (chunk != null && chunk.TransmissionTime > 0)
                    {
                        cwnd++;
                        chunk = GetNextChunk(chunk.Tsn);
                    }
                }
                // Stored together with clearing _Dirty under the same lock, so a reader never gets
                // a stale count flagged as fresh.
                _Cwnd = cwnd;
                _Dirty = false;
            }
        }

        /// <summary>
        /// The amount of data which is still unacknowledged (not received by peer)
        /// </summary>
        /// <value>
        /// The current cumulative transmission window; the amount of unacknowledged data
        /// </value>
        public long Cwnd
        {
            get
            {
                lock (_Lock)
                {
                    // Recalculation is lazy; Add, Remove, MarkChunkTransmitted and
                    // ProcessSackChunk only set _Dirty, and the next read pays the cost.
                    if (_Dirty)
                    {
                        CalculateCWND();
                    }
                    return _Cwnd;
                }
            }
        }

        /// <summary>
        /// All TSN data up to and including this TSN has been acknowledged.
        /// </summary>
        /// <value>
        /// The TSN that has been acknowledged up to and including or -1 if no TSNs have been acknowledged by
        /// the receiver
        /// </value>
        public long AllAckedUpTo
        {
            get
            {
                // Read without _Lock, so this reflects whichever SACK reference was last stored.
                if (_OldSackChunk != null)
                {
                    return _OldSackChunk.CumulativeTsnAck;
                }
                else
                {
                    return -1;
                }
            }
        }

        /// <summary>
        /// Everything prior to this TSN has been acknowledged (if it has not been selectively reported)
        /// </summary>
        /// <value>
        /// The TSN prior to which everything has been acknowledged (unless it has been selectively reported)
        /// </value>
        public long NotAckedPast
        {
            get
            {
                if (_OldSackChunk != null)
                {
                    // With gap blocks this returns the end of the last block, so TSNs inside
                    // earlier holes may still be unacknowledged even though they are below this
                    // value.
                    int numGaps = _OldSackChunk.NumberOfGapAckBlocks;
                    if (numGaps == 0)
                    {
                        return _OldSackChunk.CumulativeTsnAck;
                    }
                    else
                    {
                        return _OldSackChunk.GapAckBlocks[numGaps - 1].AbsoluteGapAckBlockEnd;
                    }
                }
                else
                {
                    return -1;
                }
            }
        }

        /// <summary>
        /// Gets the <see cref="DataChunk"/> in this instance that is next yet unacknowledged (in terms of being received by the receiver).
        /// </summary>
        /// <returns>
        /// The first <see cref="DataChunk"/> that is next yet unacknowledged (in terms of being received by the receiver).
        /// </returns>
        public DataChunk GetFirstUnAcked()
        {
            // When no SACK has arrived this asks for the chunk after -1.
            return GetNextChunk(AllAckedUpTo);
        }
        #endregion

        #region Constructors
        /// <summary>
        /// Initializes a new instance of the <see cref="SendDataQueue"/> class.
        /// </summary>
        /// <param name='lockObject'>
        /// Lock object shared by sibling queues to be used when protecting queue methods and properties.
        /// </param>
        public SendDataQueue (object lockObject)
        {
            // The lock comes from the caller so sibling queues can share it; every public member
            // here locks on it.
            _Lock = lockObject;
        }
        #endregion

        #region Methods
        /// <summary>
        /// Removes all DataChunks from the SCTP Send Data Queue
        /// </summary>
        /// <returns>
        /// void
        /// </returns>
        public override void RemoveAll ()
        {
            lock (_Lock)
            {
                base.RemoveAll ();
            }
        }

        /// <summary>
        /// Purges the specified tsn.
        /// </summary>
        /// <param name='tsn'>
        /// The TSN to be purged
        /// </param>
        public override void Purge (long tsn)
        {
            lock (_Lock)
            {
                if (_log.IsVerboseEnabled)
                {
                    _log.Verbose (string.Format ("SCTP SendDataQueue: purging data chunks with TSN prior to and including {0}", tsn.ToString ()));
                }
                base.Purge (tsn);
            }
        }

        /// <summary>
        /// Adds the specified chunk.
        /// </summary>
        /// <param name='dataChunk'>
        /// The DataChunk to be added to the queue
        /// </param>
        public override void Add (DataChunk dataChunk)
        {
            lock (_Lock)
            {
                // Any change to membership makes the cached Cwnd stale.
                _Dirty = true;
                if (_log.IsVerboseEnabled)
                {
                    _log.Verbose (string.Format ("SCTP SendDataQueue: adding data chunk with TSN {0}.", dataChunk.Tsn.ToString ()));
                }

                // Compared with TSN ordering rather than plain numbers, so a wrapped TSN still
                // counts as the greatest.
                _GreatestTsnAdded = DataChunk.MaxTsns (_GreatestTsnAdded, dataChunk.Tsn);

                base.Add (dataChunk);
            }
        }

        /// <summary>
        /// Removes the specified queued <see cref="DataChunk"/> based on the TSN supplied.
        /// </summary>
        /// <returns>
        /// <c>true</c> if the item was removed from the queue, <c>false</c> otherwise.
        /// </returns>
        /// <param name="tsn">
        /// The Transmission Sequence Number of the <see cref="DataChunk"/> to be removed from the queue.
        /// </param>
        public override bool Remove (long tsn)
        {
            bool removed = false;
            lock (_Lock)
            {
                _Dirty = true;
                if (_log.IsVerboseEnabled)
                {
                    _log.Verbose (string.Format ("SCTP SendDataQueue: removing data chunk with TSN {0}.", tsn.ToString ()));
                }
                removed = base.Remove (tsn);
            }
            return removed;
        }

        /// <summary>
        /// Sets the outgoing <see cref="DataChunk"/>'s transmission time which is used to determine whether the
        /// DataChunk has been sent or not.
        /// </summary>
        /// <param name="chunk">
        /// DataChunk whose transmission time is to be set
        /// </param>
        public void MarkChunkTransmitted (DataChunk chunk)
        {
            lock (_Lock)
            {
                _Dirty = true;
                // A nonzero transmission time is what NonsentDataAvailable and CalculateCWND treat
                // as "sent", so this must run after a chunk goes out.
                chunk.TransmissionTime = Scheduler.GetCurrentTime ();
            }
        }

        /// <summary>
        /// Processes a received received selective acknowledgment (SACK).
        /// </summary>
        /// <returns>
        /// An array of fully acknowledged messages that were outbound and sent by this local instance.
        /// </returns>
        public DataChunk[] ProcessSackChunk (SackChunk sack)
        {
            // Variables that will store the acknowledgement data in the new SACK
            long cumTsnAck = sack.CumulativeTsnAck;
            // Gap block bounds are used as absolute TSNs, inclusive at both ends.
            GapAckBlock[] gapAcks = sack.GapAckBlocks;
            int numGapAcks = sack.NumberOfGapAckBlocks;
            // Holds the ending chunk of each whole message that became fully acknowledged by this
            // SACK.
            List<DataChunk> fullyAckedMsgs = new List<DataChunk> ();

            // Logging happens outside _Lock, so the old SACK shown may already be replaced by a
            // concurrent call.
            if (_log.IsVerboseEnabled)
            {
                if (_OldSackChunk != null)
                {
                    _log.Verbose (string.Format ("SCTP SendDataQueue: current SACK state {0}", _OldSackChunk.ToString ()));
                }
                else
                {
                    _log.Verbose ("SCTP SendDataQueue: current SACK state: nothing has been acknowledged yet.");
                }
                _log.Verbose (string.Format ("SCTP SendDataQueue: received {0}.", sack.ToString ()));
            }

            // Start Critical Section
            lock (_Lock)
            {
                // "Old" SACK chunk is null; no previous data, must process all data since the beginning
                if (_OldSackChunk == null)
                {
                    // Set the dirty flag to cause a complete re-calculation
                    // PLEASE NOTE: Do NOT use: _Dirty = (!(c == 0 && List(TSN).Count == 0)); to set the dirty flag because
                    // it cannot tell the difference between when we have a cumulative ack of 0 sometimes and also when
                    // we have an empty send queue.  This left us susceptible to not recalculating when only the cumulative
                    // ack is zero such as when we open a data channel which sends a DCEP puback.
                    _Dirty = true;

                    // Note: If not all data has been acknowledged then we have our edge ready
                    // Check whether the earliest TSN in the queue is less than or equal to our first ack but only if the queue has something in it
                    if (DataChunk.CompareTsns (EarliestTSN, cumTsnAck) != 1)
                    {
                        // Acknowledges and collects every complete message from the queue head up
                        // to the cumulative ack, ordered or not.
                        fullyAckedMsgs.AddRange (ProcessFullyAckedMessages (EarliestTSN, cumTsnAck, false));
                    }

                    // Setup for our gap acknowledgements by getting the next unacked TSN in queue
                    DataChunk current = GetNextChunk (cumTsnAck);
                    // Walks queued chunks after the cumulative ack and the new gap blocks side by
                    // side; both advance in TSN order.
                    int gapAckPosition = 0;

                    // Go through the gaps and ack the TSNs in the Send DataQueue if they are not in the gap ack
                    while (current != null && gapAckPosition < numGapAcks)
                    {
                        // Check to see if the next queued DataChunk is before the gap which would mean:
                        // 1. It was not in between the "prior" basis and "after" bases (meaning end of SACK data)
                        // 2. It is not in the gap ack range
                        // 3. It is in between the cumulative TSN and the beginning of the first ack gap.
                        // This means we can skip it because these chunks are lost now.
                        if (DataChunk.CompareTsns (gapAcks[gapAckPosition].AbsoluteGapAckBlockStart, current.Tsn) == 1)
                        {
                            // The chunk sits in the hole before this gap, so it is left as it is.
                            current = GetNextChunk (current.Tsn);
                        }
                        else if (DataChunk.CompareTsns (gapAcks[gapAckPosition].AbsoluteGapAckBlockStart, current.Tsn) != 1 &&
                                 DataChunk.CompareTsns (gapAcks[gapAckPosition].AbsoluteGapAckBlockEnd, current.Tsn) != 2)
                        {
                            // The chunk lies inside the gap, whose ends are inclusive.
                            current.Acked = true;
                            current = GetNextChunk (current.Tsn);
                        }
                        else
                        {
                            // Once we get past the gap then process any fully acknowledge messages
                            // there were in the range or up to the ones just acknowledged.
                            // NOTE: We do NOT up the current above in this block because we want to set the end of the next processing
                            // to at least the current gap ending and then we will start processing the gap at the top of the loop
                            // with the adjustment.
                            fullyAckedMsgs.AddRange (ProcessFullyAckedMessages (gapAcks[gapAckPosition].AbsoluteGapAckBlockStart, gapAcks[gapAckPosition].AbsoluteGapAckBlockEnd, true));
                            // Moving to the next gap without advancing current lets the same chunk
                            // be tested against the next gap.
                            gapAckPosition++;
                        }
                    }
                }
                else
                {
                    // Set the dirty flag to cause a complete re-calculation
                    // PLEASE NOTE: Do NOT use: _Dirty = (!(oldCumTsnAck == 0 && _TsnDataLinkedList.Count == 0)); to set the dirty flag because
                    // it cannot tell the difference between when we have a cumulative ack of 0 sometimes and also when
                    // we have an empty send queue.  This left us susceptible to not recalculating when only the cumulative
                    // ack is zero such as when we open a data channel which sends a DCEP puback.
                    _Dirty = true;

                    // "Old" selective acknowledgment exists, process only new data with rollover support
                    // PLEASE NOTE: THIS IS WHERE IT BECOMES IMPORTANT THAT WE NEVER PUT DATA INTO THE QUEUE THAT HAS BEEN RELIABLY ACKED BEFORE DATA CHUNK BUNDLING IS PUT IN !!!

                    // This is used to save the "old" SACK that was there to see what has changed
                    long oldCumTsnAck = _OldSackChunk.CumulativeTsnAck;
                    GapAckBlock[] oldGapAcks = _OldSackChunk.GapAckBlocks;
                    int oldNumGapAcks = _OldSackChunk.NumberOfGapAckBlocks;

                    // This section is used to calculate where we are to set our starting acknowledgement point
                    // PLEASE NOTE: IT IS IMPORTANT FOR BUNDLING THAT WE SHOULD NOT EVER PUT DATA INTO THE QUEUE THAT HAS BEEN RELIABLY ACKEDGED ALREADY !
                    long newAckedUpTo = cumTsnAck;
                    int newGapAckPosition = 0;
                    // The cumulative ack moved forward, so only the newly covered range from
                    // oldCum+1 up to the new cum is checked for complete messages.
                    if (DataChunk.CompareTsns (oldCumTsnAck, cumTsnAck) == 2)
                    {
                        fullyAckedMsgs.AddRange (ProcessFullyAckedMessages (DataChunk.IncrementTSN (oldCumTsnAck), cumTsnAck, false));

                        // We need to skip any gap acks we have already processed!
                        bool foundGap = false;
                        for (int i = 0; i < oldNumGapAcks && !foundGap; i++)
                        {
                            // Old gaps that end at or below the new cumulative ack are already
                            // covered; the first one reaching past it is where later processing
                            // resumes. Example: with old gaps 15-18 and 25-30 and a new cum of 20,
                            // processing resumes at 25-30.
                            if (DataChunk.CompareTsns (oldGapAcks[i].AbsoluteGapAckBlockEnd, cumTsnAck) == 1)
                            {
                                foundGap = true;
                                newGapAckPosition = i;
                            }
                            else if (i + 1 >= oldNumGapAcks)
                            {
                                // Every old gap lies below the new cum, so the position points
                                // past the end of the array.
                                newGapAckPosition = i + 1;
                            }
                        }
                    }
                    else if (DataChunk.CompareTsns (oldCumTsnAck, cumTsnAck) == 1)
                    {
                        // This means we need to mark all DataChunks in between our oldCumTsnAck and the TSN in the queue as "acked"
                        long end = oldCumTsnAck;
                        if (gapAcks.Length != 0)
                        {
                            // Clears acknowledgment only up to the TSN before the first new gap,
                            // so chunks inside that gap are left alone.
                            end = DataChunk.MinTsns (DataChunk.DecrementTSN (gapAcks[0].AbsoluteGapAckBlockStart), end);
                        }

                        // The lower bound is the queue head or cum+1, whichever comes later, so
                        // chunks already purged or covered by the new cumulative ack are not walked.
                        long queueMinimum = DataChunk.MaxTsns (EarliestTSN, DataChunk.IncrementTSN (cumTsnAck));
                        if (DataChunk.CompareTsns (queueMinimum, end) != 1)
                        {
                            MarkAs (false, queueMinimum, end);
                            newAckedUpTo = end;
                        }
                        else
                        {
                            // If the queue minimum is greater than the end of the ack, we can just set the new ack to the old one
                            // because we've basically acted on this data already (has been acked already)
                            // Therefore, we are being told this old data is being acknowledged again, so we need
                            // to set our next acknowledgment to just stay in the same place. If we also used a cum does not queueMinimum - 1
                            // that would also work but this is more explicit.
                            newAckedUpTo = end;
                        }
                    }

                    // Iterate over the gaps received
                    for (int i = 0; i < numGapAcks; i++)
                    {
                        // Note: we need to mark all DataChunks between our "last acked point/old cum" and our gaps which means
                        // also marking as "acked"
                        long gapStart = gapAcks[i].AbsoluteGapAckBlockStart;
                        long gapEnd = gapAcks[i].AbsoluteGapAckBlockEnd;
                        long beforeGap = DataChunk.IncrementTSN (newAckedUpTo);

                        // But we don't go below our prior marked cumulative sack
                        long gapDecremented = DataChunk.DecrementTSN (gapStart);

                        // If the new tsn after we previously left off is greater than our old cum, that means it is after
                        // our last set of acknowledgements.
                        if (DataChunk.CompareTsns (beforeGap, oldCumTsnAck) == 2)
                        {
                            if (DataChunk.CompareTsns (gapDecremented, oldCumTsnAck) != 1)
                            {
                                // Clears acknowledgment on the hole between the last handled point
                                // and this gap, but only above the old cumulative ack.
                                MarkAs (false, beforeGap, gapDecremented);
                                newAckedUpTo = gapDecremented;
                            }
                            else
                            {
                                MarkAs (false, beforeGap, oldCumTsnAck);
                                newAckedUpTo = oldCumTsnAck;
                            }
                        }

                        bool foundMatch = false;
                        // Now try and pick up any overlaps with our gaps
                        // i.e. previous gap: 10 - 15, 18 - 23, 30 - 40
                        // i.e. current gap: 12 - 20, 35 - 40
                        // i.e. considerations:  we should be able to ignore the current 12 - 20 and 35 -40 gaps .. which should mean we are fully acked
                        // i.e. considerations:  the current gap may have been reported lost but this is OK as we now will clear it out in the current block
                        int k;
                        // Old gaps that lie before the start of the current new gap are no longer
                        // reported by the peer, so their acknowledged marks are cleared.
                        for (k = newGapAckPosition; k < oldNumGapAcks && !foundMatch; k++)
                        {
                            // This is processing any of the TSNs we may have missed that weren't in the prior cumulative TSN block or gap block to ack
                            long beforeGapItr = DataChunk.MaxTsns (oldGapAcks[k].AbsoluteGapAckBlockStart, DataChunk.IncrementTSN (newAckedUpTo));

                            // But we don't go below our prior marked cumulative sack
                            long gapDecrementedItr = DataChunk.DecrementTSN (gapStart);
                            // Acts only when the old gap overlaps the hole before the new gap,
                            // that is when gapStart-1 is at or past the first unhandled TSN.
                            if (DataChunk.CompareTsns (gapDecrementedItr, beforeGapItr) != 2)
                            {
                                beforeGap = beforeGapItr;
                                long gapDecrementedItr2 = DataChunk.MinTsns (gapDecrementedItr, oldGapAcks[k].AbsoluteGapAckBlockEnd);
                                MarkAs (false, beforeGapItr, gapDecrementedItr2);
                                newAckedUpTo = gapDecrementedItr2;
                            }

                            // If the end of this old ack is beyond our current decremented gap start, then we cannot process more old gap acks
                            if (DataChunk.CompareTsns (oldGapAcks[k].AbsoluteGapAckBlockEnd, gapDecrementedItr) != 2)
                            {
                                foundMatch = true;
                                newGapAckPosition = k;
                            }
                            else if (k + 1 >= oldNumGapAcks)
                            {
                                newGapAckPosition = k + 1;
                            }
                        }

                        // Copy so we can alter the data
                        long gapTsn = gapStart;

                        // The "last" ack gap we processed matched at some point
                        foundMatch = false;
                        // Marks the new gap as acknowledged piece by piece, skipping stretches an
                        // old gap already covered.
                        for (int j = newGapAckPosition; j < oldNumGapAcks && !foundMatch; j++)
                        {
                            // If the current tsn is still less than the beginning of the ack and the end of the older gap is still greater
                            // than the "lost" part of the gap
                            if (DataChunk.CompareTsns (gapTsn, oldGapAcks[j].AbsoluteGapAckBlockStart) == 2 &&
                                DataChunk.CompareTsns (gapEnd, oldGapAcks[j].AbsoluteGapAckBlockStart) != 2)
                            {
                                // Then we can mark just that range off, we don't need to touch the other parts
                                long gapDlprior = DataChunk.DecrementTSN (oldGapAcks[j].AbsoluteGapAckBlockStart);

                                // Only mark if we are doing something that hasn't been done before
                                if (DataChunk.CompareTsns (gapDlprior, newAckedUpTo) == 1)
                                {
                                    MarkAs (true, gapTsn, gapDlprior);
                                    newAckedUpTo = gapDlprior;
                                }
                            }

                            // Now that we have taken care of everything up to an old gap start, we can process the new gap and update
                            // our acknowledgement information.
                            if (DataChunk.CompareTsns (gapEnd, oldGapAcks[j].AbsoluteGapAckBlockEnd) == 1)
                            {
                                // Skips the part of the new gap that this old gap already
                                // acknowledged.
                                gapTsn = DataChunk.IncrementTSN (oldGapAcks[j].AbsoluteGapAckBlockEnd);
                                newAckedUpTo = oldGapAcks[j].AbsoluteGapAckBlockEnd;

                                // See if there is another one after this we will go to after processing
                                if (j + 1 < oldNumGapAcks && DataChunk.CompareTsns (gapEnd, oldGapAcks[j + 1].AbsoluteGapAckBlockEnd) == 1)
                                {
                                    newAckedUpTo = DataChunk.DecrementTSN (oldGapAcks[j + 1].AbsoluteGapAckBlockStart);
                                    MarkAs (true, gapTsn, newAckedUpTo);
                                }
                            }
                            else
                            {
                                gapTsn = DataChunk.IncrementTSN (gapEnd);
                            }

                            bool doesNotHaveFollowing = !(j + 1 < oldNumGapAcks);
                            // If the current old gap end is less than the new gap end (i.e. this old gap does not completely cover this newly acked data)
                            // (note this also means that there are more old gaps after this one that may cover our new gap)
                            // OR if there is no following gap after this one and the end of this gap is less than the newly acked data's end (i.e. we haven't acked all of this old gap yet)
                            if (DataChunk.CompareTsns (oldGapAcks[j].AbsoluteGapAckBlockEnd, gapEnd) != 2 ||
                                // OR if there are more old gaps after this one but the new one does not cover this entire gap (i.e. the next old gap)
                                (!doesNotHaveFollowing && DataChunk.CompareTsns (oldGapAcks[j + 1].AbsoluteGapAckBlockStart, gapEnd) == 1))
                            {
                                // then we need to keep searching ...
                                foundMatch = true;
                                newGapAckPosition = j + 1;
                            }
                            else if (j + 1 >= oldNumGapAcks)
                            {
                                newGapAckPosition = j + 1;
                            }
                        }

                        // Update this to reflect the data we have already processed which is the tsn after the earliest
                        // non-acked data minus one since we don't need to process it and then process the current outstanding gap.
                        MarkAs (true, gapTsn, gapEnd);
                        newAckedUpTo = gapEnd;

                        // Complete messages are collected only when they are unordered, because
                        // onlyUnordered is true for gap ranges.
                        fullyAckedMsgs.AddRange (ProcessFullyAckedMessages (gapStart, gapEnd, true));
                    }

                    // Now process anything that we haven't already done
                    for (int i = newGapAckPosition; i < oldNumGapAcks; i++)
                    {
                        long minIncremented = DataChunk.IncrementTSN (newAckedUpTo);
                        minIncremented = DataChunk.MaxTsns (minIncremented, oldGapAcks[i].AbsoluteGapAckBlockStart);

                        MarkAs (false, minIncremented, oldGapAcks[i].AbsoluteGapAckBlockEnd);

                        newAckedUpTo = DataChunk.MaxTsns (oldGapAcks[i].AbsoluteGapAckBlockEnd,
                                                          DataChunk.MaxTsns (newAckedUpTo, oldGapAcks[i].AbsoluteGapAckBlockStart));
                    }
                }
                // Saved last so the next SACK is compared against this one; the reference is kept
                // as it is.
                _OldSackChunk = sack;
            }  // End Critical Section
            return fullyAckedMsgs.ToArray ();
        }

        /// <summary>
        /// Marks a range of DataChunks with an "SACKed" acknowledgment status.
        /// </summary>
        /// <param name="acked">
        /// If set to <c>true</c> then the range of acknowledged TSNBs are being marked as "acknowledged"
        /// otherwise they are being marked as not acknowledged (i.e. in the gap range for selective acknowledgement).
        /// </param>
        /// <param name="startTsn">
        /// Starting TSN of the DataChunks to be marked
        /// </param>
        /// <param name="endTsn">
        /// Ending TSN of the DataChunks to be marked
        /// </param>
        private void MarkAs (bool acked, long startTsn, long endTsn)
        {
            // A start past the end in TSN order is an empty range and does nothing; TSNs that are
            // not queued are skipped.
            if (DataChunk.CompareTsns (startTsn, endTsn) != 1)
            {
                long q = startTsn;
                while (DataChunk.CompareTsns (q, endTsn) != 1)
                {
                    DataChunk chunk = GetChunk (q);
                    if (chunk != null)
                    {
                        chunk.Acked = acked;
                    }
                    q = DataChunk.IncrementTSN (q);
                }
            }
        }

        /// <summary>
        /// Marks chunks from startValue to endValue as acknowledged and returns the ending chunk of
        /// each whole message found complete, removing those messages from the queue. When
        /// onlyUnordered is true, ordered chunks are skipped. Callers are expected to hold _Lock.
        /// </summary>
        internal DataChunk[] ProcessFullyAckedMessages (long startValue, long endValue, bool onlyUnordered)
        {
            List<DataChunk> fullyAckedMessages = new List<DataChunk> (); // This could be smarter by stating the range but since we receive
            // selective ack data in non-sequential terms and send in sequential, we need to "remove" or remember
            // previous results which are ignored

            long current = startValue;
            DataChunk chunk = null;
            chunk = GetChunk (startValue);

            if (chunk == null)
            {
                // Start the tsn up one so we can find the next one if necessary
                current = DataChunk.IncrementTSN (current);

                // This means we have to find the next one in our range
                while (chunk == null && DataChunk.CompareTsns (current, endValue) != 1 && Tsns.Length != 0)
                {
                    chunk = GetChunk (current);
                    // Now increment so we can try a new TSN if we have to
                    current = DataChunk.IncrementTSN (current);
                }

                // This mechanism is just to ensure that if we end up with a null, we are actually looking for that
                // TSN but if we fine one then we are looking for the one set
                current = chunk == null ? current : chunk.Tsn;
            }

            // Just return in case we don't have any messages
            if (chunk == null)
            {
                // No queued chunk is in the range.
                return new DataChunk[0];
            }

            // We need to go until we either run out of TSNs or no longer have any TSNs less
            // than or equal to the end value given.
            while (chunk != null && DataChunk.CompareTsns (chunk.Tsn, endValue) != 1)
            {
                // Holds information about marked beginning or ending chunks
                bool beginningChunkFound = false;
                bool endingFound = false;
                DataChunk beginningChunk = null;

                // Mark this chunk as acked
                chunk.Acked = true;

                // If this is unodered or we are in the general unordered processing
                if (chunk.Unordered || !onlyUnordered)
                {
                    // This part is looking for the "Beginning" of the application message or starting to find
                    // the beginning as it is getting marked as "acked."
                    endingFound = false;
                    beginningChunkFound = chunk.Beginning;

                    // Either we find a first TSN for an application level message or we
                    // hit a block that is not acknowledged to we abort the attempt to find a beginning
                    // of this application level message.
                    beginningChunk = null;
                    if (beginningChunkFound)
                    {
                        beginningChunk = chunk;
                    }
                    // Decrement to find a beginning chunk
                    while (!beginningChunkFound && !endingFound)
                    {
                        // Try and get the previous to see if we've marked it as "beginning" chunk
                        DataChunk prev = GetPreviousChunk (current);
                        // Walks backward through contiguous acknowledged chunks looking for a
                        // message beginning; an unacknowledged or missing chunk stops the walk.
                        if (prev != null && prev.Acked)
                        {
                            // If we've found a beginning we can stop
                            if (prev.Beginning)
                            {
                                beginningChunkFound = true;
                                beginningChunk = prev;
                            }
                            current = prev.Tsn;
                        }
                        else
                        {
                            // Cannot decrement/find beginning because this means it wasn't acked
                            endingFound = true;
                        }
                    }

                    // Now that we've determined whether or not we actually found a "beginning" TSN by "marking as acked"
                    // we look for an ending.  We will already know if it has hit the end ( !foundBeginning )
                    // We stop incrementing when:
                    // 1. We encounter an unacked TSN
                    // 2. We find an ending TSN
                    if (!beginningChunkFound)
                    {
                        bool found = true;
                        while (found)
                        {
                            // No beginning was found behind this chunk, so the walk goes forward
                            // to the next beginning within the range, acknowledging chunks along
                            // the way.
                            chunk = GetNextChunk (chunk.Tsn);
                            // Set the current to null because we've hit the end but leave the chunk so it is acacked/endingFound based off it
                            // because they are valid
                            if (chunk == null)
                            {
                                found = false;
                            }
                            else
                            {
                                current = chunk.Tsn;

                                // This means we are in the area of the gap acks or a new beginning
                                if (DataChunk.CompareTsns (current, endValue) != 1)
                                {
                                    // If it is an ending and it is marked as "acked" we are done, the message is complete
                                    // if the ending is not marked as "acked" this means we have to keep looking since there is a gap
                                    chunk.Acked = true;
                                    if (chunk.Beginning)
                                    {
                                        beginningChunkFound = true;
                                        found = false;
                                        beginningChunk = chunk;
                                    }
                                }
                                else
                                {
                                    found = false;
                                }
                            }
                        }
                    }

                    // We've found a message be it either the ending marker
                    // Mark all subsequent nodes from the chunk until we hit an "ending"
                    if (beginningChunkFound)
                    {
                        // If we found the beginning then we reset our flags so we can find the end
                        // up to our end value because we just want to find one that is acknowledged
                        endingFound = false;
                        // This will hold the ending that we find as well
                        bool found = false;
                        DataChunk endingChunk = null;

                        // We are either at the end of the list (which is an ending) or we found a beginning where iteration
                        // will be ignored and we found the end already so just set it and use it
                        // There is only one IF the first chunk that is a beginning is the ending as well
                        chunk = beginningChunk;
                        // A chunk that is both beginning and ending is a single-chunk message and
                        // is removed alone.
                        if (beginningChunk.Ending)
                        {
                            found = true;
                            endingChunk = beginningChunk;
                            current = endingChunk.Tsn;

                            // Now take anything we have and remove it because it will never be acked since it is getting acked AND
                            // remove it if it is ordered .. don't do this FOR the ordered beginning ending because we want to leave it
                            // in for the next pass
                            if (endingChunk.Unordered || !onlyUnordered)
                            {
                                fullyAckedMessages.Add (endingChunk);
                                // Removing through Remove sets _Dirty, so Cwnd is recalculated.
                                Remove (current);
                            }

                            // We now have to iterate on the chunk we found to
                            // correctly iterate to find more beginnings but only if we are setting it to something else
                            chunk = GetNextChunk (chunk.Tsn);
                            if (chunk != null)
                            {
                                current = chunk.Tsn;
                            }
                        }

                        while (!found && !endingFound)
                        {
                            DataChunk next = GetNextChunk (chunk.Tsn);
                            if (next != null)
                            {
                                current = next.Tsn;
                            }

                            // It is possible we do not find a "next" so set it as another place holder, don't know if we need another
                            // variable to specify TSN at the end for finding of TD up to an end value, it could just get the chunk and see if its null but that seems
                            // less elegant to me.
                            // If the following chunk is not acked then we need to quit because we do not have an ending
                            // If we have hit our ending TSN we also need to end
                            // If for some reason we ended up with a null chunk next also end
                            if (next == null || DataChunk.CompareTsns (current, endValue) == 1)
                            {
                                endingFound = true;
                                // Reset the chunk to null
                                chunk = null;
                            }
                            else
                            {
                                // We set the chunk acked now in case we are not in the middle of an application level message
                                next.Acked = true;

                                // Either it is an ending if so it is complete (and the current chunk is an ending),
                                // or it is a block we need to add to our expedited delivery because we
                                // have found a complete application level message.
                                if (next.Ending)
                                {
                                    found = true;
                                    endingChunk = next;

                                    // Now take anything we have and remove it because it will never be acked since it is getting acked AND
                                    // remove it if it is ordered .. don't do this FOR the ordered beginning ending because we want to leave it
                                    // in for the next pass
                                    if (endingChunk.Unordered || !onlyUnordered)
                                    {
                                        fullyAckedMessages.Add (endingChunk);
                                        // The whole message from beginning to ending is removed as
                                        // one inclusive TSN range.
                                        RemoveFromQueue (beginningChunk.Tsn, endingChunk.Tsn);
                                    }

                                    // We now have to iterate on the chunk we found to
                                    // correctly iterate to find more beginnings but only if we are setting it to something else
                                    chunk = GetNextChunk (endingChunk.Tsn);
                                    if (chunk != null)
                                    {
                                        current = chunk.Tsn;
                                    }
                                }
                                else
                                {
                                    //Go to the next chunk, since this one is not an ending and we don't care about it, we've already
                                    // marked it as viewed (with a mark as "sacked" above)
                                    chunk = next;
                                    if (chunk != null)
                                    {
                                        current = chunk.Tsn;
                                    }
                                }
                            }
                        }
                    }
                }
                else
                {
                    // Ignore this message and go to the next one since we don't need to process it with an expedited timed out receive
                    chunk = GetNextChunk (chunk.Tsn);
                    if (chunk != null)
                    {
                        current = chunk.Tsn;
                    }
                }
            } // End of the message while loop

            return fullyAckedMessages.ToArray ();
        }

        /// <summary>
        /// Removes a range of <see cref="DataChunk"/>s inclusive from the queue based on the TSN provided.
        /// </summary>
        /// <param name="start">
        /// Starting TSN (inclusive) to be removed
        /// </param>
        /// <param name="end">
        /// Ending TSN (inclusive) to be removed
        /// </param>
        private void RemoveFromQueue (long start, long end)
        {
            // Inclusive range in TSN order; TSNs that are not queued are skipped by Remove.
            for (long q = start; DataChunk.CompareTsns (q, end) != 1; q = DataChunk.IncrementTSN (q))
            {
                Remove (q);
            }
        }

        #endregion
    }
}
