/*
 * Blocks the calling thread for the given timeout, then invokes the callback with the supplied
 * state on that same thread.
 */
using System.Runtime.InteropServices;

namespace VALMEBEX {
    [ComVisible(true)]
    public class Deferrer {
        public static void Defer(SingleAction<object> callback, int timeout, object state) {
            ManagedThread.Sleep(timeout);
            callback(state);
        }
    }
}
