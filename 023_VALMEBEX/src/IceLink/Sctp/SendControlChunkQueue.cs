/*
 * Holds control chunks in first-in, first-out order in a list, with no lock of its own. Dequeue
 * and Peek return null rather than throwing when nothing is queued.
 */
using System.Collections.Generic;

namespace VALMEBEX.IceLink.Sctp
{
    internal class SendControlChunkQueue
    {
        #region Fields

        private List<ControlChunk> controlChunks = new List<ControlChunk>();

        #endregion

        #region Constructors

        public SendControlChunkQueue()
        {
            controlChunks = new List<ControlChunk>();
        }

        #endregion

        #region Methods

        public void Enqueue(ControlChunk controlChunk)
        {
            controlChunks.Add(controlChunk);
        }

        public ControlChunk Dequeue()
        {
            ControlChunk chunk = null;
            if (controlChunks != null && controlChunks.Count > 0)
            {
                chunk = controlChunks[0];
                controlChunks.RemoveAt(0);
            }
            return chunk;
        }

        /// <summary>
        /// Reads the same head element that Dequeue would take, without removing it, so Peek
        /// followed by Dequeue returns the same chunk.
        /// </summary>
        public ControlChunk Peek()
        {
            ControlChunk chunk = null;
            if (controlChunks != null && controlChunks.Count > 0)
            {
                chunk = controlChunks[0];
            }
            return chunk;
        }

        #endregion

        #region Properties

        public int Count
        {
            get
            {
                return controlChunks.Count;
            }
        }

        #endregion

        #region Removal Methods

        /// <summary>
        /// Discards every queued chunk without returning any, leaving Count at zero.
        /// </summary>
        public void RemoveAll()
        {
            controlChunks.Clear();
        }

        #endregion
    }
}
