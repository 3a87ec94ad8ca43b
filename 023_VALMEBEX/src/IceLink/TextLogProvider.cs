using System;
using System.Linq;
using System.Text;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Represents an <c>ILogProvider</c> that logs events as plain text.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class TextLogProvider : LogProvider
    {
        #region Fields

        private StringBuilder _Text = new StringBuilder();
        private object _TextLock = new object();
        private Action1<string> _Callback;

        #endregion

        #region Properties

        /// <summary>
        /// Gets the log text.
        /// </summary>
        public string Text
        {
            get
            {
                lock (_TextLock)
                {
                    return _Text.ToString();
                }
            }
        }

        /// <summary>
        /// Gets or sets the callback to execute on each log event.
        /// </summary>
        public Action1<string> Callback
        {
            get { return _Callback; }
            set
            {
                lock (_TextLock)
                {
                    var text = _Text.ToString();
                    // When a callback is attached, it is first handed everything logged so far as
                    // one string, without the final newline, so it sees the full history.
                    if (!string.IsNullOrEmpty(text) && value != null)
                    {
                        if (text.EndsWith("\n"))
                        {
                            text = text.Substring(0, text.Length - 1);
                        }
                        value(text);
                    }
                    _Callback = value;
                }
            }
        }

        #endregion

        #region Constructors

        /// <summary>
        /// Constructs an instance of <c>TextLogProvider</c>.
        /// </summary>
        /// <remarks>
        /// This constructor defaults to a <see cref="VALMEBEX.IceLink.LogLevel">Level</see> of <see cref="VALMEBEX.IceLink.LogLevel">Info</see>.
        /// </remarks>
        public TextLogProvider()
            : this(VALMEBEX.IceLink.LogLevel.Info)
        {
        }

        /// <summary>
        /// Constructs an instance of <c>TextLogProvider</c>.
        /// </summary>
        /// <param name="level">
        /// A <see cref="VALMEBEX.IceLink.LogLevel"/> indicating the
        /// filtering level for log events.
        /// </param>
        public TextLogProvider(LogLevel level)
            : base()
        {
            Level = level;
        }

        #endregion

        #region Log

        /// <summary>
        /// Clears the log.
        /// </summary>
        /// <returns>The log text before it was cleared.</returns>
        public string Clear()
        {
            string text;
            lock (_TextLock)
            {
                text = _Text.ToString();
                // Replacing the StringBuilder leaves the returned snapshot independent of any
                // later writes.
                _Text = new StringBuilder();
            }
            return text;
        }

        private void WriteLine(string text)
        {
            lock (_TextLock)
            {
                _Text.Append(text + "\n");
                if (_Callback != null)
                {
                    // The callback runs under the lock, so events are delivered in order. A
                    // callback that blocks stalls all logging.
                    _Callback(text);
                }
            }
        }

        /// <summary>
        /// Formats and logs an event.
        /// </summary>
        /// <param name="logEvent">
        /// The <see cref="VALMEBEX.IceLink.LogEvent">log event</see> containing the information to log.
        /// </param>
        protected override void DoLog(LogEvent logEvent)
        {
            WriteLine(GenerateLogLine(logEvent));
        }

        #endregion
    }
}
