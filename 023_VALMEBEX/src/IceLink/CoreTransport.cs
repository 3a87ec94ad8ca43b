/*
 * Holds one connection's transport stack: an ICE gatherer, an ICE transport, an optional DTLS
 * transport and a bundle transport, all under a fresh id. GetStats fills one TransportStats from
 * whichever of the DTLS and ICE transports are present. For the non-multiplexed case, it can
 * derive a complementary (RTCP) transport while its gatherer is still New. That transport shares
 * the lock, connection id, scheduler and bundle transport and gets its own gatherer and ICE
 * transport, plus a new DTLS transport when the parameterized overload is used.
 */
using System;

namespace VALMEBEX.IceLink
{
    internal class CoreTransport
    {
        public string Id
        {
            get;
            set;
        }

        public Ice.Gatherer Gatherer
        {
            get;
            private set;
        }

        public Ice.Transport IceTransport
        {
            get;
            private set;
        }

        public Dtls.Transport DtlsTransport
        {
            get;
            private set;
        }

        public BundleTransport BundleTransport
        {
            get;
            private set;
        }

        /// <summary>
        /// Only drops the reference; GetStats then skips the DTLS contribution.
        /// </summary>
        public void RemoveDtlsTransport()
        {
            DtlsTransport = null;
        }

        public TransportStats GetStats()
        {
            var stats = new TransportStats();
            stats.Id = Id;
            stats.Timestamp = DateTime.UtcNow;
            // DTLS stats are written before ICE stats, so if both set the same field, the ICE
            // value is the one kept.
            if (DtlsTransport != null)
            {
                DtlsTransport.UpdateStats(stats);
            }
            if (IceTransport != null)
            {
                IceTransport.UpdateStats(stats);
            }
            return stats;
        }

        /// <summary>
        /// The lock object is passed in, not created, and is handed on to every complementary
        /// transport and DTLS transport built here.
        /// </summary>
        private object _Lock;
        private string _ConnectionId;
        private Scheduler _Scheduler;

        public CoreTransport(object lockObject, string connectionId, Scheduler scheduler, Ice.Gatherer gatherer, Ice.Transport iceTransport, Dtls.Transport dtlsTransport, BundleTransport bundleTransport)
        {
            // Each instance, including a complementary one, gets a newly generated id rather than
            // its parent's.
            Id = Utility.GenerateId();
            _Lock = lockObject;
            _ConnectionId = connectionId;
            _Scheduler = scheduler;
            Gatherer = gatherer;
            IceTransport = iceTransport;
            DtlsTransport = dtlsTransport;
            BundleTransport = bundleTransport;
        }

        public CoreTransport CreateComplementaryCoreTransport(
            DtlsCertificate[] certificates,
            DtlsCipherSuite[] cipherSuites,
            DtlsProtocolVersion serverMinVersion,
            DtlsProtocolVersion serverMaxVersion,
            DtlsProtocolVersion clientVersion,
            DtlsRole preferredRole)
        {
            try
            {
                var coreTransport = CreateComplementaryCoreTransport();
                // The new DTLS transport is layered over the complementary ICE transport, not over
                // this instance's.
                coreTransport.DtlsTransport = new Dtls.Transport(
                    _Lock,
                    _ConnectionId,
                    coreTransport.IceTransport,
                    certificates,
                    cipherSuites,
                    serverMinVersion,
                    serverMaxVersion,
                    clientVersion,
                    preferredRole);

                return coreTransport;
            }
            catch (System.Exception ex)
            {
                // Any failure, including the state check in the other overload, is rethrown with
                // only its message kept.
                throw new System.Exception(string.Format("Could not create Complementary (RTCP) Core Transport: {0}", ex.Message));
            }
        }

        public CoreTransport CreateComplementaryCoreTransport()
        {
            // Precondition: the RTCP gatherer and transport can only be derived before this
            // gatherer leaves the New state.
            if (Gatherer.State != IceGatheringState.New)
            {
                throw new Exception("IceLink: complementary core transport for non-multiplexing cases can only be created when reference core transport is in the new state.");
            }

            try
            {
                var rtcpGatherer = Gatherer.CreateRtcpGatherer();
                var iceTransport = IceTransport.CreateRtcpTransport();

                // The DTLS slot is null here; the certificate overload fills it after this
                // returns.
                return new CoreTransport(
                    _Lock,
                    _ConnectionId,
                    _Scheduler,
                    rtcpGatherer,
                    iceTransport,
                    null,
                    BundleTransport);
            }
            catch (System.Exception ex)
            {
                throw new System.Exception(string.Format("Could not create Complementary (RTCP) Core Transport: {0}", ex.Message));
            }
        }
    }
}
