/*
 * Lets unmanaged code borrow managed memory and send log messages through cdecl callbacks held in
 * static delegate fields. Alloc and Alloc64Align take a buffer from DataBufferPool, pin its array,
 * and record the returned pointer in two shared dictionaries, with both guarded by the lock on
 * Handles. Release unpins the array for that pointer, while PullBuffer separately removes and
 * returns the recorded DataBuffer, so each dictionary is cleared by its own call. The log
 * callbacks pass strings, marshalled from narrow C strings, to this class's logger.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Security;


namespace VALMEBEX.IceLink {
	/// <summary>
	/// Managed extern.
	/// </summary>
	[ComVisible(true)]
	[SuppressUnmanagedCodeSecurity]
	public class Native {
		private static ILog _log = Log.GetLogger(typeof(Native));
		/// <summary>
		/// Maps each pointer handed out by the allocators to the pin that keeps its array in place;
		/// an entry stays until Release is called with that pointer.
		/// </summary>
		private static Dictionary<IntPtr, System.Runtime.InteropServices.GCHandle> Handles = new Dictionary<IntPtr, System.Runtime.InteropServices.GCHandle>();
		/// <summary>
		/// Maps the same pointers to the DataBuffer views they point into; entries are removed only
		/// by PullBuffer, and access is guarded by the lock on Handles.
		/// </summary>
		private static Dictionary<IntPtr, DataBuffer> Buffers = new Dictionary<IntPtr, DataBuffer>();

		[UnmanagedFunctionPointer(CallingConvention.Cdecl)]
		protected delegate IntPtr AllocCallbackDelegate(int size);
		/// <summary>
		/// The static fields keep these delegates reachable, so function pointers made from them
		/// stay valid while native code may call them.
		/// </summary>
		protected static AllocCallbackDelegate AllocCallback = new AllocCallbackDelegate(Alloc);
		protected static AllocCallbackDelegate Alloc64Callback = new AllocCallbackDelegate(Alloc64Align);

		/// <summary>
		/// Allocates memory with a 64-bit alignment.
		/// </summary>
		/// <param name="size">The size.</param>
		protected static IntPtr Alloc64Align(int size) {
			try {
				// The 63 extra bytes make sure a 64-byte boundary with size bytes after it lies
				// inside the buffer.
				var buffer = DataBufferPool.Instance.Take(size + 63);
				var handle = System.Runtime.InteropServices.GCHandle.Alloc(buffer.Data, System.Runtime.InteropServices.GCHandleType.Pinned);
				var pointerValue = handle.AddrOfPinnedObject();
				// Rounds up to the next multiple of 64 by adding 63 and clearing the low six bits:
				// an address of 1000 becomes 1024, while 1024 stays 1024.
				var pointer = new IntPtr((pointerValue.ToInt64() + 63) & ~63);
				// The offset is 0 to 63, so Subset(offset, size) stays within the size + 63 bytes
				// taken.
				var offset = (int)(pointer.ToInt64() - pointerValue.ToInt64());
				buffer = buffer.Subset(offset, size);

				lock (Handles) {
					// Keyed by the aligned pointer, not the pinned base address, so Release and
					// PullBuffer must be given the pointer this method returns.
					Handles[pointer] = handle;
					Buffers[pointer] = buffer;
				}

				return pointer;
			}
			catch (Exception ex) {
				Log.Error("Could not allocate 64-bit aligned memory.", ex);
				return IntPtr.Zero;
			}
		}

		/// <summary>
		/// Allocates memory.
		/// </summary>
		/// <param name="size">The size.</param>
		protected static IntPtr Alloc(int size) {
			try {
				var buffer = DataBufferPool.Instance.Take(size);
				var handle = System.Runtime.InteropServices.GCHandle.Alloc(buffer.Data, System.Runtime.InteropServices.GCHandleType.Pinned);
				var pointer = handle.AddrOfPinnedObject();

 				lock (Handles) {
					Handles[pointer] = handle;
					Buffers[pointer] = buffer;
				}

				return pointer;
			}
			catch (Exception ex) {
				Log.Error("Could not allocate memory.", ex);
				return IntPtr.Zero;
			}
		}

		/// <summary>
		/// Releases memory.
		/// </summary>
		/// <param name="pointer">The pointer.</param>
		protected static void Release(IntPtr pointer) {
			try {
				var found = false;
				System.Runtime.InteropServices.GCHandle handle;

				// Only the lookup and removal happen under the lock, and Free runs after the lock
				// is released; an unknown or already released pointer is ignored.
				lock (Handles) {
					if (Handles.TryGetValue(pointer, out handle)) {
						found = true;
						Handles.Remove(pointer);
					}
				}

				if (found) {
					handle.Free();
				}
			}
			catch (Exception ex) {
				Log.Error("Could not release memory.", ex);
			}
		}

		/// <summary>
		/// Pulls a data buffer from memory.
		/// </summary>
		/// <param name="pointer">The pointer.</param>
		protected static DataBuffer PullBuffer(IntPtr pointer) {
			DataBuffer buffer = null;

			lock (Handles) {
				// Returns null for an unknown or already pulled pointer, so each buffer can be
				// pulled only once; the pin in Handles is left alone and still needs Release.
				if (Buffers.TryGetValue(pointer, out buffer)) {
					Buffers.Remove(pointer);
				}
			}

			return buffer;
		}

		[UnmanagedFunctionPointer(CallingConvention.Cdecl)]
		protected delegate void ReleaseCallbackDelegate(IntPtr data);
		protected static ReleaseCallbackDelegate ReleaseCallback = new ReleaseCallbackDelegate(Release);

		[UnmanagedFunctionPointer(CallingConvention.Cdecl)]
		protected delegate void ErrorLogCallbackDelegate([In, MarshalAs(UnmanagedType.LPStr)] string message);
		protected static ErrorLogCallbackDelegate ErrorLogCallback = new ErrorLogCallbackDelegate(ErrorLog);

		protected static void ErrorLog(string message) {
			_log.Error(message);
		}

		[UnmanagedFunctionPointer(CallingConvention.Cdecl)]
		protected delegate void WarnLogCallbackDelegate([In, MarshalAs(UnmanagedType.LPStr)] string message);
		protected static WarnLogCallbackDelegate WarnLogCallback = new WarnLogCallbackDelegate(WarnLog);

		protected static void WarnLog(string message) {
			_log.Warn(message);
		}

		[UnmanagedFunctionPointer(CallingConvention.Cdecl)]
		protected delegate void InfoLogCallbackDelegate([In, MarshalAs(UnmanagedType.LPStr)] string message);
		protected static InfoLogCallbackDelegate InfoLogCallback = new InfoLogCallbackDelegate(InfoLog);

		protected static void InfoLog(string message) {
			_log.Info(message);
		}

		[UnmanagedFunctionPointer(CallingConvention.Cdecl)]
		protected delegate void DebugLogCallbackDelegate([In, MarshalAs(UnmanagedType.LPStr)] string message);
		protected static DebugLogCallbackDelegate DebugLogCallback = new DebugLogCallbackDelegate(DebugLog);

		protected static void DebugLog(string message) {
			_log.Debug(message);
		}

		[UnmanagedFunctionPointer(CallingConvention.Cdecl)]
		protected delegate void ErrorLogWithScopeCallbackDelegate([In, MarshalAs(UnmanagedType.LPStr)] string scope, [In, MarshalAs(UnmanagedType.LPStr)] string message);
		protected static ErrorLogWithScopeCallbackDelegate ErrorLogWithScopeCallback = new ErrorLogWithScopeCallbackDelegate(ErrorLogWithScope);

		protected static void ErrorLogWithScope(string scope, string message) {
			_log.Error(scope, message);
		}

		[UnmanagedFunctionPointer(CallingConvention.Cdecl)]
		protected delegate void WarnLogWithScopeCallbackDelegate([In, MarshalAs(UnmanagedType.LPStr)] string scope, [In, MarshalAs(UnmanagedType.LPStr)] string message);
		protected static WarnLogWithScopeCallbackDelegate WarnLogWithScopeCallback = new WarnLogWithScopeCallbackDelegate(WarnLogWithScope);

		protected static void WarnLogWithScope(string scope, string message) {
			_log.Warn(scope, message);
		}

		[UnmanagedFunctionPointer(CallingConvention.Cdecl)]
		protected delegate void InfoLogWithScopeCallbackDelegate([In, MarshalAs(UnmanagedType.LPStr)] string scope, [In, MarshalAs(UnmanagedType.LPStr)] string message);
		protected static InfoLogWithScopeCallbackDelegate InfoLogWithScopeCallback = new InfoLogWithScopeCallbackDelegate(InfoLogWithScope);

		protected static void InfoLogWithScope(string scope, string message) {
			_log.Info(scope, message);
		}

		[UnmanagedFunctionPointer(CallingConvention.Cdecl)]
		protected delegate void DebugLogWithScopeCallbackDelegate([In, MarshalAs(UnmanagedType.LPStr)] string scope, [In, MarshalAs(UnmanagedType.LPStr)] string message);
		protected static DebugLogWithScopeCallbackDelegate DebugLogWithScopeCallback = new DebugLogWithScopeCallbackDelegate(DebugLogWithScope);

		protected static void DebugLogWithScope(string scope, string message) {
			_log.Debug(scope, message);
		}
	}
}
