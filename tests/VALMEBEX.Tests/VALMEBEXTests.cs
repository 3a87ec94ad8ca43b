using System;
using System.Linq;
using VALMEBEX.IceLink;
using VALMEBEX.IceLink.Sdp.Ice;
using Sdp = VALMEBEX.IceLink.Sdp;
using Stun = VALMEBEX.IceLink.Stun;
using Xunit;

namespace VALMEBEX.Tests {
    public class VALMEBEXTests {
        private const string Offer = "v=0\r\no=- 1234 2 IN IP4 127.0.0.1\r\ns=-\r\nt=0 0\r\na=group:BUNDLE 0\r\n"
            + "m=audio 9 UDP/TLS/RTP/SAVPF 111\r\nc=IN IP4 0.0.0.0\r\na=mid:0\r\na=ice-ufrag:abcd\r\na=ice-pwd:0123456789abcdefghijkl\r\n"
            + "a=candidate:1 1 udp 2130706431 127.0.0.1 5000 typ host\r\na=sendrecv\r\na=rtpmap:111 opus/48000/2\r\n";

        [Fact]
        public void SessionDescriptionAndCandidateRoundTripThroughJson() {
            var sd = SessionDescription.FromJson(new SessionDescription { Type = SessionDescriptionType.Offer, TieBreaker = "tb", SdpMessage = Sdp.Message.Parse(Offer) }.ToJson());
            Assert.True(sd.IsOffer);
            Assert.Equal("tb", sd.TieBreaker);
            Assert.Equal(1234, sd.SessionId);
            Assert.True(sd.HasAudio);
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
            buffer.Write8(buffer.Read8(24) ^ 1, 24);
            Assert.ThrowsAny<Exception>(() => Stun.Message.ReadFrom(buffer));
        }

        [Fact]
        public void RtpAndRtcpPacketsRoundTrip() {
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
            Assert.ThrowsAny<Exception>(() => License.SetKey("YOUR-ICELINK-LICENSE-KEY"));
            var e = Assert.ThrowsAny<Exception>(() => new Connection(new Stream[0]));
            Assert.Equal("Invalid license key.", e.Message);
        }
    }
}
