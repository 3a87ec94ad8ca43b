/*
 * Holds one Stream object per id, creating each on first request and caching it in a dictionary
 * keyed by the id's decimal string; Count only records the number given at construction.
 */
using System;

namespace VALMEBEX.IceLink.Sctp {
	internal class Streams {
		// used for locking
		object _Lock = new object();

		#region Public Members

		public int Count { get; private set; }

		public Stream GetStream(int streamId) {
			string key = streamId.ToString();

			lock (this._Lock) {
				// use cached output streams if we have any 
				if (!this._Streams.ContainsKey(key)) {
					// The lock makes the check and the create one atomic step, so concurrent
					// callers for the same id share a single Stream.
					this._Streams[key] = new Stream(streamId);
				}
				return this._Streams[key];
			}
		}
		#endregion

		#region Constructor

		public Streams(int numStreams) {
			if (numStreams <= 0) {
				throw new Exception("SCTP: number of streams must be positive.");
			}


			this.Count = numStreams;
			this._Streams = new System.Collections.Generic.Dictionary<string, Stream>();
		}

		#endregion

		#region Private Members

		private System.Collections.Generic.Dictionary<string, Stream> _Streams;
		#endregion
	}
}
