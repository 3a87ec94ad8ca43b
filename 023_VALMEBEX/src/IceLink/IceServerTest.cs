using System;
using System.Collections.Generic;
using System.Linq;
using VALMEBEX.IceLink;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Tests the basic connectivity of an ICE server.
    /// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public class IceServerTest
	{
        /// <summary>
        /// Guards against concurrent runs. The lock orders the check and the set; the flag is
        /// cleared when setup fails or a run ends.
        /// </summary>
        volatile bool Running = false;
        private object RunningLock = new object();
        private Scheduler _Scheduler;

        /// <summary>
        /// Gets the ICE server to test.
        /// </summary>
        public IceServer IceServer
        {
            get;
            private set;
        }

        /// <summary>
        /// Gets the ICE port range to use.
        /// </summary>
        public IcePortRange IcePortRange
        {
            get;
            private set;
        }

        /// <summary>
        /// Gets the ICE address types to use.
        /// </summary>
        public AddressType[] IceAddressTypes
        {
            get;
            private set;
        }

        /// <summary>
        /// Creates an ICE server test.
        /// </summary>
        /// <param name="iceServer">The ICE server to test.</param>
        public IceServerTest(IceServer iceServer)
            : this(iceServer, null)
		{
        }

        /// <summary>
        /// Creates an ICE server test.
        /// </summary>
        /// <param name="iceServer">The ICE server to test.</param>
        /// <param name="icePortRange">The ICE port range to use.</param>
        public IceServerTest(IceServer iceServer, IcePortRange icePortRange)
            : this(iceServer, icePortRange, null)
		{
        }

        /// <summary>
        /// Creates an ICE server test.
        /// </summary>
        /// <param name="iceServer">The ICE server to test.</param>
        /// <param name="icePortRange">The ICE port range to use.</param>
        /// <param name="iceAddressTypes">The ICE address types to use.</param>
        public IceServerTest(IceServer iceServer, IcePortRange icePortRange, AddressType[] iceAddressTypes)
        {
            if (icePortRange == null)
            {
                icePortRange = new IcePortRange();
            }
            if (iceAddressTypes == null)
            {
                iceAddressTypes = new AddressType[] { AddressType.IPv4, AddressType.IPv6 };
            }

            IceServer = iceServer;
            IcePortRange = icePortRange;
            IceAddressTypes = iceAddressTypes;
        }

        /// <summary>
        /// Runs the test.
        /// </summary>
        public Future<IceServerTestResult> Run()
        {
            return DoRun(new Promise<IceServerTestResult>());
        }

        /// <summary>
        /// Created anew on every run; a new one replaces the previous gatherer.
        /// </summary>
        private Ice.Gatherer IceGatherer
        {
            get;
            set;
        }

        private Promise<IceServerTestResult> DoRun(Promise<IceServerTestResult> promise)
        {
            // All setup runs on a dispatched thread, so Run returns the promise at once and setup
            // errors reject it rather than throw to the caller.
            ManagedThread.Dispatch(delegate()
            {
                try
                {
                    lock (RunningLock)
                    {
                        if (Running)
                        {
                            promise.Reject(new System.Exception("Test is already running."));
                            return;
                        }
                        Running = true;
                    }

                    // One lock object is shared by the scheduler and the gatherer, so their
                    // callbacks are serialized against each other.
                    var iceLock = new object();
                    // A null server still runs gathering, which then yields host candidates only.
                    var iceServerList = (this.IceServer == null ? null : new IceServer[] { this.IceServer });
                    _Scheduler = new Scheduler(iceLock);
                    this.IceGatherer = new Ice.Gatherer(iceLock, _Scheduler,
                        new Ice.GatherOptions(IceGatherPolicy.All, iceServerList, this.IcePortRange, this.IceAddressTypes),
                        new IceParameters("test", "test"));
                    DoRun(promise, new List<Candidate>());
                }
                catch (System.Exception ex)
                {
                    Running = false;
                    if (_Scheduler != null)
                    {
                        _Scheduler.Stop();
                    }
                    promise.Reject(ex);
                }
            });
            return promise;
        }

        private void DoRun(Promise<IceServerTestResult> promise, List<Candidate> candidates)
        {
            // Handlers are attached before Start so no state change or candidate raised during
            // start-up is missed.
            this.IceGatherer.OnStateChange += (g) =>
            {
                if (g.State == IceGatheringState.Failed)
                {
					_Scheduler.Stop();
                    // A failed run stops the scheduler and clears Running, so a later Run on this
                    // instance may start again.
                    Running = false;
                    promise.Reject(new System.Exception(string.Format("ICE gatherer failed.{0}", g.Error == null ? string.Empty : " " + g.Error.Exception.Message)));
                }
                else if (g.State == IceGatheringState.Complete)
                {
                    // The promise is resolved before the gatherer and scheduler are stopped, so
                    // continuations may run while they are still shutting down.
                    promise.Resolve(new IceServerTestResult(candidates.ToArray()));

                    //stop and reset the gatherer
                    g.Stop();

                    //stop the scheduler
                    _Scheduler.Stop();
                    Running = false;
                }
            };
            this.IceGatherer.OnLocalCandidate += (g, iceCandidate) =>
            {
                // Every candidate is converted with the same fixed arguments before it is stored.
                var candidate = iceCandidate.ToCandidate(1,0);
                // Candidates accumulate across callbacks and are copied to an array only at
                // completion.
                candidates.Add(candidate);
            };

            //start the gatherer
            if (!this.IceGatherer.Start())
            {
				// The exception propagates to the dispatcher's catch, which stops the scheduler a
				// second time and rejects the promise.
				_Scheduler.Stop();
                throw new System.Exception("Could not start ICE gatherer.");
            }
        }
	}
}
