/*
 * Defines which connection state changes are legal, starting from New, as pairs registered with
 * the base StateMachine in the constructor. A connection advances New, Initializing, Connecting,
 * Connected, and can branch to Closing or Failing on the way.
 */
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Represents an internal class used for managing connection states.
    /// </summary>
    [ComVisible(true)]
    public class ConnectionStateMachine : StateMachine<ConnectionState>
    {
        /// <summary>
        /// Creates a new connection state machine.
        /// </summary>
        public ConnectionStateMachine()
            : base(ConnectionState.New)
        {
            // Any state before Connected can go to Initializing's successor, Failing or Closing,
            // so setup can be abandoned at each step.
            AddTransition(ConnectionState.New, ConnectionState.Initializing);
            AddTransition(ConnectionState.New, ConnectionState.Failing);
            AddTransition(ConnectionState.New, ConnectionState.Closing);
            AddTransition(ConnectionState.Initializing, ConnectionState.Connecting);
            AddTransition(ConnectionState.Initializing, ConnectionState.Failing);
            AddTransition(ConnectionState.Initializing, ConnectionState.Closing);
            AddTransition(ConnectionState.Connecting, ConnectionState.Connected);
            AddTransition(ConnectionState.Connecting, ConnectionState.Failing);
            AddTransition(ConnectionState.Connecting, ConnectionState.Closing);
            AddTransition(ConnectionState.Connected, ConnectionState.Failing);
            AddTransition(ConnectionState.Connected, ConnectionState.Closing);
            // A connection that is already closing can still fail, but Failing never leads back to
            // Closing.
            AddTransition(ConnectionState.Closing, ConnectionState.Failing);
            AddTransition(ConnectionState.Closing, ConnectionState.Closed);
            // Failing has a single exit, Failed; Closed and Failed register no outgoing
            // transitions, so they are terminal.
            AddTransition(ConnectionState.Failing, ConnectionState.Failed);
        }

        /// <summary>
        /// Casts the enum to its integer value; ValueToState performs the reverse cast, so the two
        /// must stay exact inverses.
        /// </summary>
        protected override int StateToValue(ConnectionState state)
        {
            return (int)state;
        }

        protected override ConnectionState ValueToState(int value)
        {
            return (ConnectionState)value;
        }
    }
}
