using System;

namespace VALMEBEX.IceLink.Vp9
{
    /// <summary>
    /// Holds the VP9 payload descriptor fields for one packet. Only the first descriptor byte is
    /// ever generated; the other fields are filled in when parsing.
    /// </summary>
    internal class Packet
    {
        #region Properties

        public bool PictureIDPresent { get; set; }

        public bool InterPicturePredictedLayerFrame { get; set; }

        public bool LayerIndicesPresent { get; set; }

        public bool FlexibleMode { get; set; }

        public bool StartOfLayerFrame { get; set; }

        public bool EndOfLayerFrame { get; set; }

        public bool ScalabilityStructurePresent { get; set; }

        public bool ReservedBit
        {
            get
            {
                return false;
            }
        }

        public bool ExtendedPictureID { get; set; }

        public short PictureID { get; set; }

        public int FixedHeaderLength
        {
            get { return 1; }
        }

        /// <summary>
        /// Counts one byte for the picture ID and one more when it is extended. Layer indices and
        /// scalability data are not counted, so this matches only headers built by GenerateHeader.
        /// </summary>
        public int VariableHeaderLength
        {
            get
            {
                int length = (PictureIDPresent ? 1 : 0) +
                    (ExtendedPictureID ? 1 : 0);
                return length;
            }
        }

        public int HeaderLength
        {
            get { return FixedHeaderLength + VariableHeaderLength; }
        }

        /// <summary>
        /// The header is built once, on first access, and then cached. Flags changed after that
        /// first read do not reach the output.
        /// </summary>
        public DataBuffer Buffer
        {
            get
            {
                if (Header == null)
                    GenerateHeader();
                return Header.Append(Payload);
            }
        }

        public DataBuffer Header { get; private set; }

        public DataBuffer Payload { get; set; }

        #endregion

        #region Constructors

        public Packet()
        {

        }

        public Packet(DataBuffer payload, bool startOfLayerFrame)
        {
            //set properties
            Payload = payload;
            StartOfLayerFrame = startOfLayerFrame;
        }

        public Packet(DataBuffer payload, bool startOfPartition, byte partitionIndex)
            : this(payload, startOfPartition)
        {
        }

        #endregion

        #region Packetization

        /// <summary>
        /// Descriptor fields are read in network order, most significant bit first, so the
        /// little-endian flag is turned off before any read.
        /// </summary>
        public static Packet Wrap(DataBuffer packetBuffer)
        {
            var stream = new DataBufferStream(packetBuffer);
            stream.Buffer.LittleEndian = false;

            return ExtractV02(packetBuffer, stream);
        }

        /// <summary>
        /// Each optional section is consumed in descriptor order: picture ID, layer indices,
        /// reference diffs, then scalability structure. The payload starts wherever the stream
        /// stops, so skipping or misordering a read shifts the payload.
        /// </summary>
        private static Packet ExtractV02(DataBuffer packetBuffer, DataBufferStream stream)
        {
            var packet = new Packet();
            packet.PictureIDPresent = stream.Read1();
            packet.InterPicturePredictedLayerFrame = stream.Read1();
            packet.LayerIndicesPresent = stream.Read1();
            packet.FlexibleMode = stream.Read1();
            packet.StartOfLayerFrame = stream.Read1();
            packet.EndOfLayerFrame = stream.Read1();
            packet.ScalabilityStructurePresent = stream.Read1();
            // Reserved bit; it is read only to keep the stream aligned.
            stream.Read1();

            //picture ID
            if (packet.PictureIDPresent)
            {
                // The M bit picks the picture ID width: 15 bits when set, 7 bits otherwise. Either
                // way, the ID and its flag fill one or two whole bytes.
                packet.ExtendedPictureID = stream.Read1();
                if (packet.ExtendedPictureID)
                    packet.PictureID = (short)stream.Read15();
                else
                    packet.PictureID = (short)stream.Read7();
            }

            //layer indices
            if (packet.LayerIndicesPresent)
            {
                stream.Read3(); //TemporalLayerID
                stream.Read1(); //UpperLevelReferenceIndication
                stream.Read3(); //SpatialLayerID
                stream.Read1(); //InterLayerDependency

                //GeneralizedTrickPlayOperation
                //GeneralizedTemporalScalabilityMode
                if (!packet.FlexibleMode) //if flexible mode, nothing else, otherwise...
                    stream.Read8(); //ScalabilityManagementData =>
                                    //ReferenceIndices =>
                                    //LocalRealtiveFrameNumber
            }

            //inter-pic predicted layer frame dependency data
            if (packet.InterPicturePredictedLayerFrame && packet.FlexibleMode)
            {
                // Each reference diff byte ends with an N bit that says whether another diff byte
                // follows, so the loop runs until a byte has N clear.
                bool hasMore = false;
                do
                {
                    stream.Read7(); //PredictedDiffFrameNumber
                    hasMore = stream.Read1();
                } while (hasMore);
            }

            //scalability structure data
            if (packet.ScalabilityStructurePresent)
            {
                //NS plus one: N_s + 1 indicates the number of spatial layers present in the VP9 stream.
                int numSpatialLayers = stream.Read3() + 1;
                bool outputSpecsPresent = stream.Read1(); //Y
                bool pgPresent = stream.Read1(); //G

                // Non-zero reserved bits mean the structure does not match this layout. Parsing
                // stops with an exception instead of returning a payload at the wrong offset.
                if (stream.Read3() != 0) //reserved
                    throw new Exception("VP9 RTP Scalability Structure failed sanity check for spec version 02.");

                if (outputSpecsPresent)
                {
                    for (int i = 0; i < numSpatialLayers; i++)
                    {
                        //not used
                        stream.Read16(); //WidthInPixels
                        stream.Read16(); //HeightInPixels
                    }
                }

                if (pgPresent)
                {
                    // N_G can be zero, in which case no picture group entries follow.
                    int N_G = stream.Read8();
                    for (int g = 0; g < N_G; g++)
                    {
                        stream.Read3(); //T_G
                        stream.Read1(); //U_G
                        int R_G = stream.Read2();
                        // After T, U and R, the rest of the group byte is reserved and skipped.
                        stream.NextByte();

                        for (int r = 0; r < R_G; r++)
                        {
                            //not used
                            stream.Read8(); //TemporalReferenceOffsets
                        }
                    }
                }
            }

            // The payload is a view into the input buffer that starts right after the last
            // descriptor byte consumed.
            packet.Payload = packetBuffer.Subset(stream.Position);
            return packet;
        }

        /// <summary>
        /// Parses the older descriptor layout. The two layouts differ in the layer-index bytes and
        /// in the scalability structure header. Wrap only dispatches to ExtractV02.
        /// </summary>
        private static Packet ExtractV00(DataBuffer packetBuffer, DataBufferStream stream)
        {
            var packet = new Packet();
            packet.PictureIDPresent = stream.Read1();
            packet.InterPicturePredictedLayerFrame = stream.Read1();
            packet.LayerIndicesPresent = stream.Read1();
            packet.FlexibleMode = stream.Read1();
            packet.StartOfLayerFrame = stream.Read1();
            packet.EndOfLayerFrame = stream.Read1();
            packet.ScalabilityStructurePresent = stream.Read1();
            // Skips the eighth flag bit by moving on to the next byte.
            stream.NextByte();

            //picture ID
            if (packet.PictureIDPresent)
            {
                packet.ExtendedPictureID = stream.Read1();
                if (packet.ExtendedPictureID)
                    packet.PictureID = (short)stream.Read15();
                else
                    packet.PictureID = (short)stream.Read7();
            }

            //layer indices
            if (packet.LayerIndicesPresent)
            {
                if (packet.FlexibleMode)
                {	//| TID  |U|  SID  |D| - FlexibleMode = 1
                    stream.Read3(); //TemporalLayerID
                    stream.Read1(); //UpperLevelReferenceIndication
                    stream.Read3(); //SpatialLayerID
                    stream.Read1(); //InterLayerDependency
                }
                else
                {	//will be superset of flexible... | T |U| R |-|P| - FlexibleMode = 0
                    stream.Read8(); //TemporalLayerID... Switching...
                    stream.Read8(); //SpatialLayerID... Switching...
                }
            }

            //inter-pic predicted layer frame dependency data
            if (packet.InterPicturePredictedLayerFrame && packet.FlexibleMode)
            {
                bool hasMore = false;
                do
                {
                    stream.Read7(); //PredictedDiffFrameNumber
                    hasMore = stream.Read1();
                } while (hasMore);
            }

            //scalability structure data
            if (packet.ScalabilityStructurePresent)
            {
                //NS plus one: N_s + 1 indicates the number of spatial layers present in the VP9 stream.
                int numSpatialLayers = stream.Read3() + 1;
                bool outputSpecsPresent = stream.Read1(); //Y
                // Here the group count is a 4-bit field stored minus one, so at least one group is
                // always read (for example, a field value of 0 means 1 group).
                int numPictureGroups = stream.Read4() + 1;

                if (outputSpecsPresent)
                {
                    //N_s indicates the number of spatial layers.
                    //If the number of spatial layers is greater than 1, this is an advertisement that inter-layer prediction 
                    //might be used for the spatial layer frames (vs, simulcast).
                    for (int i = 0; i < numSpatialLayers; i++)
                    {
                        //not used
                        stream.Read16(); //WidthInPixels
                        stream.Read16(); //HeightInPixels
                    }
                }

                for (int g = 0; g < numPictureGroups; g++)
                {
                    stream.Read3(); //T_G
                    stream.Read1(); //U_G
                    int R_G = stream.Read2();
                    stream.NextByte();

                    for (int r = 0; r < R_G; r++)
                    {
                        //not used
                        stream.Read8(); //TemporalReferenceOffsets
                    }
                }
            }

            packet.Payload = packetBuffer.Subset(stream.Position);
            return packet;
        }

        #endregion

        #region Helpers

        /// <summary>
        /// Writes only the mandatory I|P|L|F|B|E|V|- byte. Because HeaderLength reserves bytes for
        /// a picture ID when one is flagged, those bytes stay zero.
        /// </summary>
        private void GenerateHeader()
        {
            //allocate header
            Header = DataBuffer.Allocate(HeaderLength);

            //| I |P|L|F|B|E|V|-| REQUIRED!
            Header.Write1(PictureIDPresent, 0, 0); //I
            Header.Write1(InterPicturePredictedLayerFrame, 0, 1); //P
            Header.Write1(LayerIndicesPresent, 0, 2); //L
            Header.Write1(FlexibleMode, 0, 3); //F
            Header.Write1(StartOfLayerFrame, 0, 4); //B
            Header.Write1(EndOfLayerFrame, 0, 5); //E
            Header.Write1(ScalabilityStructurePresent, 0, 6); //V
            Header.Write1(ReservedBit, 0, 7); //-
        }

        #endregion
    }
}
