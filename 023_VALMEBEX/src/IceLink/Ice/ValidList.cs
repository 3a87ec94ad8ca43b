/*
 * Keeps the candidate pairs that passed their checks in a list sorted by descending Priority,
 * guarded by a lock object the caller supplies so it can be shared with other state. Both adding
 * and reordering go through Insert, which keeps that order, so readers can take the first
 * nominated pair as the best one. Pairs are told apart by their text form, and a pair with the
 * same local and remote candidates is added only once.
 */
using System.Collections.Generic;

namespace VALMEBEX.IceLink.Ice
{
    /// <summary>
    /// The candidate pairs whose connectivity checks succeeded, in descending priority.
    /// </summary>
    internal class ValidList
    {
        /// <summary>
        /// Supplied by the constructor rather than created here, so callers locking the same object
        /// are serialized with this list; Insert relies on it already being held.
        /// </summary>
        private object _Lock;
        private List<CandidatePair> _CandidatePairs = new List<CandidatePair>();

        public ValidList(object lockObject)
        {
            _Lock = lockObject;
        }

        public CandidatePair[] CandidatePairs
        {
            // Returns a copy, so callers can iterate it without holding the lock.
            get { lock (_Lock) { return _CandidatePairs.ToArray(); } }
        }

        /// <summary>
        /// The nominated pair with the highest priority, or null when none is nominated.
        /// </summary>
        public CandidatePair NominatedPairWithHighestPriority
        {
            get
            {
                lock (_Lock)
                {
                    // The list is in descending priority, so the first nominated pair found is the
                    // one with the highest priority.
                    foreach (CandidatePair pair in _CandidatePairs)
                    {
                        if (pair.Nominated)
                        {
                            return pair;
                        }
                    }
                }
                return null;
            }
        }

        public void AddCandidatePair(CandidatePair candidatePair)
        {
            lock (_Lock)
            {
                // FindMatchingCandidatePair takes the same lock again, which works because C#
                // locks are reentrant on the owning thread.
                if (FindMatchingCandidatePair(candidatePair.Local, candidatePair.Remote) == null)
                {
                    Insert(candidatePair);
                }
            }
        }

        /// <summary>
        /// Moves a pair whose priority changed to its place in the order.
        /// </summary>
        public void Reorder(CandidatePair candidatePair)
        {
            lock (_Lock)
            {
                // A pair that is not already in the list is not added here.
                if (_CandidatePairs.Remove(candidatePair))
                {
                    Insert(candidatePair);
                }
            }
        }

        public CandidatePair FindMatchingCandidatePair(Candidate local, Candidate remote)
        {
            // Matches by comparing this text with each pair's ToString(), so a pair counts as a
            // match only when those two forms agree.
            string pairStr = CandidatePair.ToString(local, remote);
            lock (_Lock)
            {
                foreach (CandidatePair pair in _CandidatePairs)
                {
                    if (pair.ToString() == pairStr)
                    {
                        return pair;
                    }
                }
            }
            return null;
        }

        public void Clear()
        {
            lock (_Lock)
            {
                _CandidatePairs.Clear();
            }
        }

        /// <summary>
        /// Must be called with the lock held; it does not lock by itself.
        /// </summary>
        private void Insert(CandidatePair candidatePair)
        {
            int i = 0;
            // Stops at the first pair whose priority is not greater, so a new pair goes ahead of
            // equal ones: inserting priority 5 into [9, 5, 2] gives index 1.
            while (i < _CandidatePairs.Count && _CandidatePairs[i].Priority > candidatePair.Priority)
            {
                i++;
            }
            _CandidatePairs.Insert(i, candidatePair);
        }
    }
}
