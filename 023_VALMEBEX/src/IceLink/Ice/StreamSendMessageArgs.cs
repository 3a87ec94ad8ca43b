
/*
 * Builds send-message arguments either by copying an existing SendMessageArgs or from a request
 * and address, and both paths turn off server-reflexive candidate raising.
 */
namespace VALMEBEX.IceLink.Ice {
	internal class StreamSendMessageArgs : SendMessageArgs {

		//constructors
		public StreamSendMessageArgs(SendMessageArgs args) : base(args.Message, args.Address) {
			// The message and address go through the base constructor, and the remaining settings,
			// including the callbacks and cancellation flag, are copied here.
			RelayPassword = args.RelayPassword;
			CandidatePair = args.CandidatePair;
			TurnRelay = args.TurnRelay;
			OnResponse = args.OnResponse;
			OnFailure = args.OnFailure;
			Cancelled = args.Cancelled;

			RaiseServerReflexiveCandidates = false; //legacy; overriding default
		}
		public StreamSendMessageArgs(Stun.Message request, TransportAddress address) : base(request, address) {
			RaiseServerReflexiveCandidates = false; //legacy; overriding default
		}
	}
}
