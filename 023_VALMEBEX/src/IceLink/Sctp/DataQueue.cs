using System.Collections.Generic;
using System.Linq;

namespace VALMEBEX.IceLink.Sctp
{
    /// <summary>
    /// Keeps DATA chunks both in a linked list ordered by TSN, earliest first, and in a dictionary
    /// keyed by the TSN's decimal string for direct lookup. Every add and remove must touch both so
    /// Count, Tsns and the list stay consistent.
    /// </summary>
    internal abstract class DataQueue
    {
		public const long Unset = -1;

		protected Dictionary<string, LinkedListNode<DataChunk>> _TsnDataDictionary;
		protected LinkedList<DataChunk> _TsnDataLinkedList;
		/// <summary>
		/// Never assigned here, so a derived class must set it before any member is used, or every
		/// lock throws.
		/// </summary>
		protected object _Lock;

		protected DataQueue()
		{
			_TsnDataDictionary = new Dictionary<string, LinkedListNode<DataChunk>>();
			_TsnDataLinkedList = new LinkedList<DataChunk>();
		}

        /// <summary>
        /// Retrieves the next DATA chunk in the sequence from the specified TSN
        /// </summary>
        public DataChunk GetNextChunk(long tsn)
        {
            lock (_Lock)
            {
                if (ChunkExists(tsn))
                {
                    // When the TSN is queued, its neighbour in the list is the answer, with no
                    // scan.
                    var tsnChunkNode = _TsnDataDictionary[tsn.ToString()].Next;
                    return (tsnChunkNode == null) ? null : tsnChunkNode.Value;
                }
                else
                {
                    var chunkNode = _TsnDataLinkedList.First;
                    while (chunkNode != null)
                    {
                        // Not queued: the first chunk found to be later than the TSN is returned,
                        // so a gap still yields the following chunk.
                        if (DataChunk.CompareTsns(chunkNode.Value.Tsn, tsn) == 1)
                        {
                            return chunkNode.Value;
                        }
                        else if (DataChunk.CompareTsns(chunkNode.Value.Tsn, tsn) == 0)
                        {
                            return (chunkNode.Next == null) ? null : chunkNode.Next.Value;
                        }
                        else
                        {
                            chunkNode = chunkNode.Next;
                        }
                    }
                    return null;
                }
            }
        }

		/// <summary>
		/// Retrieves the previous DATA chunk in the sequence from the specified TSN
		/// </summary>
		public DataChunk GetPreviousChunk(long tsn)
        {
			lock (_Lock)
			{
				if (ChunkExists(tsn))
				{
					var tsnChunkNode = _TsnDataDictionary[tsn.ToString()].Previous;
					return (tsnChunkNode == null) ? null : tsnChunkNode.Value;
				}
				else
				{
					// Scans backwards so the first chunk found earlier than the TSN is the closest
					// one below it.
					var chunkNode = _TsnDataLinkedList.Last;
					while (chunkNode != null && chunkNode.Value != null)
					{
						if (DataChunk.CompareTsns(chunkNode.Value.Tsn, tsn) == 2)
						{
							return chunkNode.Value;
						}
						else if (DataChunk.CompareTsns(chunkNode.Value.Tsn, tsn) == 0)
						{
							return ((chunkNode.Previous == null || chunkNode.Previous.Value == null) ? null : chunkNode.Previous.Value);
						}
						else
						{
							chunkNode = chunkNode.Previous;
						}
					}
					return null;
				}
			}
		}

		/// <summary>
		/// Removes all chunks including and before the supplied TSN
		/// </summary>
		public virtual void Purge(long tsn)
        {
			lock(_Lock)
			{
				LinkedListNode<DataChunk> chunkNode = _TsnDataLinkedList.First;
				// Stops at the first chunk later than the TSN; the list is sorted, so everything
				// before it is at or below the TSN.
				while (chunkNode != null && DataChunk.CompareTsns(tsn, chunkNode.Value.Tsn) != 2)
				{
					// Next is taken before removal, because a removed node no longer links to the
					// list.
					LinkedListNode<DataChunk> nextNode = chunkNode.Next;
					_TsnDataDictionary.Remove(chunkNode.Value.Tsn.ToString());
					_TsnDataLinkedList.Remove(chunkNode.Value);
					chunkNode = nextNode;
				}
			}
		}

		/// <summary>
		/// Removes all chunks from the queue
		/// </summary>
		public virtual void RemoveAll()
        {
			lock(_Lock)
			{
				_TsnDataDictionary.Clear();
				_TsnDataLinkedList.Clear();
			}
		}


		public long EarliestTSN
		{
			get
			{
				lock (_Lock)
				{
					// Unset (-1) marks an empty queue, since a real TSN is never negative.
					return (_TsnDataLinkedList.First == null) ? Unset : _TsnDataLinkedList.First.Value.Tsn;
				}
			}
		}

		public long[] Tsns
		{
			get
			{
				lock (_Lock)
				{
					// Sized from the dictionary; this relies on the dictionary and list holding
					// the same chunks.
					var tsns = new long[_TsnDataDictionary.Count];
					int count = 0;
					var node = _TsnDataLinkedList.First;
					while (node != null)
					{
						tsns[count] = node.Value.Tsn;
						node = node.Next;
						count++;
					}
					return tsns;
				}
			}
		}

		/// <summary>
		/// Adds a DataChunk to the queue. Queued items are sorted by the TSN in each chunk with the earliest TSN first.
		/// </summary>
		public virtual void Add(DataChunk dataChunk)
        {
			lock (_Lock)
			{
				bool added = false;
				// Walks back from the tail because new chunks usually carry the latest TSN, so
				// insertion is normally immediate.
				LinkedListNode<DataChunk> dataNode = _TsnDataLinkedList.Last;
				LinkedListNode<DataChunk> newNode = null;

				if (dataNode == null)
				{
					newNode = _TsnDataLinkedList.AddFirst(dataChunk);
				}
				else
				{
					while (!added)
					{
						// Inserts after the first existing chunk that is earlier than the new one;
						// if none is, the chunk becomes the head.
						if (DataChunk.CompareTsns(dataNode.Value.Tsn, dataChunk.Tsn) > 1)
						{
							newNode = _TsnDataLinkedList.AddAfterNode(dataNode, dataChunk);
							added = true;
						}
						else if (dataNode.Previous != null)
						{
							dataNode = dataNode.Previous;
						}
						else
						{
							newNode = _TsnDataLinkedList.AddFirst(dataChunk);
							added = true;
						}
					}
				}
				// A duplicate TSN throws here after the node is already in the list, so the node
				// is taken out again before the exception is passed on.
				try
				{
					_TsnDataDictionary.Add(dataChunk.Tsn.ToString(), newNode);
				}
				catch
				{
					_TsnDataLinkedList.RemoveNode(newNode);
					throw;
				}
			}
		}

		/// <summary>
		/// Removes a chunk by the chunk's TSN
		/// </summary>
		public virtual bool Remove(long tsn)
        {
			lock(_Lock)
			{
				var dataChunk = GetChunk(tsn);
				if (dataChunk != null)
				{
					LinkedListNode<DataChunk> linkedListNode = null;
					// Removes the exact node held in the dictionary, so no list search by value is
					// needed.
					var dictionaryFound = _TsnDataDictionary.TryGetValue(tsn.ToString(), out linkedListNode);
					if(dictionaryFound)
					{
						_TsnDataLinkedList.RemoveNode(linkedListNode);
					}
					_TsnDataDictionary.Remove(tsn.ToString());
					return true;
				}
				else
				{
					return false;
				}
			}
		}

		public int Count
		{
			get
			{
				lock (_Lock)
				{
					return _TsnDataDictionary.Count;
				}
			}
		}


		/// <summary>
		/// Retrieves a chunk by its TSN.
		/// </summary>
		public DataChunk GetChunk(long tsn)
        {
			lock (_Lock)
			{
				if (ChunkExists(tsn))
				{
					return _TsnDataDictionary[tsn.ToString()].Value;
				}
				else
				{
					return null;
				}
			}
		}

		/// <summary>
		/// Determines if a chunk exists in the queue by the specified TSN.
		/// </summary>
		public bool ChunkExists(long tsn)
        {
			lock (_Lock)
			{
				return _TsnDataDictionary.ContainsKey(tsn.ToString());
			}
		}
	}
}
