/*
 * WebSocket frame kinds, with Unknown at 1 and control frames last.
 */
namespace VALMEBEX.IceLink {
	internal enum WebSocketFrameType {
		Unknown = 1,
		
		Continuation = 2,
		
		Text = 3,
		
		Binary = 4,
		
		Close = 5,
		
		Ping = 6,
		
		Pong = 7
	}
}
