/*
 * Defines the legal data channel state changes from New, registered with the base StateMachine.
 * Unlike connections and streams, data channels have no Initializing or Failing step and fail
 * directly.
 */
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Represents an internal class used for managing data channel states.
    /// </summary>
    [ComVisible(true)]
    public class DataChannelStateMachine : StateMachine<DataChannelState>
    {
        /// <summary>
        /// Creates a new data channel state machine.
        /// </summary>
        public DataChannelStateMachine()
            : base(DataChannelState.New)
        {
            // New can be connected, failed or closed immediately.
            AddTransition(DataChannelState.New, DataChannelState.Connecting);
            AddTransition(DataChannelState.New, DataChannelState.Failed);
            AddTransition(DataChannelState.New, DataChannelState.Closing);
            AddTransition(DataChannelState.Connecting, DataChannelState.Connected);
            AddTransition(DataChannelState.Connecting, DataChannelState.Failed);
            AddTransition(DataChannelState.Connecting, DataChannelState.Closing);
            AddTransition(DataChannelState.Connected, DataChannelState.Failed);
            AddTransition(DataChannelState.Connected, DataChannelState.Closing);
            // Closing ends in Failed or Closed, and neither of those has any outgoing transition.
            AddTransition(DataChannelState.Closing, DataChannelState.Failed);
            AddTransition(DataChannelState.Closing, DataChannelState.Closed);
        }

        /// <summary>
        /// Plain enum casts; ValueToState must invert this exactly.
        /// </summary>
        protected override int StateToValue(DataChannelState state)
        {
            return (int)state;
        }

        protected override DataChannelState ValueToState(int value)
        {
            return (DataChannelState)value;
        }
    }
}
