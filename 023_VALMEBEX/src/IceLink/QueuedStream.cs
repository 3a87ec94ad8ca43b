/*
 * Serializes writes on a wrapped stream by chaining each new write as a continuation of the
 * previous one, so they run one at a time in the order BeginWrite took the lock. The synchronous
 * Write goes through the same chain. Reads, flush and dispose go straight to the inner stream, and
 * seeking is refused.
 */
using System;
using System.IO;
using System.Threading.Tasks;

namespace VALMEBEX.IceLink
{
	/// <summary>
	/// Wraps a stream that allows only one pending write (such as SslStream): writes are queued
	/// and run one after another, in the order they were started. Reads pass straight through.
	/// </summary>
	internal class QueuedStream : System.IO.Stream
	{
		private readonly System.IO.Stream _Inner;
		private readonly object _WriteLock = new object();
		/// <summary>
		/// Tail of the write chain. It starts as a completed task, so the first write does not
		/// wait.
		/// </summary>
		private Task _LastWrite = Task.FromResult(true);

		public QueuedStream(System.IO.Stream inner)
		{
			_Inner = inner;
		}

		public override IAsyncResult BeginWrite(byte[] buffer, int offset, int count, AsyncCallback callback, object state)
		{
			Task write;
			lock (_WriteLock)
			{
				// The continuation runs even when the previous write failed, so one failed write
				// does not stall later ones. Passing state makes it the task's AsyncState.
				write = _LastWrite.ContinueWith((previous, s) => _Inner.Write(buffer, offset, count), state, TaskContinuationOptions.None);
				_LastWrite = write;
			}
			if (callback != null)
			{
				write.ContinueWith(t => callback(t));
			}
			return write;
		}

		/// <summary>
		/// GetResult rethrows the write's own exception rather than wrapping it in an
		/// AggregateException.
		/// </summary>
		public override void EndWrite(IAsyncResult asyncResult)
		{
			((Task)asyncResult).GetAwaiter().GetResult();
		}

		public override void Write(byte[] buffer, int offset, int count)
		{
			// Blocks until this write, and so every write queued before it, has finished.
			EndWrite(BeginWrite(buffer, offset, count, null, null));
		}

		public override IAsyncResult BeginRead(byte[] buffer, int offset, int count, AsyncCallback callback, object state)
		{
			return _Inner.BeginRead(buffer, offset, count, callback, state);
		}

		public override int EndRead(IAsyncResult asyncResult)
		{
			return _Inner.EndRead(asyncResult);
		}

		public override int Read(byte[] buffer, int offset, int count)
		{
			return _Inner.Read(buffer, offset, count);
		}

		public override bool CanRead { get { return _Inner.CanRead; } }

		public override bool CanSeek { get { return false; } }

		public override bool CanWrite { get { return _Inner.CanWrite; } }

		public override long Length { get { throw new NotSupportedException(); } }

		public override long Position
		{
			get { throw new NotSupportedException(); }
			set { throw new NotSupportedException(); }
		}

		public override void Flush()
		{
			_Inner.Flush();
		}

		public override long Seek(long offset, SeekOrigin origin)
		{
			throw new NotSupportedException();
		}

		public override void SetLength(long value)
		{
			throw new NotSupportedException();
		}

		protected override void Dispose(bool disposing)
		{
			if (disposing)
			{
				_Inner.Dispose();
			}
			base.Dispose(disposing);
		}
	}
}
