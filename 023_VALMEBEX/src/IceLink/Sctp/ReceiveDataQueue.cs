using System;
using System.Collections.Generic;

namespace VALMEBEX.IceLink.Sctp
{
    /// <summary>
    /// Receive-side TSN tracking. _GapAckBlocks holds received runs beyond the cumulative point, in
    /// ascending TSN order as absolute TSNs. Every public member takes the shared lock passed in.
    /// </summary>
    internal class ReceiveDataQueue : DataQueue
    {
        // SCTP receive data queue
        // Keeps track of the cumulative ACK point
        // Handles out of order delivery

        private static ILog _log = Log.GetLogger(typeof(ReceiveDataQueue));

        /// <summary>
        /// -1 means no initial TSN yet. Until InitialTSN is set, SackChunk returns null and Add
        /// throws.
        /// </summary>
        private long _CumulativeACKPoint = -1;
        private long _InitialTSN = -1;
        private List<GapAckBlock> _GapAckBlocks;

        /// <summary>
        /// The lock object is shared with the owner, so queue changes serialize with its other
        /// state.
        /// </summary>
        public ReceiveDataQueue(object lockObject)
        {
            _Lock = lockObject;
            _GapAckBlocks = new List<GapAckBlock>();
        }

        /// <summary>
        /// Called by the remote peer to construct an SCTP SACK chunk.  Ack blocks are included
        /// if one or more packets are received out of order
        /// </summary>
        /// <returns>The created SACK chunk.</returns>
        public SackChunk SackChunk
        {
            get
            {
                SackChunk sackChunk = null;
                lock (_Lock)
                {
                    // No SACK can be built before the initial TSN is known, so callers must handle
                    // null.
                    if (_CumulativeACKPoint != -1)
                    {
                        // The array is a copy, so later list changes in Add, Purge or Remove do
                        // not alter a SACK already built.
                        GapAckBlock[] gapAckBlocks = _GapAckBlocks.ToArray();
                        // The advertised window is always the maximum 32-bit value. No duplicate
                        // TSNs are ever reported from this queue.
                        sackChunk = new SackChunk(_CumulativeACKPoint, UInt32.MaxValue, gapAckBlocks, null);
                    }
                }
                return sackChunk;
            }
        }

        public long CumulativeACK
        {
            get
            {
                lock (_Lock)
                {
                    return _CumulativeACKPoint;
                }
            }
        }

        public override void RemoveAll()
        {
            lock (_Lock)
            {
                base.RemoveAll();
            }
        }

        /// <summary>
        /// Set when the DATA chunk is received.
        /// </summary>
        internal long InitialTSN
        {
            get
            {
                return _InitialTSN;
            }
            set
            {
                _InitialTSN = value;
                // The cumulative point starts one below the initial TSN, so the first expected
                // chunk advances it. Example: initial 100 gives cumulative 99, and TSN 100 then
                // moves it to 100.
                _CumulativeACKPoint = DataChunk.DecrementTSN(value);
            }
        }

        /// <summary>
        /// Advances only when tsn is exactly the next TSN after the cumulative point, using
        /// wrap-aware comparison. Anything else is left to the gap-block logic.
        /// </summary>
        private bool TryUpdateCumulativeACKPoint(long tsn)
        {
            if (_CumulativeACKPoint == -1)
            {
                // Add must not run before InitialTSN is set. This throws inside the lock, and
                // nothing has been modified yet.
                throw new Exception("Initial TSN was not set for SCTP Receive DATA Queue.");
            }
            if (DataChunk.CompareTsns(DataChunk.IncrementTSN(_CumulativeACKPoint), tsn) == 0)
            {
                _CumulativeACKPoint = tsn;
                return true;
            }
            return false;
        }

        /// <summary>
        /// Adds a DATA chunk to the queue.
        /// </summary>
        /// <param name="dataChunk">The DATA chunk to add.</param>
        public override void Add(DataChunk dataChunk)
        {
            lock (_Lock)
            {
                long newTsn = dataChunk.Tsn;

                bool movedCumulative = TryUpdateCumulativeACKPoint(newTsn);

                if (_log.IsVerboseEnabled)
                {
                    _log.Verbose(string.Format("SCTP ReceiveDataQueue Add: Inserting into queue: newTSN: {0}. Cumulative: {1}.", newTsn.ToString(), _CumulativeACKPoint.ToString()));
                    _log.Verbose(string.Format("SCTP ReceiveDataQueue Add: Moved cumulative: {0}", movedCumulative.ToString()));
                }

                // When the cumulative point moves, only the first gap block can become contiguous,
                // because blocks are ordered. Example: cumulative 99, block 101-105, TSN 100
                // arrives. Cumulative becomes 100 and then 105, and the block is dropped.
                if (movedCumulative && _GapAckBlocks.Count > 0)
                {
                    // Check the first ack block to see if we aligned with it
                    bool removeFirst = false;
                    if (DataChunk.CompareTsns(_GapAckBlocks[0].AbsoluteGapAckBlockStart, DataChunk.IncrementTSN(_CumulativeACKPoint)) == 0)
                    {
                        // We aligned with the first ack block
                        if (_log.IsVerboseEnabled)
                        {
                            _log.Verbose("SCTP ReceiveDataQueue Add: Merged the first block in.");
                        }
                        _CumulativeACKPoint = _GapAckBlocks[0].AbsoluteGapAckBlockEnd;
                        removeFirst = true;
                    }

                    if (removeFirst)
                    {
                        _GapAckBlocks.RemoveAt(0);
                    }
                }
                else if (!movedCumulative && DataChunk.CompareTsns(newTsn, _CumulativeACKPoint) == 1)
                {
                    // Out-of-order TSN: walk the ordered blocks to find where it belongs. Each
                    // case either inserts a single-TSN block, extends a neighbour, or joins two
                    // blocks.
                    bool donePlacing = false;
                    int i = 0;

                    long start = -1;
                    long end = -1;
                    long nextStart = -1;
                    List<GapAckBlock> newAckBlockList = new List<GapAckBlock>();

                    // With no blocks yet, the new TSN becomes a one-TSN block and the loop is
                    // skipped.
                    if (_GapAckBlocks.Count == 0)
                    {
                        // This is the first block created since the last ack. Add this DATA chunk
                        newAckBlockList.Add(new GapAckBlock(newTsn, newTsn));
                        if (_log.IsVerboseEnabled)
                        {
                            _log.Verbose(string.Format("SCTP ReceiveDataQueue Add: Inserted a new block. Case 1"));
                        }
                        donePlacing = true;
                    }

                    while (!donePlacing)
                    {
                        start = _GapAckBlocks[i].AbsoluteGapAckBlockStart;
                        end = _GapAckBlocks[i].AbsoluteGapAckBlockEnd;
                        if ((i + 1) < _GapAckBlocks.Count)
                        {
                            nextStart = _GapAckBlocks[i + 1].AbsoluteGapAckBlockStart;
                        }
                        else
                        {
                            nextStart = -1;
                        }
                        if (_log.IsVerboseEnabled)
                        {
                            _log.Verbose(string.Format("SCTP ReceiveDataQueue Add: start {0} end {1} nextStart {2}",
                                start.ToString(), end.ToString(), nextStart.ToString()));
                        }
                        // As CompareTsns is used here, 0 means equal, 1 means the first is after
                        // the second, and 2 means it is before. Case 2 means newTsn+1 lies before
                        // this block's start, so a new block is inserted ahead of it.
                        if (DataChunk.CompareTsns(DataChunk.IncrementTSN(newTsn), start) == 2)
                        {
                            // The newTsn is less than the start of the first block and not adjacent
                            // we need to add a new block
                            if (_log.IsVerboseEnabled)
                            {
                                _log.Verbose(string.Format("SCTP ReceiveDataQueue Add: Inserted a new block. Case 2"));
                            }
                            // This reuses the live list and inserts in place instead of building a
                            // copy.
                            newAckBlockList = _GapAckBlocks;
                            newAckBlockList.Insert(i, new GapAckBlock(newTsn, newTsn));
                            donePlacing = true;
                        }
                        else if (DataChunk.CompareTsns(DataChunk.IncrementTSN(newTsn), start) == 0)
                        {
                            // The newTsn is less than the start of the first block but adjacent
                            // we need to expand the block
                            if (_log.IsVerboseEnabled)
                            {
                                _log.Verbose(string.Format("SCTP ReceiveDataQueue Add: Expanded the beginning of this block. Case 3"));
                            }
                            // Case 3: newTsn sits directly before this block, so the block's start
                            // moves back by one.
                            long newStart = DataChunk.DecrementTSN(_GapAckBlocks[i].AbsoluteGapAckBlockStart);
                            if (i > 0)
                            {
                                // Copy up to the current
                                newAckBlockList.AddRange(_GapAckBlocks.GetRange(0, i));
                                if (DataChunk.CompareTsns(DataChunk.IncrementTSN(_GapAckBlocks[i - 1].AbsoluteGapAckBlockEnd + 1), newStart) != 2)
                                {
                                    if (_log.IsVerboseEnabled)
                                    {
                                        _log.Verbose(string.Format("SCTP ReceiveDataQueue Add: Merged with the previous. Subcase 3"));
                                    }
                                    // We also need to merge with the previous ack block
                                    newAckBlockList.Add(new GapAckBlock(_GapAckBlocks[i - 1].AbsoluteGapAckBlockStart, _GapAckBlocks[i].AbsoluteGapAckBlockEnd));
                                }
                                else
                                {
                                    newAckBlockList.Add(_GapAckBlocks[i - 1]);
                                    // Add the expanded chunk
                                    newAckBlockList.Add(new GapAckBlock(newStart, _GapAckBlocks[i].AbsoluteGapAckBlockEnd));
                                }
                            }
                            else
                            {
                                newAckBlockList.Add(new GapAckBlock(newStart, _GapAckBlocks[i].AbsoluteGapAckBlockEnd));
                            }

                            // Copy up the chunks after this chunk
                            if (_GapAckBlocks.Count > i + 1)
                            {
                                newAckBlockList.AddRange(_GapAckBlocks.GetRange(i + 1, _GapAckBlocks.Count - i - 1));
                            }
                            donePlacing = true;
                        }
                        else if (DataChunk.CompareTsns(newTsn, start) < 2 && DataChunk.CompareTsns(newTsn, end) != 1)
                        {
                            // We already have this one
                            if (_log.IsVerboseEnabled)
                            {
                                _log.Verbose(string.Format("SCTP ReceiveDataQueue Add: Already have this chunk. Case 4"));
                            }
                            donePlacing = true;
                        }
                        else if (DataChunk.CompareTsns(DataChunk.IncrementTSN(end), newTsn) == 0)
                        {
                            // We need to merge this TSN into this block in the list
                            if (_log.IsVerboseEnabled)
                            {
                                _log.Verbose(string.Format("SCTP ReceiveDataQueue Add: Expanded the end of this block. Case 5"));
                            }
                            long realEnd = newTsn;

                            // Copy up to the current
                            newAckBlockList.AddRange(_GapAckBlocks.GetRange(0, i));
                            if (nextStart != -1)
                            {
                                // If the next block starts at or before newTsn+1, the gap between
                                // them is now closed. The extended block absorbs the next one, and
                                // both are replaced by a single block.
                                if (DataChunk.CompareTsns(_GapAckBlocks[i + 1].AbsoluteGapAckBlockStart, DataChunk.IncrementTSN(newTsn)) != 1)
                                {
                                    // We need to merge in the next block and update the end point of the enw block
                                    if (_log.IsVerboseEnabled)
                                    {
                                        _log.Verbose(string.Format("SCTP ReceiveDataQueue Add: Merged with the next. Subcase 5"));
                                    }
                                    newAckBlockList.Add(new GapAckBlock(_GapAckBlocks[i].AbsoluteGapAckBlockStart, _GapAckBlocks[i + 1].AbsoluteGapAckBlockEnd));
                                    if (_GapAckBlocks.Count > i + 2)
                                    {
                                        // Copy up the chunks after this chunk
                                        newAckBlockList.AddRange(_GapAckBlocks.GetRange(i + 2, _GapAckBlocks.Count - i - 2));
                                    }
                                }
                                else
                                {
                                    // Add the expanded chunk
                                    newAckBlockList.Add(new GapAckBlock(_GapAckBlocks[i].AbsoluteGapAckBlockStart, realEnd));
                                    // Copy up the chunks after this chunk
                                    if (_GapAckBlocks.Count > i + 1)
                                    {
                                        newAckBlockList.AddRange(_GapAckBlocks.GetRange(i + 1, _GapAckBlocks.Count - i - 1));
                                    }
                                }
                            }
                            else
                            {
                                // Add the expanded chunk
                                newAckBlockList.Add(new GapAckBlock(_GapAckBlocks[i].AbsoluteGapAckBlockStart, realEnd));
                            }
                            donePlacing = true;
                        }
                        else
                        {
                            // Cases 6 to 8 apply when newTsn is beyond this block's end and not
                            // adjacent to it. With no next block, the new TSN is appended as the
                            // last block.
                            if (nextStart == -1)
                            {
                                // Add this fresh chunk with no merging
                                if (_log.IsVerboseEnabled)
                                {
                                    _log.Verbose(string.Format("SCTP ReceiveDataQueue Add: Inserted new block. Case 6."));
                                }
                                newAckBlockList.AddRange(_GapAckBlocks);
                                newAckBlockList.Add(new GapAckBlock(newTsn, newTsn));
                                donePlacing = true;
                            }
                            else if (DataChunk.CompareTsns(nextStart, DataChunk.IncrementTSN(newTsn)) == 1)
                            {
                                // Add this fresh chunk with no merging
                                if (_log.IsVerboseEnabled)
                                {
                                    _log.Verbose(string.Format("SCTP ReceiveDataQueue Add: Inserted new block. Case 7"));
                                }
                                newAckBlockList.AddRange(_GapAckBlocks.GetRange(0, i + 1));
                                newAckBlockList.Add(new GapAckBlock(newTsn, newTsn));
                                if (_GapAckBlocks.Count > i + 1)
                                {
                                    // Copy up the chunks after this chunk
                                    newAckBlockList.AddRange(_GapAckBlocks.GetRange(i + 1, _GapAckBlocks.Count - i - 1));
                                }
                                donePlacing = true;
                            }
                            else if (DataChunk.CompareTsns(nextStart, DataChunk.IncrementTSN(newTsn)) == 0)
                            {
                                // Expand the beginning of the next block
                                if (_log.IsVerboseEnabled)
                                {
                                    _log.Verbose(string.Format("SCTP ReceiveDataQueue Add: Expanded beginning of the next block. Case 8"));
                                }
                                // Case 8 mutates the next block in place to start at newTsn. If
                                // none of cases 6 to 8 match, the loop moves on to the next block.
                                newAckBlockList = _GapAckBlocks;
                                newAckBlockList[i + 1].AbsoluteGapAckBlockStart = DataChunk.DecrementTSN(newAckBlockList[i + 1].AbsoluteGapAckBlockStart);
                                donePlacing = true;
                            }
                        }
                        // Move to the next ACK block
                        i++;
                    }
                    _GapAckBlocks = newAckBlockList;
                }
                
                base.Add(dataChunk);
            }
        }

        /// <summary>
        /// Called by the application layer when the user accesses data from the 
        /// connection or when the TSN is removed because it was too old.
        /// 
        /// Adjusts the ack blocks if the TSN was in the ack blocks.
        /// </summary>
        /// <param name="tsn">The TSN associated with the bytes being removed from the buffer (for user data)
        /// or the TSN of the oldest permissible packet.</param>
        public override void Purge(long tsn)
        {
            lock (_Lock)
            {
                base.Purge(tsn);
                // A tsn at or behind the cumulative point leaves the gap blocks unchanged.
                if (DataChunk.CompareTsns(tsn, _CumulativeACKPoint) == 1)
                {
                    _CumulativeACKPoint = tsn;

                    bool donePlacing = false;
                    List<GapAckBlock> newAckBlockList = new List<GapAckBlock>();

                    for (int i = 0; i < _GapAckBlocks.Count && !donePlacing; i++)
                    {
                        GapAckBlock currentBlock = _GapAckBlocks[i];
                        // The block reaches the cumulative point and starts no later than the next
                        // TSN, so it is contiguous and its end becomes the new cumulative point.
                        if (DataChunk.CompareTsns(currentBlock.AbsoluteGapAckBlockEnd, _CumulativeACKPoint) != 2 &&
                            DataChunk.CompareTsns(currentBlock.AbsoluteGapAckBlockStart, DataChunk.IncrementTSN(_CumulativeACKPoint)) != 1)
                        {
                            // End of the block is before the new cumulative and start of block is after the cumulative update
                            // Update the cumulative
                            _CumulativeACKPoint = currentBlock.AbsoluteGapAckBlockEnd;
                        }
                        else if (DataChunk.CompareTsns(currentBlock.AbsoluteGapAckBlockEnd, _CumulativeACKPoint) == 1)
                        {
                            newAckBlockList.AddRange(_GapAckBlocks.GetRange(i, _GapAckBlocks.Count - i));
                            donePlacing = true;
                        }
                    }
                    _GapAckBlocks = newAckBlockList;
                }
            }
        }

        /// <summary>
        /// Called by the remote peer when a FORWARD TSN chunk is received.
        /// Processes the FORWARD TSN.
        /// </summary>
        /// <param name="fwd">The FORWARD TSN chunk.</param>
        /// <returns>Whether or not the SCTP receive data queue was updated due to the FORWARD TSN chunk.</returns>
        public bool ProcessForwardTsnChunk(ForwardTsnChunk fwd)
        {
            long newCumulativeTsnAck = fwd.NewCumulativeTsnAck;
            lock (_Lock)
            {
                // Acts only when the FORWARD TSN moves past the current cumulative point, so stale
                // or repeated FORWARD TSNs return false. Purge takes the same lock again, which a
                // Monitor allows on the same thread.
                if (DataChunk.CompareTsns(_CumulativeACKPoint, newCumulativeTsnAck) == 2)
                {
                    Purge(newCumulativeTsnAck);
                    return true;
                }
                return false;
            }
        }

        /// <summary>
        /// Called when we lost a DATA packet that has not yet been recorded into the queue
        /// and the abandon sent max time was reached or the max lifetime was reached.
        /// </summary>
        /// <param name="tsn">The TSN to look for and remove if it's in the queue.</param>
        /// <returns>Whether the TSN was found and removed or not.</returns>
        public override bool Remove(long tsn)
        {
            lock (_Lock)
            {
                // Gap blocks are adjusted only if the base queue actually held the TSN.
                bool found = base.Remove(tsn);
                if (found)
                {
                    bool findGapBlock = false;
                    int i = 0;
                    GapAckBlock currentBlock = null;
                    List<GapAckBlock> gapAckBlocks = null;
                    // The block list is rebuilt only when a block contains tsn. If none matches,
                    // the loop ends and the list is left unchanged.
                    while (!findGapBlock)
                    {
                        if (i >= _GapAckBlocks.Count)
                        {
                            findGapBlock = true;
                            break;
                        }
                        currentBlock = _GapAckBlocks[i];
                        if (currentBlock.AbsoluteGapAckBlockStart == tsn)
                        {
                            gapAckBlocks = new List<GapAckBlock>();
                            gapAckBlocks.AddRange(_GapAckBlocks.GetRange(0, i));
                            // A one-TSN block whose only TSN is removed disappears entirely,
                            // instead of becoming an inverted range.
                            if (currentBlock.AbsoluteGapAckBlockStart != currentBlock.AbsoluteGapAckBlockEnd)
                            {
                                currentBlock.AbsoluteGapAckBlockStart = DataChunk.IncrementTSN(currentBlock.AbsoluteGapAckBlockStart);
                                gapAckBlocks.Add(currentBlock);
                            }
                            gapAckBlocks.AddRange(_GapAckBlocks.GetRange(i + 1, _GapAckBlocks.Count - i - 1));
                            findGapBlock = true;
                        }
                        else if (currentBlock.AbsoluteGapAckBlockEnd == tsn)
                        {
                            gapAckBlocks = new List<GapAckBlock>();
                            gapAckBlocks.AddRange(_GapAckBlocks.GetRange(0, i));
                            currentBlock.AbsoluteGapAckBlockEnd = DataChunk.DecrementTSN(currentBlock.AbsoluteGapAckBlockEnd);
                            gapAckBlocks.Add(currentBlock);
                            gapAckBlocks.AddRange(_GapAckBlocks.GetRange(i + 1, _GapAckBlocks.Count - i - 1));
                            findGapBlock = true;
                        }
                        else if (DataChunk.CompareTsns(currentBlock.AbsoluteGapAckBlockStart, tsn) == 2 &&
                            DataChunk.CompareTsns(currentBlock.AbsoluteGapAckBlockEnd, tsn) == 1)
                        {
                            // We need to split the ack block in two
                            gapAckBlocks = new List<GapAckBlock>();
                            gapAckBlocks.AddRange(_GapAckBlocks.GetRange(0, i));
                            // Split this one in two
                            long oldEnd = currentBlock.AbsoluteGapAckBlockEnd;
                            currentBlock.AbsoluteGapAckBlockEnd = DataChunk.DecrementTSN(tsn);
                            gapAckBlocks.Add(currentBlock);
                            gapAckBlocks.Add(new GapAckBlock(DataChunk.IncrementTSN(tsn), oldEnd));
                            gapAckBlocks.AddRange(_GapAckBlocks.GetRange(i + 1, _GapAckBlocks.Count - i - 1));
                            findGapBlock = true;
                        }
                        i++;
                    }
                    // When construction of the new gap ack blocks is done, we can use them
                    if (gapAckBlocks != null)
                    {
                        _GapAckBlocks = gapAckBlocks;
                    }
                }
                return found;
            }
        }
    }
}
