/*
 * Frame kinds are numbered from 1, so zero names no member.
 */
namespace VALMEBEX
{
	internal enum WebSocketFrameType
	{
		Unknown = 1,
		Continuation = 2,
		Text = 3,
		Binary = 4,
		Close = 5,
		Ping = 6,
		Pong = 7
	}
}
