/*
 * Builds and reads the SCTP INIT chunk: a fixed body holding the tag, receiver window, stream
 * counts and initial TSN, followed by optional TLV parameters. GetBytes writes the fixed fields
 * and then the parameters, and inserts the length last. ParseBytes reads the fixed fields, walks
 * the parameters, folds each known type into the typed properties and collects those that must be
 * reported back. The supported-extensions list connects the two: on send it is generated from the
 * partial reliability, authentication and address-reconfiguration flags, and on receive it is
 * decoded back into those same flags.
 */
using System;
using System.Collections.Generic;

namespace VALMEBEX.IceLink.Sctp
{
    internal class InitChunk : ControlChunk
    {
        public long InitiateTag { get; set; }
        public long AdvertisedReceiverWindowCredit { get; set; }
        public int NumberOfOutboundStreams { get; set; }
        public int NumberOfInboundStreams { get; set; }
        public long InitialTsn { get; set; }

        // recognized SCTP configuration parameters are parsed into the following objects (if defined)
        public IPv4ChunkParameter[] IPv4Addresses { get; set; }
        public CookiePreservativeChunkParameter SuggestedCookieLifeSpanIncrement { get; set; }
        public HostNameAddressChunkParameter HostNameAddress { get; set; }
        public SupportedAddressTypesChunkParameter SupportedAddressTypes { get; set; }
        public AuthenticatedChunksParameters AuthenticatedChunksParameters { get; set; }
        public PartialReliabilitySupportParameters PartialReliabilityParameters { get; set; }
        public DynamicAddressReconfigurationSupportParameters DynamicAddressReconfigurationParameters { get; set; }
        public Byte[] SupportedExtensionsChunks { get; private set; } //raw content of the optional "supported extensions" SCTP parameter, kept in addition to the more specific parameters above
        public GenericChunkParameter[] UnrecognizedParametersThatNeedToBeReportedBackToSender { get; set; } //unrecognized parameters that must be reported back to the sender

        /// <summary>
        /// Sets only the fixed fields. Every optional parameter property stays null until it is
        /// assigned or filled in by ParseBytes.
        /// </summary>
        public InitChunk(long initiateTag, long advertisedReceiverWindowCredit, int numberOfOutboundStreams, int numberOfInboundStreams, long initialTsn)
        {
            this.CanBundleWithDataAndSackChunks = false;
            this.Type = ChunkType.Initiation;
            InitiateTag = initiateTag;
            AdvertisedReceiverWindowCredit = advertisedReceiverWindowCredit;
            NumberOfOutboundStreams = numberOfOutboundStreams;
            NumberOfInboundStreams = numberOfInboundStreams;
            InitialTsn = initialTsn;
            Unrecognized = false;
        }

        /// <summary>
        /// IPv4Addresses and SupportedAddressTypes are not among these arguments, so they must be
        /// set through their properties before GetBytes if they are to be sent.
        /// </summary>
        public InitChunk(long initiateTag, long advertisedReceiverWindowCredit, int numberOfOutboundStreams, int numberOfInboundStreams, long initialTsn, PartialReliabilitySupportParameters partialReliabilityParameters, AuthenticatedChunksParameters authenticatedChunksParameters, DynamicAddressReconfigurationSupportParameters addressReconfigParameters, CookiePreservativeChunkParameter suggestedCookieLifeSpanIncrement, HostNameAddressChunkParameter hostNameAddress)
            : this(initiateTag, advertisedReceiverWindowCredit, numberOfOutboundStreams, numberOfInboundStreams, initialTsn)
        {
            SuggestedCookieLifeSpanIncrement = suggestedCookieLifeSpanIncrement;
            HostNameAddress = hostNameAddress;
            PartialReliabilityParameters = partialReliabilityParameters;
            AuthenticatedChunksParameters = authenticatedChunksParameters;
            DynamicAddressReconfigurationParameters = addressReconfigParameters;
            Unrecognized = false;
        }

        public override byte[] GetBytes()
        {
            return GetBytes(this);
        }

        /// <summary>
        /// Parameters are written in a fixed order: IPv4 addresses, cookie preservative, host name,
        /// supported address types, FORWARD-TSN support, supported extensions, then the three
        /// authentication parameters.
        /// </summary>
        public static byte[] GetBytes(InitChunk chunk)
        {
            ByteCollection sb = new ByteCollection();

            sb.Add(chunk.Type);
            sb.Add(0); //flags
            //value will be filled in below
            sb.AddRange(Binary.ToBytes32(chunk.InitiateTag, false));
            sb.AddRange(Binary.ToBytes32(chunk.AdvertisedReceiverWindowCredit, false));
            sb.AddRange(Binary.ToBytes16(chunk.NumberOfOutboundStreams, false));
            sb.AddRange(Binary.ToBytes16(chunk.NumberOfInboundStreams, false));
            sb.AddRange(Binary.ToBytes32(chunk.InitialTsn, false));

            //ADD OPTIONAL PARAMETERS
            if (chunk.IPv4Addresses != null)
            {
                // Each IPv4 entry becomes its own parameter, in array order.
                for (int i = 0; i < chunk.IPv4Addresses.Length; i++)
                {
                    sb.AddRange(chunk.IPv4Addresses[i].GetBytes());
                }
            }
            if (chunk.SuggestedCookieLifeSpanIncrement != null)
            {
                sb.AddRange(chunk.SuggestedCookieLifeSpanIncrement.GetBytes());
            }
            if (chunk.HostNameAddress != null)
            {
                sb.AddRange(chunk.HostNameAddress.GetBytes());
            }
            if (chunk.SupportedAddressTypes != null)
            {
                sb.AddRange(chunk.SupportedAddressTypes.GetBytes());
            }
            if (chunk.PartialReliabilityParameters != null && chunk.PartialReliabilityParameters.PartialReliabilitySupportedByThisEndpoint) //standard SCTP requirement to declare PR support if it is declared in the SUPPORTED_EXTENSIONS parameter
            {
                sb.AddRange(new ForwardTsnSupportedChunkParameter().GetBytes());
            }
            // The raw SupportedExtensionsChunks from parsing is never written. The list is rebuilt
            // from the flags each time, and the parameter is left out entirely when that list is
            // empty.
            Byte[] optionalExtensions = chunk.GenerateAdditionalSupportedExtensions();
            if (optionalExtensions.Length > 0)
            {
                sb.AddRange(new SupportedExtensionsChunkParameter(optionalExtensions).GetBytes());
            }
            // standard SCTP requirement to declare support of chunk types in the RANDOM, REQ_HMAC and CHUNK_LIST parameters if they are declared in the SUPPORTED_EXTENSIONS parameter
            if (chunk.AuthenticatedChunksParameters != null && chunk.AuthenticatedChunksParameters.AuthenticatedChunksSupportedByThisEndpoint && chunk.AuthenticatedChunksParameters.HmacIdentifiers != null && chunk.AuthenticatedChunksParameters.HmacIdentifiers.Length > 0 && chunk.AuthenticatedChunksParameters.ChunksToBeAuthenticated != null && chunk.AuthenticatedChunksParameters.ChunksToBeAuthenticated.Length > 0)
            {
                // RANDOM, REQ_HMAC and CHUNK_LIST are written together only when the auth flag is
                // set and both the HMAC identifiers and the chunk list are non-empty; otherwise
                // none of the three is written.
                sb.AddRange(new RandomChunkParameter(chunk.AuthenticatedChunksParameters.Random).GetBytes());
                sb.AddRange(new RequestedHmacAlgorithmChunkParameter(chunk.AuthenticatedChunksParameters.HmacIdentifiers).GetBytes());
                sb.AddRange(new ChunkListChunkParameter(chunk.AuthenticatedChunksParameters.ChunksToBeAuthenticated).GetBytes());
            }

            // The length is inserted after the flags and counts its own 2 bytes. With no optional
            // parameters, for example, the collection holds 18 bytes, so the length field becomes
            // 20.
            sb.InsertRange(2, Binary.ToBytes16(sb.Count + 2, false));

            return sb.ToArray();
        }

        /// <summary>
        /// Expects bytes to begin at the chunk's type byte, because every offset below is absolute.
        /// Through offsetPlus it tells the caller how far to advance, and it returns 0 together
        /// with null on failure.
        /// </summary>
        public static InitChunk ParseBytes(byte[] bytes, out int offsetPlus)
        {
            try
            {
                Log.Debug("SCTP manager received INIT chunk from the other party");
                // The length is at offset 2, the tag at 4, the receiver window at 8, the outbound
                // and inbound stream counts at 12 and 14, and the TSN at 16. Together these
                // account for the 20-byte fixed header.
                int chunkLength = Binary.FromBytes16(bytes, 2, false);
                long initiateTag = Binary.FromBytes32(bytes, 4, false);
                long advertisedReceiverWindowCredit = Binary.FromBytes32(bytes, 8, false);
                int numberOfOutboundStreams = Binary.FromBytes16(bytes, 12, false);
                int numberOfInboundStreams = Binary.FromBytes16(bytes, 14, false);
                long initialTsn = Binary.FromBytes32(bytes, 16, false);
                List<GenericChunkParameter> unrecognizedParametersThatNeedToBeReported = new List<GenericChunkParameter>();
                // Cleared when an unrecognized parameter asks that processing stop. Every
                // recognized branch below also tests this flag.
                bool stopParsingIfParameterIsNotRecognized = true;
                InitChunk result = new InitChunk(initiateTag, advertisedReceiverWindowCredit, numberOfOutboundStreams, numberOfInboundStreams, initialTsn);

                //OPTIONAL PARAMETERS
                int start = 20;
                for (; start < chunkLength; start += offsetPlus)
                {
                    // offsetPlus is the size of this parameter and moves start forward for the
                    // next pass of the loop.
                    TlvParameter parameter = TlvParameter.ParseBytes(bytes, start, out offsetPlus);
                    if (parameter == null)
                    {
                        // A single unreadable parameter makes the whole chunk unreadable.
                        offsetPlus = 0;
                        return null;
                    }
                    // A parameter of this type takes none of the branches, so it is not stored and
                    // not reported by the final else. The manual-list check further down still
                    // runs for it.
                    if (parameter.Type == 32773)
                    {
                    }
                    else if (parameter.Type == ChunkParameterType.IPv4 & stopParsingIfParameterIsNotRecognized)
                    {
                        //need to construct new array because we don't know how many IPv4 we will have beforehand
                        IPv4ChunkParameter[] newArray;
                        // The array grows by one and the old entries are copied over, so the
                        // addresses keep their order of arrival.
                        if (result.IPv4Addresses != null)
                        {
                            newArray = new IPv4ChunkParameter[result.IPv4Addresses.Length + 1];
                            for (int i = 0; i < result.IPv4Addresses.Length; i++)
                            {
                                newArray[i] = result.IPv4Addresses[i];
                            }
                        }
                        else
                        {
                            newArray = new IPv4ChunkParameter[1];
                        }
                        newArray[newArray.Length - 1] = (IPv4ChunkParameter)parameter;
                        result.IPv4Addresses = newArray;
                    }
                    else if (parameter.Type == ChunkParameterType.CookiePreservative & stopParsingIfParameterIsNotRecognized)
                    {
                        result.SuggestedCookieLifeSpanIncrement = (CookiePreservativeChunkParameter)parameter;
                    }
                    else if (parameter.Type == ChunkParameterType.HostNameAddress & stopParsingIfParameterIsNotRecognized)
                    {
                        result.HostNameAddress = (HostNameAddressChunkParameter)parameter;
                    }
                    else if (parameter.Type == ChunkParameterType.SupportedAddressTypes & stopParsingIfParameterIsNotRecognized)
                    {
                        result.SupportedAddressTypes = (SupportedAddressTypesChunkParameter)parameter;
                    }
                    else if (parameter.Type == ChunkParameterType.ForwardTsnSupported & stopParsingIfParameterIsNotRecognized)
                    {
                        // FORWARD-TSN support either creates the partial reliability object or
                        // turns on the flag of the one that a SUPPORTED_EXTENSIONS list already
                        // created.
                        if (result.PartialReliabilityParameters == null)
                        {
                            result.PartialReliabilityParameters = new PartialReliabilitySupportParameters(true);
                        }
                        else
                        {
                            result.PartialReliabilityParameters.PartialReliabilitySupportedByThisEndpoint = true;
                        }
                    }
                    else if (parameter.Type == ChunkParameterType.SupportedExtensions & stopParsingIfParameterIsNotRecognized)
                    {
                        result.SupportedExtensionsChunks = ((SupportedExtensionsChunkParameter)parameter).SupportedChunkExtensions;
                        //Above is member variable for overall catch all (for future modifiability); but it is better to use the distinct parameters below for clarity and convenience
                        result.UpdateSupportedFunctionalityFromTheListOfSupportedExtensions();
                    }
                    else if (parameter.Type == ChunkParameterType.Random & stopParsingIfParameterIsNotRecognized)
                    {
                        // The three authentication parameters may arrive in any order. The first
                        // one creates the object with only its own field filled in, and later ones
                        // fill in theirs and set the support flag again.
                        if (result.AuthenticatedChunksParameters == null)
                        {
                            result.AuthenticatedChunksParameters = new AuthenticatedChunksParameters(true, ((RandomChunkParameter)parameter).RandomNumber, null, null);
                        }
                        else
                        {
                            result.AuthenticatedChunksParameters.AuthenticatedChunksSupportedByThisEndpoint = true;
                            result.AuthenticatedChunksParameters.Random = ((RandomChunkParameter)parameter).RandomNumber;
                        }
                    }
                    else if (parameter.Type == ChunkParameterType.RequestedHmacIdentifiers & stopParsingIfParameterIsNotRecognized)
                    {
                        if (result.AuthenticatedChunksParameters == null)
                        {
                            result.AuthenticatedChunksParameters = new AuthenticatedChunksParameters(true, null, ((RequestedHmacAlgorithmChunkParameter)parameter).HmacIdentifiers, null);
                        }
                        else
                        {
                            result.AuthenticatedChunksParameters.AuthenticatedChunksSupportedByThisEndpoint = true;
                            result.AuthenticatedChunksParameters.HmacIdentifiers = ((RequestedHmacAlgorithmChunkParameter)parameter).HmacIdentifiers;
                        }
                    }
                    else if (parameter.Type == ChunkParameterType.ChunkList & stopParsingIfParameterIsNotRecognized)
                    {
                        //A 'CHUNK LIST' parameter of length zero is ignored
                        if (((ChunkListChunkParameter)parameter).ChunkList.Length > 0)
                        {
                            if (result.AuthenticatedChunksParameters == null)
                            {
                                result.AuthenticatedChunksParameters = new AuthenticatedChunksParameters(true, null, null, ((ChunkListChunkParameter)parameter).ChunkList);
                            }
                            else
                            {
                                result.AuthenticatedChunksParameters.AuthenticatedChunksSupportedByThisEndpoint = true;
                                result.AuthenticatedChunksParameters.ChunksToBeAuthenticated = ((ChunkListChunkParameter)parameter).ChunkList;
                            }
                        }
                    }
                    else
                    {
                        // The two flags are read from the unrecognized parameter itself. One stops
                        // the recognition of later parameters, and the other queues this one to be
                        // reported.
                        if (parameter.DoNotProcessFurtherParametersIfItIsNotRecognized)
                        {
                            stopParsingIfParameterIsNotRecognized = false;
                        }
                        if (parameter.ReportToSenderIfItIsNotRecognized)
                        {
                            unrecognizedParametersThatNeedToBeReported.Add(GenericChunkParameter.ToGenericParameter(parameter));
                        }
                    }

                    // Runs for every parameter, independent of the branch taken above.
                    if (TlvParameter.IsInManualListOfUnrecognizedChunkParameterThatMustBeReported(parameter.Type))
                    {
                        GenericChunkParameter unknown = GenericChunkParameter.ToGenericParameter(parameter);
                        unrecognizedParametersThatNeedToBeReported.Add(unknown);
                    }
                }
                // The property stays null unless at least one parameter is queued.
                if (unrecognizedParametersThatNeedToBeReported.Count > 0)
                {
                    result.UnrecognizedParametersThatNeedToBeReportedBackToSender = unrecognizedParametersThatNeedToBeReported.ToArray();
                }
                // start now marks the end of the last parameter read. With no parameters it stays
                // 20.
                offsetPlus = start;
                return result;
            }
            catch (Exception)
            {
                // Any exception, such as an index out of range on a short buffer or a failed cast,
                // ends here, and offsetPlus is reset to 0.
                Log.Error("Failed to process an incoming SCTP INIT chunk");
                offsetPlus = 0;
                return null;
            }
        }
        
#region Private Methods

        /// <summary>
        /// Generates the list of optional chunk types supported by this endpoint, to be wrapped in the supported extensions parameter of INIT or INIT-ACK chunks.
        /// </summary>
        private Byte[] GenerateAdditionalSupportedExtensions()
        {
            // One chunk-type byte is added per enabled feature, in the order FORWARD-TSN, AUTH,
            // then ASCONF, ASCONF-ACK and RE-CONFIG.
            ByteCollection sb = new ByteCollection();
            if (PartialReliabilityParameters != null && PartialReliabilityParameters.PartialReliabilitySupportedByThisEndpoint)
            {
                sb.Add(ChunkType.ForwardCumulativeTSN);
            }
            if (AuthenticatedChunksParameters != null && AuthenticatedChunksParameters.AuthenticatedChunksSupportedByThisEndpoint)
            {
                sb.Add(ChunkType.Auth);
            }
            if (DynamicAddressReconfigurationParameters != null && DynamicAddressReconfigurationParameters.DynamicAddressReconfigurationSupportedByThisEndpoint)
            {
                // The check applies only when an authentication object exists with its flag off.
                // If that object is null, the reconfiguration types are still added.
                if (AuthenticatedChunksParameters != null && !AuthenticatedChunksParameters.AuthenticatedChunksSupportedByThisEndpoint) //standard SCTP requirement - dynamic address reconfiguration needs authenticated chunks
                {
                    Log.Warn("For SCTP dynamic address reconfiguration to work, SCTP authenticated chunks must be supported");
                    // Returning an empty array also drops the FORWARD-TSN and AUTH bytes collected
                    // so far, so GetBytes writes no supported-extensions parameter at all.
                    return new Byte[] { };
                }
                sb.Add(ChunkType.AsConf);
                sb.Add(ChunkType.AsConfAck);
                sb.Add(ChunkType.ReConfig);
            }
            return sb.ToArray();
        }

        /// <summary>
        /// Assumes that the Supported Extensions Member Variable is set. Takes what is in it and sets more specific member variables that are later used for program logic.
        /// </summary>
        private void UpdateSupportedFunctionalityFromTheListOfSupportedExtensions()
        {
            // ASCONF, ASCONF-ACK and AUTH are only noted during the loop. They take effect
            // together after it.
            Boolean enableAddIpAsCan = false; //Address Configuration Change (ADD-IP)
            Boolean enableAddIpAsCanAck = false; //Address Configuration Change Ack (ADD-IP)
            Boolean enableAuthSupport = false; //Authentication chunk for SCTP
            // Flags are only ever turned on here and never cleared, so a second
            // SUPPORTED_EXTENSIONS parameter adds to the first.
            for (int i = 0; i < SupportedExtensionsChunks.Length; i++)
            {
                if (SupportedExtensionsChunks[i] == ChunkType.ForwardCumulativeTSN)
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
                else if (SupportedExtensionsChunks[i] == ChunkType.ReConfig)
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
                else if (SupportedExtensionsChunks[i] == ChunkType.AsConf) //Dynamic Address Reconfiguration Chunk (ADD-IP part 1)
                {
                    enableAddIpAsCan = true;
                }
                else if (SupportedExtensionsChunks[i] == ChunkType.AsConfAck) //Dynamic Address Reconfiguration Chunk (ADD-IP part 2)
                {
                    enableAddIpAsCanAck = true;
                }
                else if (SupportedExtensionsChunks[i] == ChunkType.Auth)
                {
                    enableAuthSupport = true;
                }
                else
                {
                    Log.Debug(string.Format("Remote party declared ability to send an unknow optional SCTP chunk: {0}", SupportedExtensionsChunks[i].ToString()));
                }
            }
            // Authentication support is set only when all three types are listed. A list holding
            // AUTH alone, for example, leaves it unchanged.
            if (enableAddIpAsCan && enableAddIpAsCanAck && enableAuthSupport)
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

#endregion
    }
}
