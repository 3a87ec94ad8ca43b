/*
 * Exercises the VALMEBEX IceLink library in three xunit classes: media and TURN handling; SDP,
 * STUN, RTP, Matroska, buffer and transport behaviour; and codec, SRTP and DTLS helpers. Public
 * types are used directly. Internal types and non-public members are reached by reflection through
 * the assembly that holds DataBuffer, so renaming one breaks these tests at run time, not at
 * build. Inputs are built in memory as byte arrays or in temporary files, and the WebSocket test
 * runs its own loopback server.
 */
using System;
using System.Linq;
using VALMEBEX.IceLink;
using VALMEBEX.IceLink.Sdp.Ice;
using Sdp = VALMEBEX.IceLink.Sdp;
using Stun = VALMEBEX.IceLink.Stun;
using Xunit;

namespace VALMEBEX.Tests {
    public class VALMEBEXMediaAndTurnTests {
        private static readonly System.Reflection.Assembly Library = typeof(DataBuffer).Assembly;

        // Stands in for a media source or sink and keeps the sink it is detached from.
        private class ElementProxy : System.Runtime.Remoting.Proxies.RealProxy {
            /// <summary>
            /// Set by Invoke to the argument of the last RemoveSink call made through the
            /// transparent proxy.
            /// </summary>
            public object RemovedSink;
            public ElementProxy(Type type) : base(type) { }
            /// <summary>
            /// Every call on the transparent proxy lands here, whichever member of the proxied
            /// interface is called.
            /// </summary>
            public override System.Runtime.Remoting.Messaging.IMessage Invoke(System.Runtime.Remoting.Messaging.IMessage msg) {
                var call = (System.Runtime.Remoting.Messaging.IMethodCallMessage)msg;
                if (call.MethodName == "RemoveSink") RemovedSink = call.GetArg(0);
                // RemoveSink gets a boxed true as its return value; any other call returns null.
                return new System.Runtime.Remoting.Messaging.ReturnMessage(call.MethodName == "RemoveSink" ? (object)true : null, null, 0, call.LogicalCallContext, call);
            }
        }

        /// <summary>
        /// The stream starts with a type 9 unit (the low five bits of 0x09), which packetizing
        /// drops. The units of types 7, 8 and 5 after it must still each become one SingleNal
        /// packet that holds the unit without its start code.
        /// </summary>
        [Fact]
        public void H264PacketizeKeepsUnitsAfterAnUnknownUnit() {
            var annexB = DataBuffer.Wrap(new byte[] { 0, 0, 0, 1, 0x09, 0xF0, 0, 0, 0, 1, 0x67, 0x42, 0, 0x1E, 0, 0, 0, 1, 0x68, 0xCE, 0x3C, 0x80, 0, 0, 0, 1, 0x65, 0x88, 0x84, 0x21 });
            var packets = IceLink.H264.Packet.Packetize(annexB, IceLink.H264.PacketizationMode.SingleNal);
            Assert.Equal(new[] { "67-42-00-1E", "68-CE-3C-80", "65-88-84-21" }, packets.Select(p => BitConverter.ToString(p.Buffer.ToArray())).ToArray());
            // A buffer that starts inside its array, as after the delimiter is trimmed, with 3-byte start codes.
            var subset = DataBuffer.Wrap(new byte[] { 0xFF, 0, 0, 1, 0x67, 0x42, 0, 0x1E, 0, 0, 1, 0x68, 0xCE, 0x3C, 0x80 }).Subset(1, 14);
            // Subset(1, 14) skips the 0xFF, so the units must be found relative to the buffer's
            // own start within its array, here with 3-byte start codes.
            packets = IceLink.H264.Packet.Packetize(subset, IceLink.H264.PacketizationMode.SingleNal);
            Assert.Equal(new[] { "67-42-00-1E", "68-CE-3C-80" }, packets.Select(p => BitConverter.ToString(p.Buffer.ToArray())).ToArray());
        }

        [Fact]
        public void RtpTwoByteHeaderExtensionReadsAbsSendTimeAndStreamId() {
            // The registry is built from default HeaderExtensionRegistryArgs and handed to the
            // non-public ParseBytes.
            var registry = Activator.CreateInstance(Library.GetType("VALMEBEX.IceLink.Rtp.HeaderExtensionRegistry"), Activator.CreateInstance(Library.GetType("VALMEBEX.IceLink.Rtp.HeaderExtensionRegistryArgs")));
            // Ids 1 (abs-send-time) and 3 (rtp-stream-id), each with an id byte and a length byte.
            var bytes = DataBuffer.Wrap(new byte[] { 0x10, 0, 0, 3, 1, 3, 0xAA, 0xBB, 0xCC, 3, 2, (byte)'h', (byte)'i', 0, 0, 0 });
            // The leading 0x10 0x00 marks two-byte elements, and the length 3 counts 32-bit words:
            // 5 bytes for id 1, 4 for id 3 and 3 zero bytes of padding make up the 12 bytes.
            var extension = Library.GetType("VALMEBEX.IceLink.Rtp.HeaderExtension").GetMethod("ParseBytes", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Static).Invoke(null, new[] { bytes, registry });
            Func<string, object> element = name => extension.GetType().GetProperty(name).GetValue(extension);
            // AbsSendTime24 is the three value bytes read big-endian: AA BB CC gives 0xAABBCC.
            Assert.Equal(0xAABBCC, element("AbsSendTime").GetType().GetProperty("AbsSendTime24").GetValue(element("AbsSendTime")));
            Assert.Equal("hi", element("SdesRtpStreamId").GetType().GetProperty("Text").GetValue(element("SdesRtpStreamId")));
        }

        /// <summary>
        /// Destroy must call RemoveSink on each added source, passing the sink the collection was
        /// built for; the proxy records what it was given.
        /// </summary>
        [Fact]
        public void MediaSourceCollectionDestroyDetachesSourcesFromItsSink() {
            var sink = (IVideoSink)new ElementProxy(typeof(IVideoSink)).GetTransparentProxy();
            var source = new ElementProxy(typeof(IVideoSource));
            var collection = new IVideoSourceCollection(sink);
            collection.Add((IVideoSource)source.GetTransparentProxy());
            collection.Destroy();
            Assert.Same(sink, source.RemovedSink);
        }

        /// <summary>
        /// A coordinate of -1 must come back as -1 after ToJson and FromJson, along with an
        /// ordinary value.
        /// </summary>
        [Fact]
        public void PointJsonKeepsMinusOne() {
            var point = Point.FromJson(new Point(-1, 5).ToJson());
            Assert.Equal(-1, point.X);
            Assert.Equal(5, point.Y);
        }

        /// <summary>
        /// Writing through one rectangle's Origin and Size must not reach Point.Empty, Size.Empty
        /// or another new Rectangle, so each Rectangle gets its own Origin and Size objects.
        /// </summary>
        [Fact]
        public void DefaultRectangleHasItsOwnOriginAndSize() {
            var rectangle = new Rectangle();
            rectangle.Origin.X = 5;
            rectangle.Size.Width = 7;
            Assert.Equal(0, Point.Empty.X);
            Assert.Equal(0, Size.Empty.Width);
            Assert.Equal(0, new Rectangle().X);
            Assert.Equal(0, new Rectangle().Width);
        }

        [Fact]
        public void ArrivalTimeFilterSmoothsTheSendOffsetAndKeepsTheBitrate() {
            // The true argument lets CreateInstance use the type's non-public constructor.
            var filter = Activator.CreateInstance(Library.GetType("VALMEBEX.IceLink.Rtp.ArrivalTimeFilter"), true);
            var smooth = filter.GetType().GetMethod("Smooth");
            // Each call passes 10, 10 + late and 10 to Smooth, so only the second argument carries
            // the delay; the test reads both parts of the returned pair.
            Func<int, Pair<long, long>> group = late => (Pair<long, long>)smooth.Invoke(filter, new object[] { 10, 10 + late, 10 });
            for (var i = 0; i < 3; i++) {
                Assert.Equal(1, group(0).Item1);
            }
            // One late group is mostly noise; a lasting delay is followed.
            Assert.Equal(0, group(5).Item2);
            // Three hundred more groups late by 5 bring Item2 to 4 or 5, while Item1 stays at 1,
            // the value that on-time groups give.
            Pair<long, long> last = null;
            for (var i = 0; i < 300; i++) {
                last = group(5);
            }
            Assert.Equal(1, last.Item1);
            Assert.InRange(last.Item2, 4, 5);
        }

        [Fact]
        public void SctpTransportStartsWithoutAlternativeInnerTransport() {
            var lockObject = new object();
            var scheduler = Activator.CreateInstance(Library.GetType("VALMEBEX.IceLink.Scheduler"), lockObject);
            var bundle = Activator.CreateInstance(Library.GetType("VALMEBEX.IceLink.BundleTransport"), new object[] { null, null });
            // The transport is built with a null fourth argument, and Start and Stop must then run
            // without throwing.
            var transport = Activator.CreateInstance(Library.GetType("VALMEBEX.IceLink.Sctp.Transport"), lockObject, scheduler, bundle, null, 65535, 65535, 5000L);
            transport.GetType().GetMethod("Start").Invoke(transport, null);
            transport.GetType().GetMethod("Stop").Invoke(transport, null);
            // Stop after a failure, which has already dropped the inner transport.
            transport = Activator.CreateInstance(Library.GetType("VALMEBEX.IceLink.Sctp.Transport"), lockObject, scheduler, bundle, null, 65535, 65535, 5000L);
            transport.GetType().GetMethod("Start").Invoke(transport, null);
            // CloseOnFailure is non-public. Calling it before Stop gives the failed-then-stopped
            // order, which must still end in the Closed state.
            transport.GetType().GetMethod("CloseOnFailure", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance).Invoke(transport, new object[] { new Exception("failure") });
            transport.GetType().GetMethod("Stop").Invoke(transport, null);
            Assert.Equal("Closed", transport.GetType().GetProperty("State").GetValue(transport).ToString());
        }

        [Fact]
        public void FileLogProviderWritesEachLineToTheFile() {
            // The log file sits in a directory named by a new GUID, which does not exist yet, so
            // the provider must create it.
            var path = System.IO.Path.Combine(System.IO.Path.GetTempPath(), Guid.NewGuid().ToString("N"), "log.txt");
            var provider = new FileLogProvider(path, LogLevel.Debug);
            provider.Log(new LogEvent(DateTime.UtcNow, "tag", "scope", LogLevel.Info, "line one", null, 1));
            // The file is checked right after Log returns, so the line must already be written,
            // and it is longer than the message text alone.
            Assert.True(new System.IO.FileInfo(path).Length > "line one".Length);
        }

        [Fact]
        public void TurnConnectionAttemptIndicationRoundTrips() {
            var indication = new Stun.Turn.ConnectionAttemptIndication();
            // The buffer is sized by GetLength, and ReadFrom must recognise the ConnectionAttempt
            // method and return the indication type.
            var buffer = DataBuffer.Allocate(indication.GetLength());
            indication.WriteTo(buffer);
            Assert.Equal(Stun.Message.ConnectionAttemptMethod, indication.Method);
            Assert.IsType<Stun.Turn.ConnectionAttemptIndication>(Stun.Message.ReadFrom(buffer));
        }
    }

    public class VALMEBEXTests {
        /// <summary>
        /// A minimal offer with one bundled audio section. Every line ends in CRLF, and
        /// SdpOfferParsesAndWritesBack needs ToString to reproduce this text exactly, including the
        /// line order.
        /// </summary>
        private const string Offer = "v=0\r\no=- 1234 2 IN IP4 127.0.0.1\r\ns=-\r\nt=0 0\r\na=group:BUNDLE 0\r\n"
            + "m=audio 9 UDP/TLS/RTP/SAVPF 111\r\nc=IN IP4 0.0.0.0\r\na=mid:0\r\na=ice-ufrag:abcd\r\na=ice-pwd:0123456789abcdefghijkl\r\n"
            + "a=candidate:1 1 udp 2130706431 127.0.0.1 5000 typ host\r\na=sendrecv\r\na=rtpmap:111 opus/48000/2\r\n";

        [Fact]
        public void SessionDescriptionAndCandidateRoundTripThroughJson() {
            // The session id 1234 comes from the o= line of the parsed SDP and must survive the
            // JSON round trip, along with Type and TieBreaker.
            var sd = SessionDescription.FromJson(new SessionDescription { Type = SessionDescriptionType.Offer, TieBreaker = "tb", SdpMessage = Sdp.Message.Parse(Offer) }.ToJson());
            Assert.True(sd.IsOffer);
            Assert.Equal("tb", sd.TieBreaker);
            Assert.Equal(1234, sd.SessionId);
            Assert.True(sd.HasAudio);
            // After the round trip only the media index and the candidate's address, port and type
            // are checked.
            var c = Candidate.FromJson(new Candidate { SdpMediaIndex = 2, SdpCandidateAttribute = new CandidateAttribute("7", 2130706431, "127.0.0.1", 5000, "host", 1) }.ToJson());
            Assert.Equal(2, c.SdpMediaIndex);
            Assert.Equal("127.0.0.1", c.SdpCandidateAttribute.ConnectionAddress);
            Assert.Equal(5000, c.SdpCandidateAttribute.Port);
            Assert.Equal("host", c.SdpCandidateAttribute.CandidateType);
        }

        [Fact]
        public void SdpOfferParsesAndWritesBack() {
            var m = Sdp.Message.Parse(Offer);
            Assert.Single(m.MediaDescriptions);
            Assert.NotNull(m.AudioDescription);
            // Writing back must give the same text, so no line may be reordered, added or dropped.
            Assert.Equal(Offer, m.ToString());
        }

        [Fact]
        public void StunBindingRequestEncodesAndDecodes() {
            var req = new Stun.BindingRequest();
            req.SetUsername(new Stun.UsernameAttribute("abcd:efgh"));
            req.SetFingerprint(new Stun.FingerprintAttribute());
            var buffer = DataBuffer.Allocate(req.GetLength());
            req.WriteTo(buffer);
            var read = Stun.Message.ReadFrom(buffer);
            Assert.IsType<Stun.BindingRequest>(read);
            Assert.Equal("abcd:efgh", read.GetUsername().Value);
            Assert.NotNull(read.GetFingerprint());
            Assert.True(read.TransactionId.SequenceEquals(req.TransactionId));
            // Byte 24 lies past the 20-byte STUN header, among the attributes; flipping its lowest
            // bit must make ReadFrom throw.
            buffer.Write8(buffer.Read8(24) ^ 1, 24);
            Assert.ThrowsAny<Exception>(() => Stun.Message.ReadFrom(buffer));
        }

        [Fact]
        public void RtpAndRtcpPacketsRoundTrip() {
            // 65535 is the largest 16-bit sequence number, 4000000000 exceeds Int32.MaxValue but
            // fits in 32 bits, and 0xDEADBEEF has its top bit set, so each field must stay
            // unsigned through Wrap.
            var rtp = new RtpPacket(DataBuffer.Wrap(new byte[] { 1, 2, 3 })) { Marker = true, PayloadType = 96, SequenceNumber = 65535, Timestamp = 4000000000, SynchronizationSource = 0xDEADBEEF };
            var back = RtpPacket.Wrap(DataBuffer.Wrap(rtp.Buffer.ToArray()));
            Assert.True(back.Marker);
            Assert.Equal(96, back.PayloadType);
            Assert.Equal(65535, back.SequenceNumber);
            Assert.Equal(4000000000, back.Timestamp);
            Assert.Equal(0xDEADBEEF, back.SynchronizationSource);
            Assert.Equal(new byte[] { 1, 2, 3 }, back.Payload.ToArray());
            var sr = new SRControlFrame(0x11223344, 0x0102030405060708, 90000, 10, 1000);
            var rr = new RRControlFrame(5, new ReportBlock(77, 0, 3, 100, 0, 0, 0));
            // The sender and receiver reports are joined into one compound buffer, and Parse must
            // return them in that order, each typed by its own header.
            var frames = MediaControlFrame.Parse(DataBuffer.Wrap(sr.DataBuffer.ToArray().Concat(rr.DataBuffer.ToArray()).ToArray()));
            var sr2 = Assert.IsType<SRControlFrame>(frames[0]);
            Assert.Equal(0x11223344, sr2.SynchronizationSource);
            Assert.Equal(0x0102030405060708, sr2.NtpTimestamp);
            Assert.Equal(90000, sr2.RtpTimestamp);
            Assert.Equal(1000, sr2.OctetCount);
            Assert.Equal(77, Assert.IsType<RRControlFrame>(frames[1]).ReportBlock.SynchronizationSource);
            Assert.Equal(3, ((RRControlFrame)frames[1]).ReportBlock.CumulativeNumberOfPacketsLost);
        }

        [Fact]
        public void ConnectionWithPlaceholderKeyIsRefused() {
            // The placeholder text is not a valid key, and without a valid key even building a
            // Connection with no streams throws with this message.
            Assert.ThrowsAny<Exception>(() => License.SetKey("YOUR-ICELINK-LICENSE-KEY"));
            var e = Assert.ThrowsAny<Exception>(() => new Connection(new Stream[0]));
            Assert.Equal("Invalid license key.", e.Message);
        }

        [Fact]
        public void BigEndianNarrowReadsDecodeTheBytesRead() {
            // 2 + 3 + 4 + 5 + 6 + 7 = 27 bytes, one run for each read width and each starting at
            // 1, so every read in order must return 1, 2, … up to its width, read big-endian.
            var bytes = new byte[] { 1, 2, 1, 2, 3, 1, 2, 3, 4, 1, 2, 3, 4, 5, 1, 2, 3, 4, 5, 6, 1, 2, 3, 4, 5, 6, 7 };
            var path = System.IO.Path.GetTempFileName();
            try {
                System.IO.File.WriteAllBytes(path, bytes);
                var file = new VALMEBEX.IceLink.FileStream(path);
                file.Open(FileStreamAccess.Read);
                var fs = new VALMEBEX.FileStream(file) { LittleEndian = false };
                Assert.Equal(0x0102, fs.Read16());
                Assert.Equal(0x010203, fs.Read24());
                Assert.Equal(0x01020304L, fs.Read32());
                Assert.Equal(0x0102030405L, fs.Read40());
                Assert.Equal(0x010203040506L, fs.Read48());
                Assert.Equal(0x01020304050607L, fs.Read56());
                // Position is reset so that FileAssistant reads the same 27 bytes through the same
                // opened file.
                file.Position = 0;
                var fa = new FileAssistant(file) { LittleEndian = false };
                Assert.Equal(0x0102, fa.Read16());
                Assert.Equal(0x010203, fa.Read24());
                Assert.Equal(0x01020304L, fa.Read32());
                Assert.Equal(0x0102030405L, fa.Read40());
                Assert.Equal(0x010203040506L, fa.Read48());
                Assert.Equal(0x01020304050607L, fa.Read56());
                file.Close();
            } finally {
                System.IO.File.Delete(path);
            }
        }

        [Fact]
        public void CircularBufferAvailableCountsAcrossTheWrap() {
            // In a buffer of 10 with latency 0, writing 8 and reading 6 leaves 2; the next 4 bytes
            // run past the end and wrap, giving 6 available.
            var buffer = new CircularBuffer(10, 0);
            buffer.Write(DataBuffer.Allocate(8));
            buffer.Read(6);
            buffer.Write(DataBuffer.Allocate(4));
            Assert.Equal(6, buffer.Available);
        }

        [Fact]
        public void DataBufferCloneKeepsRequestedByteOrderAndEqualityNeedsSameLength() {
            var buffer = DataBuffer.Wrap(new byte[] { 1, 2 });
            // Clone(true) reads the same two bytes little-endian as 0x0201, while the original
            // stays big-endian at 0x0102.
            Assert.Equal(0x0201, buffer.Clone(true).Read16(0));
            Assert.Equal(0x0102, buffer.Read16(0));
            var longer = DataBuffer.Wrap(new byte[] { 1, 2, 3 });
            // Buffers of different length are never equal, even when one starts with the other;
            // cutting the longer one to 2 bytes makes them equal.
            Assert.False(buffer.SequenceEquals(longer));
            Assert.False(buffer.SequenceEqualsConstantTime(longer));
            Assert.True(buffer.SequenceEquals(longer.Subset(0, 2)));
        }

        [Fact]
        public void DnsResolvesNameThatIsNoUriHost() {
            // The IPv6 literal ::1 is not a valid URI host without brackets, yet Resolve must
            // still return it within the 5-second wait.
            Assert.Contains("::1", VALMEBEX.IceLink.Dns.Resolve("::1").WaitForResult(5000));
        }

        [Fact]
        public void BitmapIsCopiedIntoBufferAtItsIndex() {
            var bitmap = new System.Drawing.Bitmap(2, 1, System.Drawing.Imaging.PixelFormat.Format24bppRgb);
            bitmap.SetPixel(0, 0, System.Drawing.Color.FromArgb(1, 2, 3));
            bitmap.SetPixel(1, 0, System.Drawing.Color.FromArgb(4, 5, 6));
            var data = Enumerable.Repeat((byte)0xEE, 10).ToArray();
            // The buffer starts at index 4 of data and holds 6 bytes, a stride of two 3-byte
            // pixels. The first four 0xEE bytes stay, and each pixel is written as blue, green,
            // red, so (1, 2, 3) becomes 3 2 1.
            ImageUtility.BitmapToBuffer(bitmap, new VideoBuffer(2, 1, DataBuffer.Wrap(data, 4, 6), VideoFormat.Bgr) { Stride = 6 });
            Assert.Equal(new byte[] { 0xEE, 0xEE, 0xEE, 0xEE, 3, 2, 1, 6, 5, 4 }, data);
        }

        [Fact]
        public void MatroskaBlockLacingIsTakenFromTheLacingBits() {
            var bytes = new VALMEBEX.IceLink.Matroska.SimpleBlock { TrackNumber = 1, Flags = VALMEBEX.IceLink.Matroska.SimpleBlockFlags.Discardable, Data = new byte[] { 7, 8, 9 } }.GetBytes();
            // The block ends with track number 1 as the one-byte size 0x81, a zero 16-bit
            // timecode, the flags byte 1 for Discardable, and then the data.
            Assert.Equal(new byte[] { 0x81, 0, 0, 1, 7, 8, 9 }, bytes.Skip(bytes.Length - 7).ToArray());
            // A keyframe with Xiph lacing is not written as if unlaced.
            Assert.ThrowsAny<Exception>(() => new VALMEBEX.IceLink.Matroska.SimpleBlock { TrackNumber = 1, Flags = 0x82, Data = new byte[] { 1, 7, 8, 9 } }.GetBytes());
        }

        [Fact]
        public void MatroskaSignedIntegersRoundTrip() {
            // The references include negative values and 0x100000000, which needs more than 32
            // bits, so signed integers of several widths must encode and decode.
            var group = new IceLink.Matroska.BlockGroup { Block = new IceLink.Matroska.Block { TrackNumber = 1, Data = new byte[] { 9 } }, ReferenceBlocks = new long[] { -1, 40, -200, 0x100000000 }, BlockDuration = 33 };
            var bytes = group.GetBytes();
            int offset;
            // ReadId moves offset past the BlockGroup id; ReadValue then returns the element's
            // contents, which the BlockGroup constructor parses.
            IceLink.Matroska.Element.ReadId(bytes, 0, out offset);
            var back = new IceLink.Matroska.BlockGroup(IceLink.Matroska.Element.ReadValue(bytes, offset, out offset));
            Assert.Equal(new long[] { -1, 40, -200, 0x100000000 }, back.ReferenceBlocks);
            Assert.Equal(33, back.BlockDuration);
        }

        [Fact]
        public void MatroskaClusterMergeRebasesBlockTimes() {
            var a = new IceLink.Matroska.Cluster { Timecode = 1000, SimpleBlocks = new[] { new IceLink.Matroska.SimpleBlock { Timecode = 0 }, new IceLink.Matroska.SimpleBlock { Timecode = 60 } },
                BlockGroups = new[] { new IceLink.Matroska.BlockGroup { Block = new IceLink.Matroska.Block { Timecode = 50 } } } };
            var b = new IceLink.Matroska.Cluster { Timecode = 1040, SimpleBlocks = new[] { new IceLink.Matroska.SimpleBlock { Timecode = 0 } },
                BlockGroups = new[] { new IceLink.Matroska.BlockGroup { Block = new IceLink.Matroska.Block { Timecode = 0 } } } };
            // Cluster b starts 40 after a's 1000, so its blocks at 0 become 40 in a. The merged
            // lists come out in timecode order: 0, 40, 60 and 40, 50.
            a.Merge(b);
            Assert.Equal(new[] { 0, 40, 60 }, a.SimpleBlocks.Select(x => x.Timecode).ToArray());
            Assert.Equal(new[] { 40, 50 }, a.BlockGroups.Select(x => x.Block.Timecode).ToArray());
        }

        [Fact]
        public void RtpPacketWrapSeparatesExtensionPayloadAndPadding() {
            // 0xB0 sets version 2 with the padding and extension bits. After the 12-byte header
            // come the BEDE extension of one 32-bit word (8 bytes), 3 payload bytes and 2 bytes of
            // padding, a count given by the final byte: 25 bytes in all.
            var bytes = new byte[] { 0xB0, 96, 0, 1, 0, 0, 0, 1, 0, 0, 0, 2, 0xBE, 0xDE, 0, 1, 0x10, 0xAA, 0, 0, 1, 2, 3, 0, 2 };
            var rtp = RtpPacket.Wrap(DataBuffer.Wrap(bytes));
            Assert.Equal(new byte[] { 0xBE, 0xDE, 0, 1, 0x10, 0xAA, 0, 0 }, rtp.HeaderExtension.ToArray());
            Assert.Equal(new byte[] { 1, 2, 3 }, rtp.Payload.ToArray());
            // Here the extension bit is set, but only 2 bytes of the extension header follow the
            // 12-byte header, so Wrap returns null.
            Assert.Null(RtpPacket.Wrap(DataBuffer.Wrap(new byte[] { 0x90, 96, 0, 1, 0, 0, 0, 1, 0, 0, 0, 2, 0xBE, 0xDE })));
        }

        [Fact]
        public void RtpPacketEditsKeepPayload() {
            var rtp = new RtpPacket(DataBuffer.Wrap(new byte[] { 7, 8, 9 }));
            // Adding a contributing source and an extension after construction grows the header,
            // and the rebuilt buffer must still carry the payload after them.
            rtp.ContributingSources = new long[] { 5 };
            rtp.HeaderExtension = DataBuffer.Wrap(new byte[] { 0xBE, 0xDE, 0, 1, 0x10, 0xAA, 0, 0 });
            var back = RtpPacket.Wrap(DataBuffer.Wrap(rtp.Buffer.ToArray()));
            Assert.Equal(new long[] { 5 }, back.ContributingSources);
            Assert.Equal(new byte[] { 0xBE, 0xDE, 0, 1, 0x10, 0xAA, 0, 0 }, back.HeaderExtension.ToArray());
            Assert.Equal(new byte[] { 7, 8, 9 }, back.Payload.ToArray());
        }

        [Fact]
        public void StunMessageAtOffsetHasSameIntegrityAndFingerprint() {
            var key = new byte[] { 1, 2, 3, 4 };
            var req = new Stun.BindingRequest();
            req.SetUsername(new Stun.UsernameAttribute("abcd:efgh"));
            req.SetMessageIntegrity(new Stun.MessageIntegrityAttribute(key));
            req.SetFingerprint(new Stun.FingerprintAttribute());
            var atStart = DataBuffer.Allocate(req.GetLength());
            req.WriteTo(atStart);
            var atOffset = DataBuffer.Allocate(req.GetLength() + 4);
            // Writing at offset 4 must produce the same bytes as writing at 0, so the integrity
            // and fingerprint cover the message alone and not the buffer from its start.
            req.WriteTo(atOffset, 4);
            Assert.Equal(atStart.ToArray(), atOffset.Subset(4).ToArray());
            var read = Stun.Message.ReadFrom(atOffset, 4);
            Assert.True(read.GetMessageIntegrity().IsValid(key));
        }

        [Fact]
        public void FormatParameterValueKeepsEqualsSigns() {
            // The sprop value holds a comma and trailing = signs, so each parameter must split at
            // its first = only.
            var fmtp = new Sdp.FormatParametersAttribute(96, "packetization-mode=1;sprop-parameter-sets=Z0IAHpWoKA9k,aM48gA==");
            Assert.Equal("Z0IAHpWoKA9k,aM48gA==", fmtp.GetFormatSpecificParameter("sprop-parameter-sets"));
            // Setting one parameter rewrites only its value and keeps the others in place.
            fmtp.SetFormatSpecificParameter("packetization-mode", "0");
            Assert.Equal("packetization-mode=0;sprop-parameter-sets=Z0IAHpWoKA9k,aM48gA==", fmtp.FormatSpecificParameters);
        }

        [Fact]
        public void TransportStatsReadsByteCountsAboveInt32() {
            // 5000000000 and 3000000000 both exceed Int32.MaxValue (2147483647), so reading the
            // JSON must keep them as 64-bit values.
            var stats = TransportStats.FromJson(new TransportStats { BytesSent = 5000000000, BytesReceived = 3000000000 }.ToJson());
            Assert.Equal(5000000000, stats.BytesSent);
            Assert.Equal(3000000000, stats.BytesReceived);
        }

        [Fact]
        public void TreeFindLeavesReportsOnlyLeaves() {
            var tree = new System.Collections.Generic.Dictionary<int, int[]> { { 1, new[] { 2, 3 } }, { 2, new[] { 4, 5 } } };
            var found = new System.Collections.Generic.List<int>();
            // Nodes without an entry give null children and count as leaves. The walk is
            // depth-first, so 4 and 5 under 2 come before 3.
            Utility.TreeFindLeaves(1, n => tree.ContainsKey(n) ? tree[n] : null, n => found.Add(n));
            Assert.Equal(new[] { 4, 5, 3 }, found.ToArray());
        }

        /// <summary>
        /// A loopback WebSocket server on a free port takes one connection and answers two text
        /// requests in the order received, appending !. The transfer must hand each reply to the
        /// callback of the request sent in that order.
        /// </summary>
        [Fact]
        public void WebSocketTransferAnswersEachPendingRequestInSendOrder() {
            var listener = new System.Net.Sockets.TcpListener(System.Net.IPAddress.Loopback, 0);
            listener.Start();
            var server = System.Threading.Tasks.Task.Run(() => {
                using (var client = listener.AcceptTcpClient()) {
                    var stream = client.GetStream();
                    var request = "";
                    while (!request.EndsWith("\r\n\r\n")) request += (char)stream.ReadByte();
                    // The handshake answer is the base64 SHA-1 of the client key joined with the
                    // fixed WebSocket GUID, as the protocol requires.
                    var key = System.Text.RegularExpressions.Regex.Match(request, "Sec-WebSocket-Key: *(\\S+)").Groups[1].Value;
                    var accept = Convert.ToBase64String(System.Security.Cryptography.SHA1.Create().ComputeHash(System.Text.Encoding.ASCII.GetBytes(key + "258EAFA5-E914-47DA-95CA-C5AB0DC85B11")));
                    var reply = System.Text.Encoding.ASCII.GetBytes("HTTP/1.1 101 Switching Protocols\r\nUpgrade: websocket\r\nConnection: Upgrade\r\nSec-WebSocket-Accept: " + accept + "\r\n\r\n");
                    stream.Write(reply, 0, reply.Length);
                    var texts = new string[2];
                    for (var n = 0; n < 2; n++) {
                        // The first byte (FIN and opcode) is skipped, and the length is taken from
                        // the low 7 bits, which only covers payloads under 126 bytes.
                        stream.ReadByte();
                        var length = stream.ReadByte() & 0x7F;
                        var frame = new byte[4 + length];
                        for (var read = 0; read < frame.Length; ) read += stream.Read(frame, read, frame.Length - read);
                        // Client frames are masked: the 4 mask bytes come before the payload, and
                        // each payload byte is XORed with mask byte i mod 4.
                        for (var i = 0; i < length; i++) frame[4 + i] ^= frame[i % 4];
                        texts[n] = System.Text.Encoding.UTF8.GetString(frame, 4, length);
                    }
                    foreach (var text in texts) {
                        // Server frames go unmasked: 0x81 marks a final text frame, and the length
                        // byte is the text plus the appended !.
                        var frame = new byte[] { 0x81, (byte)(text.Length + 1) }.Concat(System.Text.Encoding.UTF8.GetBytes(text + "!")).ToArray();
                        stream.Write(frame, 0, frame.Length);
                    }
                    // Holding the connection for a second gives the client time to read both
                    // replies before the socket closes.
                    System.Threading.Thread.Sleep(1000);
                }
            });
            try {
                var transfer = new WebSocketWebRequestTransfer("ws://127.0.0.1:" + ((System.Net.IPEndPoint)listener.LocalEndpoint).Port + "/") { HandshakeTimeout = 5000 };
                var opened = new System.Threading.ManualResetEvent(false);
                transfer.OnOpenSuccess = e => opened.Set();
                transfer.Open(new System.Collections.Specialized.NameValueCollection());
                // Requests are sent only after the open callback fires, so both go over an
                // established socket.
                Assert.True(opened.WaitOne(5000));
                var first = new System.Threading.Tasks.TaskCompletionSource<string>();
                var second = new System.Threading.Tasks.TaskCompletionSource<string>();
                transfer.SendAsync(new HttpRequestArgs { TextContent = "first", Timeout = 5000 }, r => first.TrySetResult(r.TextContent));
                transfer.SendAsync(new HttpRequestArgs { TextContent = "second", Timeout = 5000 }, r => second.TrySetResult(r.TextContent));
                Assert.True(first.Task.Wait(5000));
                Assert.Equal("first!", first.Task.Result);
                Assert.True(second.Task.Wait(5000));
                Assert.Equal("second!", second.Task.Result);
            } finally {
                listener.Stop();
            }
        }

        [Fact]
        public void Vp8AndVp9KeyFrameDimensionsReadScaleFromHighByte() {
            // Width 320 (0x0140) unscaled; height 240 (0x00F0) with scale code 1.
            var frame = DataBuffer.Wrap(new byte[] { 0, 0, 0, 0x9d, 0x01, 0x2a, 0x40, 0x01, 0xF0, 0x40 });
            // The height field reads 0x40F0 little-endian: its top two bits give scale code 1 and
            // its low 14 bits give 240, and the expected 480 is twice that. The width 0x0140 has
            // scale 0 and stays 320.
            Assert.Equal(320, IceLink.Vp8.Utility.DeriveWidth(frame));
            Assert.Equal(480, IceLink.Vp8.Utility.DeriveHeight(frame));
            Assert.Equal(320, IceLink.Vp9.Utility.DeriveWidth(frame));
            Assert.Equal(480, IceLink.Vp9.Utility.DeriveHeight(frame));
        }
    }

    public class VALMEBEXCodecAndSecurityTests {
        private static readonly System.Reflection.Assembly Library = typeof(DataBuffer).Assembly;

        [Fact]
        public void DeinterleaveReadsLengthBytesFromTheInputStart() {
            var output = new byte[4];
            // The bytes after the two 9s, 1 2 3 4, are split by position: the even places 1 and 3
            // come first, then the odd places 2 and 4.
            Binary.Deinterleave(new byte[] { 9, 9, 1, 2, 3, 4 }, 2, output, 0, 4, false);
            Assert.Equal(new byte[] { 1, 3, 2, 4 }, output);
        }

        [Fact]
        public void BinarySelfTestPasses() {
            // Binary.Test runs the library's own checks, and the test passes when it returns
            // without throwing.
            Binary.Test();
        }

        [Fact]
        public void RotatingAnUnpaddedFrameMatchesItsExactStride() {
            // A 3 by 2 frame: planar holds two 6-byte planes, and interleaved holds the same pairs
            // alternated.
            var planar = new byte[] { 1, 2, 3, 4, 5, 6, 11, 22, 33, 44, 55, 66 };
            var interleaved = new byte[] { 1, 11, 2, 22, 3, 33, 4, 44, 5, 55, 6, 66 };
            foreach (var rotation in new[] { 90, 270 }) {
                byte[] expected = new byte[12], actual = new byte[12];
                Binary.InterleaveTransform(planar, expected, 3, 2, 3, rotation);
                // A stride of 0 must give the same output as the exact stride 3, for both 90 and
                // 270 degrees.
                Binary.InterleaveTransform(planar, actual, 3, 2, 0, rotation);
                Assert.Equal(expected, actual);
                expected = new byte[12];
                actual = new byte[12];
                Binary.DeinterleaveTransform(interleaved, expected, 3, 2, 3, rotation);
                Binary.DeinterleaveTransform(interleaved, actual, 3, 2, 0, rotation);
                Assert.Equal(expected, actual);
            }
        }

        [Fact]
        public void AesCounterUsesTheSsrcOfEachCall() {
            var type = Library.GetType("VALMEBEX.IceLink.Aes.Counter");
            var encrypt = type.GetMethod("Encrypt", new[] { typeof(DataBuffer), typeof(long), typeof(long) });
            // Each run encrypts 16 bytes with the given ssrc and 1 as the last argument, and
            // returns the resulting bytes.
            Func<object, long, byte[]> run = (counter, ssrc) => ((DataBuffer)encrypt.Invoke(counter, new object[] { DataBuffer.Allocate(16), ssrc, 1L })).ToArray();
            var shared = Activator.CreateInstance(type, DataBuffer.Allocate(16), DataBuffer.Allocate(14));
            run(shared, 1111);
            // The shared counter first ran with 1111, so matching a fresh counter at 2222 shows
            // that nothing from the earlier ssrc is kept.
            Assert.Equal(run(Activator.CreateInstance(type, DataBuffer.Allocate(16), DataBuffer.Allocate(14)), 2222), run(shared, 2222));
        }

        [Fact]
        public void SrtpDecryptsWithTheRolloverCountWhoseTagMatched() {
            var type = Library.GetType("VALMEBEX.IceLink.Srtp.Context");
            var key = DataBuffer.Wrap(Enumerable.Range(1, 16).Select(i => (byte)i).ToArray());
            var salt = DataBuffer.Wrap(Enumerable.Range(40, 14).Select(i => (byte)i).ToArray());
            // The context takes the same key and salt for both directions, so one context can
            // decrypt what another encrypted.
            Func<object> context = () => Activator.CreateInstance(type, "SRTP_AES128_CM_HMAC_SHA1_80", key, salt, key, salt);
            Func<object, int, DataBuffer> encrypt = (c, sequence) => (DataBuffer)type.GetMethod("EncryptRtp").Invoke(c, new object[] { new RtpPacketHeader { PayloadType = 96, SequenceNumber = sequence, Timestamp = 1, SynchronizationSource = 1234 }, DataBuffer.Wrap(new byte[] { 1, 2, 3, 4, 5, 6, 7, 8 }) });
            Func<object, DataBuffer, byte[]> decrypt = (c, packet) => {
                var pair = type.GetMethod("DecryptRtp", new[] { typeof(DataBuffer) }).Invoke(c, new object[] { packet });
                return ((DataBuffer)pair.GetType().GetProperty("Payload").GetValue(pair)).ToArray();
            };
            // Both packets have roll-over count 0, each from a sender that starts at its sequence.
            var receiver = context();
            // The first packet sets the receiver's highest sequence to 40000; 40000 - 100 = 39900
            // exceeds 32768, half the 16-bit range, which is why the next packet is first taken as
            // wrapped.
            Assert.Equal(new byte[] { 1, 2, 3, 4, 5, 6, 7, 8 }, decrypt(receiver, encrypt(context(), 40000)));
            // The wrap guess gives roll-over count 1; only 0 authenticates.
            Assert.Equal(new byte[] { 1, 2, 3, 4, 5, 6, 7, 8 }, decrypt(receiver, encrypt(context(), 100)));
        }

        [Fact]
        public void CircularBufferStartsWithItsLatency() {
            // A new buffer reports its latency as available bytes: 4 in a buffer of 10.
            Assert.Equal(4, new CircularBuffer(10, 4).Available);
        }

        [Fact]
        public void DtlsClientOffersCbcSha256Suites() {
            // Created by reflection from the internal client type, with the first argument and the
            // last two null.
            var client = (Org.BouncyCastle.Crypto.Tls.TlsClient)Activator.CreateInstance(Library.GetType("VALMEBEX.IceLink.Dtls.Client"),
                null, new[] { DtlsCipherSuite.EcdheRsaAes128CbcSha256 }, DtlsProtocolVersion.Dtls12, new DtlsFingerprint(Fingerprint.Sha256Algorithm, "00"), null, null);
            // Asking for the one CBC SHA-256 suite must yield exactly its BouncyCastle code and
            // nothing more.
            Assert.Equal(new[] { Org.BouncyCastle.Crypto.Tls.CipherSuite.TLS_ECDHE_RSA_WITH_AES_128_CBC_SHA256 }, client.GetCipherSuites());
        }

        [Fact]
        public void DtlsClientAuthenticationHandsOnTheServerCertificate() {
            var certificate = DtlsCertificate.GenerateCertificate();
            var fingerprint = certificate.CalculateFingerprint(Fingerprint.Sha256Algorithm).Value;
            DtlsCertificate received = null;
            // The expected fingerprint is the generated certificate's own, and the callback stores
            // the certificate it is handed.
            var authentication = (Org.BouncyCastle.Crypto.Tls.TlsAuthentication)Activator.CreateInstance(Library.GetType("VALMEBEX.IceLink.Dtls.ClientAuthentication"),
                null, null, Fingerprint.Sha256Algorithm, fingerprint, new Action1<DtlsCertificate>(c => received = c));
            // The certificate's bytes are wrapped as a BouncyCastle chain of one, the form in
            // which the handshake delivers it.
            authentication.NotifyServerCertificate(new Org.BouncyCastle.Crypto.Tls.Certificate(new[] { Org.BouncyCastle.Asn1.X509.X509CertificateStructure.GetInstance(certificate.GetBytes()) }));
            Assert.Equal(fingerprint, received.CalculateFingerprint(Fingerprint.Sha256Algorithm).Value);
        }
    }
}
