/*
 * Timer scheduling driven by one background thread. ScheduledItem holds one job's timing: a delay
 * before the first run, a repeat interval with an optional backoff multiplier, count and lifetime
 * limits, and suspension bookkeeping. Scheduler keeps items by Id in a dictionary guarded by
 * _Condition, and Add, Trigger, Stop and resuming an item pulse that condition so Loop recomputes
 * its wait. Each loop pass waits until the soonest non-suspended item is due and, under the lock,
 * decides which items run, expire or time out. It then dispatches callbacks outside the lock and
 * waits for the regular ones to finish. Start must come before Stop, whose future resolves once
 * the loop exits.
 */
using System;
using System.Collections.Generic;

namespace VALMEBEX.IceLink
{
    internal class ScheduledItem
    {
        private bool _Suspended;
        /// <summary>
        /// Filled only when RecordDetailedInvocationTimes is set; keys are InvocationCount after
        /// the run, so the first run is stored under 1.
        /// </summary>
        private Dictionary<int, long> _InvocationTimes = new Dictionary<int, long>();

        private long _LastInvocationTime = Unset;

        /// <summary>
        /// delay is milliseconds until the first run; interval, lifetimeLimit and repeatCount
        /// default to -1 (Unset), and repeatCount becomes InvocationCountLimit, the total number of
        /// runs.
        /// </summary>
        public ScheduledItem(Action1<ScheduledItem> defaultCallback, int delay, int interval = -1, int lifetimeLimit = -1, int repeatCount = -1)
        {
            Id = Utility.GenerateId();

            RecordDetailedInvocationTimes = false;

            DefaultCallback = defaultCallback;
            Interval = interval;
            Delay = delay;
            InvocationLifetimeLimit = lifetimeLimit;
            InvocationCountLimit = repeatCount;
            InvocationCount = 0;

            IntervalBackoffMultiplier = 1;

            OriginalInvocationTime = Unset;
            LastDefaultInvocationOccurred = false;

            Suspended = false;
            LastResumedTime = Unset;
            LastSuspendedTime = Unset;
            TotalSuspendedDuration = 0;
        }

        /// <summary>
        /// Returns -1 when nothing was recorded for that attempt.
        /// </summary>
        public long GetInvocationTime(int attempt)
        {
            if (_InvocationTimes.ContainsKey(attempt))
            {
                return _InvocationTimes[attempt];
            }
            else
            {
                return -1;
            }
        }

        public void SetInvocationTime(int attempt, long time)
        {
            _InvocationTimes[attempt] = time;
        }

        public bool RecordDetailedInvocationTimes { get; set; }

        /// <summary>
        /// Clears timing, limits, state and history for reuse but keeps Id, Interval,
        /// TimeoutCallback, RecordDetailedInvocationTimes and LastInvocationTime. Setting Suspended
        /// to false here notifies OnSuspendStatusChanged if the item was suspended.
        /// </summary>
        public void Reset()
        {
            DefaultCallback = null;
            State = null;
            OriginalInvocationTime = Unset;
            InvocationCount = 0;
            Delay = 0;
            InvocationCountLimit = Unset;
            InvocationLifetimeLimit = Unset;
            NextInvocationTime = Unset;
            IntervalBackoffMultiplier = 1;
            LastDefaultInvocationOccurred = false;
            Suspended = false;
            LastResumedTime = Unset;
            LastSuspendedTime = Unset;
            TotalSuspendedDuration = 0;
            _InvocationTimes.Clear();
        }

        public Action1<ScheduledItem> TimeoutCallback { get; set; }
        public bool LastDefaultInvocationOccurred { get; internal set; }
        public int Delay { get; set; }
        public string Id { get; private set; }
        public Action1<ScheduledItem> DefaultCallback { get; set; }
        public object State { get; set; }
        public int Interval { get; set; }
        /// <summary>
        /// Multiplied into Interval before each next run time is computed; 1 keeps the interval
        /// fixed.
        /// </summary>
        public float IntervalBackoffMultiplier { get; set; }
        internal long NextInvocationTime { get; set; }
        internal long LastInvocationTime { get { return _LastInvocationTime; } set { _LastInvocationTime = value; } }
        /// <summary>
        /// Time of the first run, the base the lifetime limit is measured from.
        /// </summary>
        internal long OriginalInvocationTime { get; set; }
        public int InvocationCountLimit { get; set; }
        public int InvocationLifetimeLimit { get; set; }
        public int InvocationCount { get; internal set; }
        public bool Suspended
        {
            get
            {
                return _Suspended;
            }

            set
            {
                // Notifies only on an actual change, so assigning the same value again does
                // nothing.
                if (_Suspended != value)
                {
                    _Suspended = value;
                    // Copied to a local so a concurrent Remove clearing the handler cannot null it
                    // between the check and the call.
                    var onSuspendStatusChanged = OnSuspendStatusChanged;
                    if (onSuspendStatusChanged != null)
                    {
                        onSuspendStatusChanged(this);
                    }
                }
            }
        }
        public long LastSuspendedTime { get; set; }
        public long LastResumedTime { get; set; }
        public long TotalSuspendedDuration { get; set; }
        public Action1<ScheduledItem> OnSuspendStatusChanged { get; set; }
        /// <summary>
        /// Shared -1 sentinel for times and limits that are not set.
        /// </summary>
        public static int Unset { get { return -1; } }
    }

    internal sealed class Scheduler
    {
        /// <summary>
        /// Supplied by the owner and used only by Start and Stop around _Started; item and wait
        /// state are guarded by _Condition instead.
        /// </summary>
        object _Lock;

        /// <summary>
        /// volatile because Loop's while condition reads it outside any lock.
        /// </summary>
        volatile bool _Active;
        bool _Started;
        Promise<object> _Exited;
        /// <summary>
        /// Count of this pass's regular callbacks still running; the loop waits until it reaches 0.
        /// </summary>
        int _CallbackCounter;
        ManagedCondition _Condition = new ManagedCondition();
        ManagedCondition _CallbackCondition = new ManagedCondition();
        ManagedThread _Thread;

        Dictionary<string, ScheduledItem> _ScheduledItems = new Dictionary<string, ScheduledItem>();

        public Scheduler(object lockObject)
        {
            _Lock = lockObject; ;
        }

        /// <summary>
        /// Returns false when already started; _Started is never cleared, so a stopped scheduler
        /// cannot start again.
        /// </summary>
        public bool Start()
        {
            lock (_Lock) {
                if (_Started) {
                    return false;
                }
                _Started = true;
            }
            _Active = true;
            _Thread = new ManagedThread(Loop);
            _Thread.Start();
            return true;
        }

        public Future<object> Stop()
        {
            lock (_Lock) {
                if (!_Started) {
                    var p = new Promise<object>();
                    p.Reject(new Exception("Scheduler has never been started."));
                    return p;
                }
            }
            // The promise is created before _Active is cleared, under the lock Loop waits on, so
            // the loop has it to resolve when it wakes.
            lock (_Condition) {
                if (!_Active) {
                    var p = new Promise<object>();
                    p.Reject(new Exception("Scheduler has already been stopped."));
                    return p;
                }
                _Exited = new Promise<object>();
                _Active = false;
                _Condition.Pulse();
            }
            return _Exited;
        }

        /// <summary>
        /// Removing first makes Add treat the item as new and set NextInvocationTime to the current
        /// time; Delay stays 0 afterwards.
        /// </summary>
        public void Trigger(ScheduledItem item)
        {
            lock (_Condition)
            {
                Remove(item);
                item.Delay = 0;
                Add(item);
            }
        }

        public void Add(ScheduledItem item)
        {
            lock (_Condition)
            {
                if (_ScheduledItems.ContainsKey(item.Id))
                {
                    // An item already scheduled can only move earlier: due at 5000 with now +
                    // Delay = 3000 it moves to 3000, while due at 2000 it stays.
                    if (item.NextInvocationTime > GetCurrentTime() + item.Delay)
                    {
                        item.NextInvocationTime = GetCurrentTime() + item.Delay;
                    }
                }
                else
                {
                    item.NextInvocationTime = GetCurrentTime() + item.Delay;
                    _ScheduledItems[item.Id] = item;
                    // The scheduler follows the item's suspend changes from here on; Remove
                    // detaches the handler.
                    item.OnSuspendStatusChanged = ProcessSuspendedStatusChanged;
                }

                // The loop skips suspended items, so waking it for one would gain nothing.
                if (!item.Suspended)
                {
                    _Condition.Pulse();
                }
            }
        }

        private void ProcessSuspendedStatusChanged(ScheduledItem item)
        {
            // Suspending only records the time; the loop skips the item while suspended.
            if (item.Suspended)
            {
                item.LastSuspendedTime = GetCurrentTime();
            }
            else
            {
                lock (_Condition)
                {
                    item.LastResumedTime = GetCurrentTime();
                    if (item.LastSuspendedTime != ScheduledItem.Unset)
                    {
                        long suspendDuration = item.LastResumedTime - item.LastSuspendedTime;
                        // Only items that have already run are shifted: one suspended at 1000,
                        // resumed at 1500 and due at 1200 moves to 1700, and those 500 ms are
                        // excluded from its lifetime. Before the first run the due time stays as
                        // it was.
                        if (suspendDuration > 0 && item.InvocationCount > 0)
                        {
                            item.TotalSuspendedDuration += suspendDuration;
                            item.NextInvocationTime += suspendDuration;
                        }
                    }
                    // Wakes the loop so the resumed item counts in its next wait.
                    _Condition.Pulse();
                }
            }
        }

        public bool ItemIsScheduled(ScheduledItem item)
        {
            lock (_Condition)
            {
                return _ScheduledItems.ContainsKey(item.Id);
            }
        }

        public bool Remove(ScheduledItem item)
        {
            bool removed = false;
            if (item != null)
            {
                lock (_Condition)
                {
                    string itemId = item.Id;
                    // TryGetValue overwrites localItem with the stored instance, which is the one
                    // detached.
                    var localItem = item;
                    if (_ScheduledItems.TryGetValue(itemId, out localItem))
                    {
                        localItem.OnSuspendStatusChanged = null;
                        _ScheduledItems.Remove(itemId);
                        removed = true;
                    }
                }
            }
            return removed;
        }

        private static int Unset { get { return -1; } }

        private void Loop(ManagedThread thread)
        {
            ScheduledItem schedItem = null;
            var pending = new List<ScheduledItem>();
            var timeouts = new List<ScheduledItem>();
            var removes = new List<ScheduledItem>();
            while (_Active)
            {
                thread.LoopBegin();

                long currentTime;
                lock (_Condition)
                {
                    currentTime = GetCurrentTime();

                    // Figure the next soonest item.
                    int soonestInterval = Unset;
                    foreach (var itemId in _ScheduledItems.Keys)
                    {
                        if (_ScheduledItems.TryGetValue(itemId, out schedItem))
                        {
                            if (schedItem != null && !schedItem.Suspended)
                            {
                                // Time until due, floored at 0 for overdue items.
                                int interval = MathAssistant.Max(0, (int)(schedItem.NextInvocationTime - currentTime));
                                if (soonestInterval == Unset || soonestInterval > interval)
                                {
                                    soonestInterval = interval;
                                }
                            }
                        }
                    }

                    // Stop requested before the wait began.
                    if (!_Active)
                    {
                        // Stop may have pulsed before this pass took the lock, and that pulse is
                        // missed, so _Active is checked before waiting.
                        _Exited.Resolve(null);
                        return;
                    }

                    // Wait for it to occur or until we're woken up.
                    if (soonestInterval != Unset)
                    {
                        // Returns at the soonest due time or earlier on a pulse; with nothing
                        // runnable it waits only for a pulse.
                        _Condition.Halt(soonestInterval);
                    }
                    else
                    {
                        _Condition.Halt();
                    }

                    // Stop.
                    if (!_Active)
                    {
                        _Exited.Resolve(null);
                        return;
                    }

                    // Figure out which ones are ready.
                    currentTime = GetCurrentTime();
                    // Time is read again because the wait may have ended early on a pulse.
                    pending.Clear();
                    timeouts.Clear();
                    // Removals go into removes and are applied after the scan because the
                    // dictionary is being enumerated.
                    foreach (var itemId in _ScheduledItems.Keys)
                    {
                        if (_ScheduledItems.TryGetValue(itemId, out schedItem))
                        {
                            // Ignore if suspended.
                            if (schedItem != null && !schedItem.Suspended)
                            {
                                // Grab item properties.
                                bool firstInvocation = schedItem.InvocationCount == 0;
                                bool limitsSet = schedItem.InvocationCountLimit != ScheduledItem.Unset;
                                // countLimitCurrent allows a run now and countLimitNext allows one
                                // after it; with a limit of 3 and 2 runs done, the first is true
                                // and the second false.
                                bool countLimitCurrent = !limitsSet || schedItem.InvocationCountLimit > schedItem.InvocationCount;
                                bool countLimitNext = !limitsSet || schedItem.InvocationCountLimit > schedItem.InvocationCount + 1;
                                bool lifetimeLimitSet = schedItem.InvocationLifetimeLimit != ScheduledItem.Unset;
                                // | binds tighter than ||, so this reads: no lifetime limit or
                                // first run, or else time since the first run minus suspended time
                                // is still under the limit.
                                bool lifetimeLimitCurrent = !lifetimeLimitSet | firstInvocation || currentTime - schedItem.OriginalInvocationTime - schedItem.TotalSuspendedDuration < schedItem.InvocationLifetimeLimit;

                                // If the last invocation just occurred, call another function with timeout
                                // semantics, if specified. Invoke this before the regular callback to make
                                // things more predictable for the calling function.
                                if (!countLimitCurrent || !lifetimeLimitCurrent)
                                {
                                    // Reaching either limit removes the item without running it;
                                    // only a lifetime expiry also queues TimeoutCallback.
                                    removes.Add(schedItem);
                                    schedItem.LastDefaultInvocationOccurred = true;
                                    if (!lifetimeLimitCurrent)
                                    {
                                        timeouts.Add(schedItem);
                                    }
                                }
                                else
                                {
                                    if (schedItem.NextInvocationTime <= currentTime)
                                    {
                                        pending.Add(schedItem);

                                        // If applicable, set the original occurrence time.
                                        if (firstInvocation)
                                        {
                                            schedItem.OriginalInvocationTime = currentTime;
                                        }

                                        // Update the interval.
                                        schedItem.Interval = (int)MathAssistant.Floor(schedItem.Interval * schedItem.IntervalBackoffMultiplier);

                                        // Update the counter.
                                        ++schedItem.InvocationCount;

                                        // Update the next occurrence time.
                                        bool currentDistanceFromMaximumLifetimeOk = !lifetimeLimitSet || currentTime - schedItem.OriginalInvocationTime - schedItem.TotalSuspendedDuration <= schedItem.InvocationLifetimeLimit - schedItem.Interval;
                                        if (countLimitNext && currentDistanceFromMaximumLifetimeOk)
                                        {
                                            schedItem.NextInvocationTime = currentTime + schedItem.Interval;
                                        }
                                        else if (!currentDistanceFromMaximumLifetimeOk)
                                        {
                                            schedItem.LastDefaultInvocationOccurred = true;
                                            // No further regular run happens: the next time lands
                                            // 1 ms past the lifetime end (5001 in that example),
                                            // where lifetimeLimitCurrent turns false, the item is
                                            // removed and TimeoutCallback fires.
                                            schedItem.NextInvocationTime = schedItem.OriginalInvocationTime + schedItem.TotalSuspendedDuration + schedItem.InvocationLifetimeLimit + 1;
                                        }
                                        else if (!countLimitNext)
                                        {
                                            // This is the last allowed run, so the item is removed
                                            // with no timeout callback.
                                            removes.Add(schedItem);
                                            schedItem.LastDefaultInvocationOccurred = true;
                                        }
                                    }
                                }
                            }
                        }
                    }

                    // Remove items that have expired.
                    foreach (var scheduledItem in removes)
                    {
                        // Remove takes _Condition again, which the same thread can re-enter.
                        Remove(scheduledItem);
                    }
                    removes.Clear();
                }

                // Run regular callbacks.
                _CallbackCounter = pending.Count;
                foreach (var scheduledItem in pending)
                {
                    if (scheduledItem != null)
                    {
                        var callback = scheduledItem.DefaultCallback;
                        // Records the time read before the ready scan, not the moment the callback
                        // starts.
                        scheduledItem.LastInvocationTime = currentTime;
                        ExecuteCallback(callback, scheduledItem, true);
                        if (scheduledItem.RecordDetailedInvocationTimes)
                        {
                            scheduledItem.SetInvocationTime(scheduledItem.InvocationCount, currentTime);
                        }
                    }
                }
                pending.Clear();

                // Run timeout callbacks.
                foreach (var scheduledItem in timeouts)
                {
                    if (scheduledItem != null)
                    {
                        var callback = scheduledItem.TimeoutCallback;
                        // Timeout callbacks pass pulse as false, so they are not counted and the
                        // loop does not wait for them.
                        ExecuteCallback(callback, scheduledItem, false);
                    }
                }
                timeouts.Clear();

                // Wait for all callbacks to complete.
                lock (_CallbackCondition)
                {
                    // Zero means no regular callbacks ran or all of them already finished.
                    if (_CallbackCounter > 0)
                    {
                        _CallbackCondition.Halt();
                    }
                }

                thread.LoopEnd();
            }
            _Exited.Resolve(null);
        }

        /// <summary>
        /// Runs the callback on a dispatched thread and logs any exception, so the counter still
        /// drops; a null callback counts as finished at once.
        /// </summary>
        private void ExecuteCallback(Action1<ScheduledItem> callback, ScheduledItem item, bool pulse)
        {
            if (callback == null)
            {
                if (pulse)
                {
                    lock (_CallbackCondition)
                    {
                        if (--_CallbackCounter <= 0)
                        {
                            _CallbackCondition.Pulse();
                        }
                    }
                }
            }
            else
            {
                ManagedThread.Dispatch(() =>
                {
                    try
                    {
                        callback(item);
                    }
                    catch (Exception ex)
                    {
                        _log.Error("Scheduled callback threw unexpected exception.", ex);
                    }
                    if (pulse) {
                        lock (_CallbackCondition)
                        {
                            if (--_CallbackCounter <= 0)
                            {
                                _CallbackCondition.Pulse();
                            }
                        }
                    }
                });
            }
        }

        /// <summary>
        /// Milliseconds since the Unix epoch in UTC, the scale all item times use.
        /// </summary>
        public static long GetCurrentTime()
        {
            return VALMEBEX.IceLink.UnixTimestamp.UtcNowMillis;
        }

        private static ILog _log = Log.GetLogger(typeof(Scheduler));
    }
}
