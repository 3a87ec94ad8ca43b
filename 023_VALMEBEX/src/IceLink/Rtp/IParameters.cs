/*
 * Contract for the media identifiers of a session: remote and local synchronization sources as
 * long values, their RTP stream ids and repaired stream ids, and local contributing sources. Has
 * methods test membership, while Add, Update and Remove change the sets and each return a bool.
 * HasNegotiatedPayloadType checks a payload type number.
 */
namespace VALMEBEX.IceLink.Rtp {
	/// <summary>
	/// Represents a generic set of media parameters.
	/// </summary>
	internal interface IParameters {
		string CanonicalName {
			get;
		}

		long[] RemoteSynchronizationSources {
			get;
		}

		string[] RemoteRtpStreamIds {
			get;
		}

		string[] RemoteRepairedRtpStreamIds {
			get;
		}

		long[] LocalSynchronizationSources {
			get;
		}

		string[] LocalRtpStreamIds {
			get;
		}

		string[] LocalRepairedRtpStreamIds {
			get;
		}

		long[] LocalContributingSources {
			get;
		}

		bool HasRemoteSynchronizationSource(long remoteSynchronizationSource);

		bool HasRemoteRtpStreamId(string remoteRtpStreamId);

		bool HasRemoteRepairedRtpStreamId(string remoteRepairedRtpStreamId);

		bool HasLocalSynchronizationSource(long localSynchronizationSource);

		bool HasLocalRtpStreamId(string localRtpStreamId);

		bool HasLocalRepairedRtpStreamId(string localRepairedRtpStreamId);

		bool HasLocalContributingSource(long localContributingSource);

		/// <summary>
		/// A synchronization source is added or updated together with its stream id and repaired
		/// stream id in one call, while contributing sources carry only the number.
		/// </summary>
		bool AddRemoteSynchronizationSource(long remoteSynchronizationSource, string remoteRtpStreamId, string remoteRepairedRtpStreamId);

		bool AddLocalSynchronizationSource(long localSynchronizationSource, string localRtpStreamId, string localRepairedRtpStreamId);

		bool AddLocalContributingSource(long localContributingSource);

		bool UpdateRemoteSynchronizationSource(long remoteSynchronizationSource, string remoteRtpStreamId, string remoteRepairedRtpStreamId);

		bool UpdateLocalSynchronizationSource(long localSynchronizationSource, string localRtpStreamId, string localRepairedRtpStreamId);

		/// <summary>
		/// Removal takes only the source number, with no stream ids.
		/// </summary>
		bool RemoveRemoteSynchronizationSource(long remoteSynchronizationSource);

		bool RemoveLocalSynchronizationSource(long localSynchronizationSource);

		bool RemoveLocalContributingSource(long localContributingSource);

		bool HasNegotiatedPayloadType(int payloadType);
	}
}
