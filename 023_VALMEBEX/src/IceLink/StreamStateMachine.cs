/*
 * Defines the legal stream state changes from New, registered with the base StateMachine; the
 * graph is the same as for connections. A stream moves New, Initializing, Connecting, Connected
 * and can branch to Closing or Failing before it ends.
 */
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Represents an internal class used for managing stream states.
    /// </summary>
    [ComVisible(true)]
    public class StreamStateMachine : StateMachine<StreamState>
    {
        /// <summary>
        /// Creates a new stream state machine.
        /// </summary>
        public StreamStateMachine()
            : base(StreamState.New)
        {
            // Each pre-connected state can also go to Failing or Closing, so setup can stop at any
            // step.
            AddTransition(StreamState.New, StreamState.Initializing);
            AddTransition(StreamState.New, StreamState.Failing);
            AddTransition(StreamState.New, StreamState.Closing);
            AddTransition(StreamState.Initializing, StreamState.Connecting);
            AddTransition(StreamState.Initializing, StreamState.Failing);
            AddTransition(StreamState.Initializing, StreamState.Closing);
            AddTransition(StreamState.Connecting, StreamState.Connected);
            AddTransition(StreamState.Connecting, StreamState.Failing);
            AddTransition(StreamState.Connecting, StreamState.Closing);
            AddTransition(StreamState.Connected, StreamState.Failing);
            AddTransition(StreamState.Connected, StreamState.Closing);
            // Closing may still turn into Failing; Failing leads only to Failed.
            AddTransition(StreamState.Closing, StreamState.Failing);
            AddTransition(StreamState.Closing, StreamState.Closed);
            // Closed and Failed have no outgoing transitions, so they are terminal.
            AddTransition(StreamState.Failing, StreamState.Failed);
        }

        /// <summary>
        /// Plain enum cast, inverted by ValueToState.
        /// </summary>
        protected override int StateToValue(StreamState state)
        {
            return (int)state;
        }

        protected override StreamState ValueToState(int value)
        {
            return (StreamState)value;
        }
    }
}
