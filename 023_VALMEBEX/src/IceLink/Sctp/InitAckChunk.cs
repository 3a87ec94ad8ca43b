/*
 * Holds, builds and reads an SCTP INIT ACK chunk: five fixed fields after the 4-byte header, then
 * a run of type-length-value parameters. GetBytes writes the fixed fields, the state cookie, the
 * IPv4 addresses, the host name and the unrecognized parameter. ParseBytes reads the fixed fields
 * at offsets 4 to 19, then sends each parameter by its numeric type into the matching property. A
 * supported-extensions parameter also runs
 * UpdateSupportedFunctionalityFromTheListOfSupportedExtensions, which turns the listed chunk types
 * into partial reliability, reconfiguration and authentication settings. Parameters the parser
 * does not handle can be collected for reporting back to the sender.
 */
using System;
using System.Collections.Generic;
using System.Text;

namespace VALMEBEX.IceLink.Sctp
{
    internal class InitAckChunk : ControlChunk
    {
		public long InitiateTag { get; set; }
		public long AdvertisedReceiverWindowCredit { get; set; }
		public int NumberOfOutboundStreams { get; set; }
		public int NumberOfInboundStreams { get; set; }
		public long InitialTsn { get; set; }
		public IPv4ChunkParameter[] IPv4Addresses { get; set; }
		public HostNameAddressChunkParameter HostNameAddress { get; set; }
		public StateCookieChunkParameter StateCookieChunk { get; set; }
		public UnrecognizedParameterChunkParameter UnrecognizedParameter { get; set; }
		public AuthenticatedChunksParameters AuthenticatedChunksParameters { get; set; }
		public PartialReliabilitySupportParameters PartialReliabilityParameters { get; set; }
		public DynamicAddressReconfigurationSupportParameters DynamicAddressReconfigurationParameters { get; set; }
		/// <summary>
		/// Set only by ParseBytes from the supported-extensions parameter. It must be set before
		/// UpdateSupportedFunctionalityFromTheListOfSupportedExtensions runs, because that method
		/// reads its Length.
		/// </summary>
		public byte[] SupportedExtensionsChunks { get; private set; }
		/// <summary>
		/// Stays null unless ParseBytes found at least one parameter to report.
		/// </summary>
		public GenericChunkParameter[] UnrecognizedParametersThatNeedToBeReportedBackToSender { get; set; }


		/// <summary>
		/// The IPv4, extension and authentication properties start out null here; ParseBytes fills
		/// them in as parameters arrive.
		/// </summary>
		public InitAckChunk(long initiateTag, long advertisedReceiverWindowCredit, int numberOfOutboundStreams, int numberOfInboundStreams, long initialTsn, StateCookieChunkParameter stateCookie, HostNameAddressChunkParameter hostNameAddress, UnrecognizedParameterChunkParameter unrecognizedParameter)
            : base()
        {
            CanBundleWithDataAndSackChunks = false;
            Type = ChunkType.InitiationAck;

            InitiateTag = initiateTag;
            AdvertisedReceiverWindowCredit = advertisedReceiverWindowCredit;
            NumberOfOutboundStreams = numberOfOutboundStreams;
            NumberOfInboundStreams = numberOfInboundStreams;
            InitialTsn = initialTsn;
            StateCookieChunk = stateCookie;
            HostNameAddress = hostNameAddress;
            UnrecognizedParameter = unrecognizedParameter;

			Unrecognized = false;
		}

        public override byte[] GetBytes()
        {
            return GetBytes(this);
        }

        public static byte[] GetBytes(InitAckChunk chunk)
        {
            var bytes = new ByteCollection();

            // The layout written here must match the offsets ParseBytes reads. Bytes 0 to 3 hold
            // the header, the initiate tag starts at 4, the window credit at 8, outbound streams
            // at 12, inbound streams at 14, the initial TSN at 16, and parameters from 20.
            bytes.Add(chunk.Type);
            bytes.Add(0); // Extra bits are ignored

			// Parameters
			bytes.AddRange(Binary.ToBytes32(chunk.InitiateTag, false));
			bytes.AddRange(Binary.ToBytes32(chunk.AdvertisedReceiverWindowCredit, false));
			bytes.AddRange(Binary.ToBytes16(chunk.NumberOfOutboundStreams, false));
			bytes.AddRange(Binary.ToBytes16(chunk.NumberOfInboundStreams, false));
			bytes.AddRange(Binary.ToBytes32(chunk.InitialTsn, false));

			// The state cookie is written with no null check and always comes first among the
			// parameters. IPv4 addresses, host name and unrecognized parameter follow only when
			// set. The authentication, partial reliability and extension properties are not
			// written by this method.
			bytes.AddRange(chunk.StateCookieChunk.GetBytes());
			if (chunk.IPv4Addresses != null)
            {
                for (int i = 0; i < chunk.IPv4Addresses.Length; i++)
                {
                    bytes.AddRange(chunk.IPv4Addresses[i].GetBytes());
                }
            }
            if (chunk.HostNameAddress != null)
            {
                bytes.AddRange(chunk.HostNameAddress.GetBytes());
            }
            if (chunk.UnrecognizedParameter != null)
            {
                bytes.AddRange(chunk.UnrecognizedParameter.GetBytes());
            }

            // Update length
            bytes.InsertRange(2, Binary.ToBytes16(bytes.Count + 2, false));

            // The length inserted above counts itself. For example, 18 bytes of type, flags and
            // fixed fields plus a 12-byte cookie give a Count of 30, so 32 is written.
            return bytes.ToArray();
        }

        public static InitAckChunk ParseBytes(byte[] bytes, out int offsetPlus)
        {
            try
            {
                Log.Debug("SCTP manager received INIT_ACK chunk from the other party");

                // Length
                int length = Binary.FromBytes16(bytes, 2, false);

                // Chunk value
				long initiateTag = Binary.FromBytes32(bytes, 4, false);
				long advertisedReceiverWindowCredit = Binary.FromBytes32(bytes, 8, false);
				int numberOfOutboundStreams = Binary.FromBytes16(bytes, 12, false);
				int numberOfInboundStreams = Binary.FromBytes16(bytes, 14, false);
				long initialTsn = Binary.FromBytes32(bytes, 16, false);

                // When an unrecognized parameter asks that later ones be skipped, this flag turns
                // false. Every parameter after that, known type or not, then falls to the last
                // branch, where only its report flag is checked.
                bool processNextParams = true;
                var unrecognizedChunkParameterListToReportBackToSender = new List<GenericChunkParameter>();
                // The chunk starts with no cookie, host name or unrecognized parameter; the loop
                // below assigns any of them that appear.
                var initiationAck = new InitAckChunk(initiateTag, advertisedReceiverWindowCredit, numberOfOutboundStreams, numberOfInboundStreams, initialTsn, null, null, null);
                int offset = 20;
                while (offset < length)
                {
                    // Optional parameters
                    var thisChunkParameter = TlvParameter.ParseBytes(bytes, offset, out offsetPlus);
                    // A parameter that cannot be parsed makes the whole chunk fail with offsetPlus
                    // 0.
                    if (thisChunkParameter == null)
                    {
                        offsetPlus = 0;
                        return null;
                    }
                    if (thisChunkParameter.Type == 7 && processNextParams)
                    {
                        // State cookie
                        initiationAck.StateCookieChunk = (StateCookieChunkParameter)thisChunkParameter;
                    }
                    else if (thisChunkParameter.Type == 5 && processNextParams)
                    {
                        // IPv4
                        var ipv4 = new IPv4ChunkParameter[1];    // There can be more than one IP addresses
                        // Each IPv4 parameter grows the array by one and copies the earlier
                        // entries over, so addresses keep their arrival order. A third address
                        // produces a three-element array with the new one last.
                        if (initiationAck.IPv4Addresses != null)
                        {
                            ipv4 = new IPv4ChunkParameter[initiationAck.IPv4Addresses.Length + 1];
                            for (int i = 0; i < initiationAck.IPv4Addresses.Length; i++)
                            {
                                ipv4[i] = initiationAck.IPv4Addresses[i];
                            }
                        }
                        ipv4[ipv4.Length - 1] = (IPv4ChunkParameter)thisChunkParameter;
                        initiationAck.IPv4Addresses = ipv4;
                    }
                    else if (thisChunkParameter.Type == 8 && processNextParams)
                    {
                        // Unrecognized parameter
                        initiationAck.UnrecognizedParameter = (UnrecognizedParameterChunkParameter)thisChunkParameter;
                    }
                    else if (thisChunkParameter.Type == 11 && processNextParams)
                    {
                        // Host name
                        initiationAck.HostNameAddress = (HostNameAddressChunkParameter)thisChunkParameter;
                    }
                    else if (thisChunkParameter.Type == 49152 && processNextParams)
                    {
                        // Supported forward TSN feature
                        if (initiationAck.PartialReliabilityParameters == null)
                        {
                            // This parameter carries no further data. Its presence alone turns
                            // partial reliability on, creating the settings object if there is
                            // none yet.
                            initiationAck.PartialReliabilityParameters = new PartialReliabilitySupportParameters(true);
                        }
                        else
                        {
                            initiationAck.PartialReliabilityParameters.PartialReliabilitySupportedByThisEndpoint = true;
                        }
                    }
                    else if (thisChunkParameter.Type == 32776 && processNextParams)
                    {
                        // Supported extensions
                        var extension = (SupportedExtensionsChunkParameter)thisChunkParameter;
                        // The listed chunk types are stored first because the update method reads
                        // them from this property.
                        initiationAck.SupportedExtensionsChunks = extension.SupportedChunkExtensions;

                        initiationAck.UpdateSupportedFunctionalityFromTheListOfSupportedExtensions();

                    }
                    else if (thisChunkParameter.Type == 32770 && processNextParams)
                    {
                        // Random parameter (RANDOM)
                        if (initiationAck.AuthenticatedChunksParameters == null)
                        {
                            // RANDOM, HMAC-ALGO and CHUNKS each either create the authentication
                            // settings or set one field on the existing object. They can arrive in
                            // any order and still end up in one object marked as supported.
                            initiationAck.AuthenticatedChunksParameters = new AuthenticatedChunksParameters(true, ((RandomChunkParameter)thisChunkParameter).RandomNumber, null, null);
                        }
                        else
                        {
                            initiationAck.AuthenticatedChunksParameters.AuthenticatedChunksSupportedByThisEndpoint = true;
                            initiationAck.AuthenticatedChunksParameters.Random = ((RandomChunkParameter)thisChunkParameter).RandomNumber;
                        }
                    }
                    else if (thisChunkParameter.Type == 32772 && processNextParams)
                    {
                        // Requested HMAC algorithm parameter (HMAC-ALGO)
                        if (initiationAck.AuthenticatedChunksParameters == null)
                        {
                            initiationAck.AuthenticatedChunksParameters = new AuthenticatedChunksParameters(true, null, ((RequestedHmacAlgorithmChunkParameter)thisChunkParameter).HmacIdentifiers, null);
                        }
                        else
                        {
                            initiationAck.AuthenticatedChunksParameters.AuthenticatedChunksSupportedByThisEndpoint = true;
                            initiationAck.AuthenticatedChunksParameters.HmacIdentifiers = ((RequestedHmacAlgorithmChunkParameter)thisChunkParameter).HmacIdentifiers;
                        }
                    }
                    else if (thisChunkParameter.Type == 32771 && processNextParams)
                    {
                        // Chunk list parameter (CHUNKS)
                        var chunkType = ((ChunkListChunkParameter)thisChunkParameter);
                        // An empty chunk list is ignored and leaves the authentication settings
                        // untouched.
                        if (chunkType.ChunkList.Length > 0)
                        {
                            if (initiationAck.AuthenticatedChunksParameters == null)
                            {
                                initiationAck.AuthenticatedChunksParameters = new AuthenticatedChunksParameters(true, null, null, ((ChunkListChunkParameter)thisChunkParameter).ChunkList);
                            }
                            else
                            {
                                initiationAck.AuthenticatedChunksParameters.AuthenticatedChunksSupportedByThisEndpoint = true;
                                initiationAck.AuthenticatedChunksParameters.ChunksToBeAuthenticated = ((ChunkListChunkParameter)thisChunkParameter).ChunkList;
                            }
                        }
                    }
                    else
                    {
                        // Unhandled types land here. Both flags are read from the parameter
                        // itself, so one parameter can stop further processing, be reported, do
                        // both, or do neither.
                        if (thisChunkParameter.DoNotProcessFurtherParametersIfItIsNotRecognized)
                        {
                            processNextParams = false;
                        }
                        if (thisChunkParameter.ReportToSenderIfItIsNotRecognized)
                        {
                            unrecognizedChunkParameterListToReportBackToSender.Add(GenericChunkParameter.ToGenericParameter(thisChunkParameter));
                        }
                    }

                    // manual list of optional parameters
                    if (TlvParameter.IsInManualListOfUnrecognizedChunkParameterThatMustBeReported(thisChunkParameter.Type))
                    {
                        // This check runs for every parameter, whichever branch handled it, so
                        // types on the manual list are reported even when they were handled above.
                        var unknownChunkParameter = GenericChunkParameter.ToGenericParameter(thisChunkParameter);
                        unrecognizedChunkParameterListToReportBackToSender.Add(unknownChunkParameter);
                    }

                    // Advance by the size just parsed; the loop stops once offset reaches the
                    // declared length.
                    offset += offsetPlus;
                }

                // Store unknown chunk parameters that need to be reported back to the sender if the parameter 
                // is not recognized by this endpoint even if it is supported by RFC4960
                if (unrecognizedChunkParameterListToReportBackToSender.Count > 0)
                {
                    // The list is stored only when it is not empty; otherwise the property stays
                    // null.
                    initiationAck.UnrecognizedParametersThatNeedToBeReportedBackToSender = unrecognizedChunkParameterListToReportBackToSender.ToArray();
                }

                // On success offsetPlus is the end offset of the last parameter, counted from the
                // start of the chunk.
                offsetPlus = offset;

                return initiationAck;
            }
            catch (Exception)
            {
                // Any exception yields null with offsetPlus 0. This includes a cast that fails
                // because a parameter's type number does not match its parsed class, and a read
                // past the end of the array.
                offsetPlus = 0;
                return null;
            }
        }

		/// <summary>
		/// Walks SupportedExtensionsChunks and maps each chunk type onto a setting. FORWARD TSN
		/// turns on partial reliability and RE-CONFIG turns on the dynamic address reconfiguration
		/// settings. ASCONF, ASCONF ACK and AUTH are only tallied, and any other type is logged.
		/// The authentication settings are marked supported only when all three tallied types
		/// appear. An existing settings object is updated in place rather than replaced.
		/// </summary>
		private void UpdateSupportedFunctionalityFromTheListOfSupportedExtensions()
		{
			bool ASCONF = false, ASCONF_ACK = false, AUTH = false;

			for (int chunkType = 0; chunkType < SupportedExtensionsChunks.Length; chunkType++)
			{
				if (SupportedExtensionsChunks[chunkType] == ChunkType.ForwardCumulativeTSN)
				{
					if (PartialReliabilityParameters == null)
					{
						PartialReliabilityParameters = new PartialReliabilitySupportParameters(true);
					}
					else
					{
						PartialReliabilityParameters.PartialReliabilitySupportedByThisEndpoint = true;
					}
				}
				else if (SupportedExtensionsChunks[chunkType] == ChunkType.ReConfig)
				{
					if (DynamicAddressReconfigurationParameters == null)
					{
						DynamicAddressReconfigurationParameters = new DynamicAddressReconfigurationSupportParameters(true);
					}
					else
					{
						DynamicAddressReconfigurationParameters.DynamicAddressReconfigurationSupportedByThisEndpoint = true;
					}
				}
				else if (SupportedExtensionsChunks[chunkType] == ChunkType.AsConf)
				{
					ASCONF = true;
				}
				else if (SupportedExtensionsChunks[chunkType] == ChunkType.AsConfAck)
				{
					ASCONF_ACK = true;
				}
				else if (SupportedExtensionsChunks[chunkType] == ChunkType.Auth)
				{
					AUTH = true;
				}
				else
				{
					Log.Debug(String.Format("Remote party declared ability to send an unknow optional SCTP chunk: {0}", SupportedExtensionsChunks[chunkType].ToString()));
				}
			}

			// A list holding ASCONF and AUTH but no ASCONF ACK leaves
			// AuthenticatedChunksParameters as it was.
			if (ASCONF && ASCONF_ACK && AUTH)
			{
				if (AuthenticatedChunksParameters == null)
				{
					AuthenticatedChunksParameters = new AuthenticatedChunksParameters(true, null, null, null);
				}
				else
				{
					AuthenticatedChunksParameters.AuthenticatedChunksSupportedByThisEndpoint = true;
				}
			}
		}
	}
}
