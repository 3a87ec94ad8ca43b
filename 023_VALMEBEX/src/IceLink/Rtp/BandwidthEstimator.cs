/*
 * Estimates upstream and downstream bitrates in bits per second from cumulative RTP octet counters
 * sampled over an interval, adjusted by smoothed packet loss and capped upstream by a smoothed
 * remote REMB value. StartCollectingBWStats records the interval start time and counter baselines.
 * UpdateLossBasedEstimatedAvailableBandwidth and ProcessUplinkBandwidthFromRemoteRemb feed
 * smoothed inputs. ProcessBandwidthStats turns the counter deltas into measured rates, moves each
 * estimate through UpdateBR, applies the REMB cap and then clears the smoothed inputs with
 * ResetBWStats. The loss update and ProcessBandwidthStats run under the same lock.
 */
using System;

namespace VALMEBEX.IceLink.Rtp
{
    internal class BandwidthEstimator
    {

        /// <summary>
        /// Serializes loss updates with ProcessBandwidthStats, which reads and then clears the
        /// smoothed loss values.
        /// </summary>
        object _BandwidthUpdateLock;

        /// <summary>
        /// Starts with a downstream estimate of -1, which counts as unset, so the first interval
        /// with received bytes seeds it from the measured rate.
        /// </summary>
        public BandwidthEstimator()
            : this(-1)
        {

        }

        /// <summary>
        /// Weight of the newest sample in every exponential smoothing here; with 0.5, a smoothed
        /// loss of 0.02 and a new sample of 0.06 give 0.04.
        /// </summary>
        private static float _SmoothingFactor = 0.5f;
        /// <summary>
        /// -1 means no sample yet: the first sample is taken as is, and ProcessBandwidthStats reads
        /// a negative loss as 0.
        /// </summary>
        private double _SmoothedUplinkPacketLoss = -1;
        private double _SmoothedDownlinkPacketLoss = -1;

        /// <summary>
        /// Rates measured over the last interval; -1 until an interval with a nonzero byte delta is
        /// processed.
        /// </summary>
        private long _ActualLatestUpstreamBitRate = -1;
        private long _ActualLatestDownstreamBitRate = -1;
        /// <summary>
        /// The rate formula multiplies by 1000, so scheduler time is treated as milliseconds.
        /// </summary>
        private long _LastBWStatsCollectionStartTimestamp = -1;

        /// <summary>
        /// An estimate of zero or less counts as unset and is replaced by the measured rate on the
        /// next interval with traffic.
        /// </summary>
        private long _EstimatedDownstreamBitrate = -1;
        private long _SmoothedUplinkBandwidthFromRemoteRemb = -1;
        private long _EstimatedUpstreamBitrate = -1;
        private static ILog _log = Log.GetLogger(typeof(BandwidthEstimator));

        public BandwidthEstimator(long initialEstimatedDownstreamBitrate)
        {
            _EstimatedDownstreamBitrate = initialEstimatedDownstreamBitrate;
            _BandwidthUpdateLock = new object();
            OctetsSentSinceLastBWStatsCollectionStart = 0;
            OctetsReceivedSinceLastBWStatsCollectionStart = 0;

        }

        /// <summary>
        /// Counter baselines at the interval start; ProcessBandwidthStats subtracts them from the
        /// current cumulative counters to get that interval's bytes.
        /// </summary>
        public long OctetsSentSinceLastBWStatsCollectionStart
        {
            get;
            set;
        }

        public long OctetsReceivedSinceLastBWStatsCollectionStart
        {
            get;
            set;
        }
        /// <summary>
        /// Gets the estimated downstream bitrate.
        /// </summary>
        /// <value>
        /// The estimated downstream bitrate.
        /// </value>
        /// <remarks>
        /// Estimated downstream bitrate in bits per second.
        /// </remarks>
        public long EstimatedDownstreamBitrate
        {
            get
            {
                return _EstimatedDownstreamBitrate;
            }
            private set
            {
                _EstimatedDownstreamBitrate = value;
                if (_log.IsVerboseEnabled)
                {
                    _log.Verbose(String.Format("RTP Bandwidth Estimator: Setting estimated downstream bitrate to {0} mbps.", (_EstimatedDownstreamBitrate/(1048576.0f)).ToString()));
                }
            }
        }

        /// <summary>
        /// Gets the estimated upstream bitrate.
        /// </summary>
        /// <value>
        /// The estimated upstream bitrate.
        /// </value>
        /// <remarks>
        /// Estimated upstream bitrate in bits per second.
        /// </remarks>
        public long EstimatedUpstreamBitrate
        {
            get
            {
                return _EstimatedUpstreamBitrate;
            }
            private set
            {
                _EstimatedUpstreamBitrate = value;
                if (_log.IsVerboseEnabled)
                {
                    _log.Verbose(String.Format("RTP Bandwidth Estimator: Setting estimated upstream bitrate to {0} mbps.", (_EstimatedUpstreamBitrate / (1048576.0f)).ToString()));
                }
            }
        }

        /// <summary>
        /// Opens an interval by storing the current time and the cumulative counters as baselines.
        /// It leaves estimates and smoothed loss unchanged.
        /// </summary>
        public void StartCollectingBWStats(long octetsSentRtp, long octetsReceivedRtp)
        {
            _LastBWStatsCollectionStartTimestamp = Scheduler.GetCurrentTime();

            if (_log.IsVerboseEnabled)
            {
                _log.Verbose(String.Format("RTP Bandwidth Estimator: Resuming bandwidth stats collection at {0}.", _LastBWStatsCollectionStartTimestamp.ToString()));
            }
            
            OctetsSentSinceLastBWStatsCollectionStart = octetsSentRtp;
            OctetsReceivedSinceLastBWStatsCollectionStart = octetsReceivedRtp;
        }

        /// <summary>
        /// local selects the uplink loss, otherwise the downlink loss; after a reset, the first
        /// sample replaces the -1 marker directly.
        /// </summary>
        public void UpdateLossBasedEstimatedAvailableBandwidth(double lossRatio, bool local)
        {
            lock(_BandwidthUpdateLock)
            {
                if(local)
                {
                    _SmoothedUplinkPacketLoss = (_SmoothedUplinkPacketLoss < 0) ? lossRatio : _SmoothedUplinkPacketLoss * (1 - _SmoothingFactor) + lossRatio * _SmoothingFactor;                    
                }
                else
                {
                    _SmoothedDownlinkPacketLoss = (_SmoothedDownlinkPacketLoss < 0) ? lossRatio : _SmoothedDownlinkPacketLoss * (1 - _SmoothingFactor) + lossRatio * _SmoothingFactor;
                }
            }
        }

        /// <summary>
        /// Each direction is logged only when its flag is set and verbose logging is enabled.
        /// </summary>
        private void LogBitrateParameters(long currentTime, long duration, double currentUpstreamPacketLoss, double currentDownstreamPacketLoss,
            bool logOutgoing, bool logIncoming)
        {
            var timeStr = currentTime.ToString();
            var durationStr = duration.ToString();
            var upstreamEstimateStr = EstimatedUpstreamBitrate.ToString();
            var actualUplinkBitrateStr = _ActualLatestUpstreamBitRate.ToString();
            var downstreamEstimateStr = EstimatedDownstreamBitrate.ToString();
            var actualDownlinkBitrateStr = _ActualLatestDownstreamBitRate.ToString();
            var currentUpstreamPacketLossStr = currentUpstreamPacketLoss.ToString();
            var currentDownstreamPacketLossStr = currentDownstreamPacketLoss.ToString();
            if (_log.IsVerboseEnabled)
            {
                if (logOutgoing)
                {
                    _log.Verbose(String.Format("RTP Bandwidth Estimator: Calculating upstream bitrate stats at {0}. Time interval: {1} ms, previous upstream bitrate estimate: {2} bps, actual upstream bitrate over the time interval: {3} bps, current packet loss ratio on upstream: {4}", timeStr, durationStr, upstreamEstimateStr, actualUplinkBitrateStr, currentUpstreamPacketLossStr));
                }

                if (logIncoming)
                {
                    _log.Verbose(String.Format("RTP Bandwidth Estimator: Calculating downstream bitrate stats at {0}. Time interval: {1} ms, previous downstream bitrate estimate: {2} bps, actual downstream bitrate over the time interval: {3} bps, current packet loss ratio on downstream: {4}", timeStr, durationStr, downstreamEstimateStr, actualDownlinkBitrateStr, currentDownstreamPacketLossStr));
                }
            }
        }

        /// <summary>
        /// Clears smoothed loss, measured rates and the REMB value so the next interval starts
        /// without old inputs. Estimates, the start timestamp and the octet baselines are kept;
        /// only StartCollectingBWStats moves the baselines.
        /// </summary>
        private void ResetBWStats()
        {
            if (_log.IsVerboseEnabled)
            {
                _log.Verbose(String.Format("RTP Bandwidth Estimator: Pausing bandwidth stats collection at {0}", Scheduler.GetCurrentTime().ToString()));
            }

            _SmoothedDownlinkPacketLoss = -1;
            _ActualLatestDownstreamBitRate = -1;
            _SmoothedUplinkPacketLoss = -1;
            _ActualLatestUpstreamBitRate = -1;
            _SmoothedUplinkBandwidthFromRemoteRemb = -1;
        }

        /// <summary>
        /// Takes the first value as is while the stored value is not positive, then averages; for
        /// example, 2,000,000 smoothed with 1,000,000 gives 1,500,000.
        /// </summary>
        public void ProcessUplinkBandwidthFromRemoteRemb(long br)
        {
           _SmoothedUplinkBandwidthFromRemoteRemb = (long)((_SmoothedUplinkBandwidthFromRemoteRemb <= 0) ? br : (br * _SmoothingFactor + _SmoothedUplinkBandwidthFromRemoteRemb * (1f - _SmoothingFactor)));
        }

        internal void ProcessBandwidthStats(long octetsSentRtp, long octetsReceivedRtp)
        {
            lock (_BandwidthUpdateLock)
            {
                long currentTime = Scheduler.GetCurrentTime();
                // A negative duration means time went backwards since StartCollectingBWStats and
                // throws.
                long duration = currentTime - _LastBWStatsCollectionStartTimestamp;
                bool logOutgoing = true;
                bool logIncoming = true;

                if (duration < 0)
                {
                    throw new Exception(String.Format("RTP Bandwidth Estimator: unexpected duration for bandwidth estimation. Current time: {0}, last estimate time: {1}, duration: {2}", currentTime.ToString(), _LastBWStatsCollectionStartTimestamp.ToString(), duration.ToString()));
                }

                long bytesSent = octetsSentRtp - OctetsSentSinceLastBWStatsCollectionStart;
                if (bytesSent > 0)
                {
                    // For example, 125,000 bytes over 1000 ms give 1000 * 125000 * 8 / 1000 =
                    // 1,000,000 bits per second.
                    _ActualLatestUpstreamBitRate = (1000 * bytesSent * 8) / duration; //bits per second
                }
                else if (bytesSent < 0)
                {
                    throw new Exception(String.Format("RTP Bandwidth Estimator: unexpected number of bytes sent. Octets sent: {0}, last octets sent: {1}, bytesSent: {2}", octetsSentRtp.ToString(), OctetsSentSinceLastBWStatsCollectionStart.ToString(), (bytesSent * 8).ToString()));
                }
                else
                {
                    // No bytes sent leaves the upstream estimate untouched, unless a REMB value
                    // below turns the flag back on.
                    logOutgoing = false;
                }

                long bytesRecv = octetsReceivedRtp - OctetsReceivedSinceLastBWStatsCollectionStart;
                if (bytesRecv > 0)
                {
                    _ActualLatestDownstreamBitRate = (1000 * bytesRecv * 8) / duration; //bits per second
                }
                else if (bytesRecv < 0)
                {
                    throw new Exception(String.Format("RTP Bandwidth Estimator: unexpected number of bytes received. Octets received: {0}, last octets received: {1}, bytesRecv: {2}", octetsReceivedRtp.ToString(), OctetsReceivedSinceLastBWStatsCollectionStart.ToString(), (bytesRecv * 8).ToString()));
                }
                else
                {
                    logIncoming = false;
                }

                // Unset loss counts as 0, which puts UpdateBR in its lowest band, so the estimate
                // grows by 5%.
                double upLinkPLR = (_SmoothedUplinkPacketLoss < 0) ? 0 : _SmoothedUplinkPacketLoss;
                double downLinkPLR = (_SmoothedDownlinkPacketLoss < 0) ? 0 : _SmoothedDownlinkPacketLoss;
                long newDownlinkBR = _ActualLatestDownstreamBitRate;
                long newUplinkBR = _ActualLatestUpstreamBitRate;

                // The first interval with traffic seeds an unset estimate with the measured rate,
                // which UpdateBR then adjusts in the same call.
                if (EstimatedUpstreamBitrate <= 0 && logOutgoing)
                {
                    EstimatedUpstreamBitrate = newUplinkBR;
                }

                if (EstimatedDownstreamBitrate <= 0 && logIncoming)
                {
                    EstimatedDownstreamBitrate = newDownlinkBR;
                }

                if (logOutgoing)
                {
                    newUplinkBR = UpdateBR(newUplinkBR, EstimatedUpstreamBitrate, upLinkPLR);
                }

                if (logIncoming)
                {
                    newDownlinkBR = UpdateBR(newDownlinkBR, EstimatedDownstreamBitrate, downLinkPLR);
                }

                // The REMB value caps the uplink: the smaller of the two is used, and REMB alone
                // is used when the loss-based value is not positive.
                var newUplinkBRMin = newUplinkBR;
                // avoid upward saturation induced by incorrect BWE
                if (_SmoothedUplinkBandwidthFromRemoteRemb > 0)
                {
                    if (newUplinkBRMin <= 0 || (_SmoothedUplinkBandwidthFromRemoteRemb < newUplinkBRMin))
                    {
                        newUplinkBRMin = _SmoothedUplinkBandwidthFromRemoteRemb;
                    }
                    
                    // Forces an upstream update, so with no bytes sent the estimate becomes the
                    // REMB value.
                    logOutgoing = true;
                }

                LogBitrateParameters(currentTime, duration, upLinkPLR, downLinkPLR, logOutgoing, logIncoming);

                if (logIncoming)
                {
                    EstimatedDownstreamBitrate = newDownlinkBR;
                }

                if (logOutgoing)
                {
                    EstimatedUpstreamBitrate = newUplinkBRMin;
                }

                // Smoothed inputs are cleared after every processed interval, so each interval
                // uses only the loss and REMB samples received since the last one.
                ResetBWStats();                
            }
                
        }

        /// <summary>
        /// Three loss bands: below 1%, the previous estimate grows 5%; from 1% to 5% inclusive, it
        /// is kept; above 5%, the measured rate is cut by half the loss ratio, so a ratio of 0.2 on
        /// 1,000,000 gives 900,000. Zero loss becomes 0.000001, which stays in the lowest band.
        /// </summary>
        private long UpdateBR(long calculatedBR, long previousBREstimate, double lossRatio)
        {
            double newBR = -1.0;
            if (lossRatio == 0)
            {
                lossRatio = 0.000001;
            }

            if (lossRatio < 0.01)
            {
                newBR = 1.05 * previousBREstimate;
            }
            else if (lossRatio >= 0.01 && lossRatio <= 0.05)
            {
                newBR = previousBREstimate;
            }
            else
            {
                newBR = (1 - 0.5 * lossRatio) * calculatedBR;
            }

            return (long)newBR;
        }
    }
}
