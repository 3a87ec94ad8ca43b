/*
 * Kinds of stat control frame; only FrameDecoded is defined, with value 1.
 */
namespace VALMEBEX.IceLink {
	internal enum StatControlFrameType {
		FrameDecoded = 1
	}
}
