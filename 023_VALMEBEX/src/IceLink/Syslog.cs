using System;
using System.Diagnostics;
using System.Runtime.InteropServices;
using System.Text;

namespace VALMEBEX.IceLink {
    internal class LogQueueItem {
        public DateTime TimeStamp { get; set; }

        public LogLevel LogLevel { get; set; }

        public string Message { get; set; }

        public string Tag { get; set; }

        public Exception Exception { get; set; }

        public LogQueueItem(DateTime timestamp, string tag, LogLevel level, string msg, Exception ex) {
            TimeStamp = timestamp;
            Tag = tag;
            LogLevel = level;
            Message = msg;
            Exception = ex;
        }

    }

    /// <summary>
    /// A log provider implemented specifically for Syslog systems.  Calls to log a message are synchronous, and will block until the log is written by the underlying socket.
    /// </summary>
    [ComVisible(true)]
    public class SyslogProvider : LogProvider {
        private UdpSocket _socket;
        private string _sysLogIp;
        private int _facility;

        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="syslogIP">The IP address of the syslog server.</param>
        /// <param name="level">The level of log message that this provider will log.</param>
        public SyslogProvider(string syslogIP, LogLevel level) {
            Level = level;
            _sysLogIp = syslogIP;
            _socket = new UdpSocket(false);

            // Facility is fixed at 3 for every message this provider sends.
            _facility = 3;
        }

        /// <summary>
        /// Log a message.
        /// </summary>
        /// <remarks>
        /// This call is synchronous, meaning that it will block waiting for the underlying socket to write the log to a UDP stream, and will complete immediately after that happens.
        /// </remarks>
        /// <param name="timestamp">The date and time that the log occurred.</param>
        /// <param name="level">The level of this log message</param>
        /// <param name="tag">The tag for this log message</param>
        /// <param name="message">The message to be logged.</param>
        /// <param name="ex">An exception associated with this log.</param>
        protected override void DoLog(LogEvent logEvent) {
            DoLog(logEvent.Timestamp, logEvent.Level, logEvent.Tag, logEvent.Message, logEvent.Exception);
        }

        private void DoLog(DateTime timestamp, LogLevel level, string tag, string message, Exception ex) {
            // PRI value packs facility and severity as facility * 8 + severity; with facility 3 an
            // Error (severity 3) gives 27.
            var sev = _facility * 8 + GetSeverity(level);

            var p = Process.GetCurrentProcess();

            // Header follows the version 1 layout: priority, version, UTC timestamp in round-trip
            // format, host, app name, process id, message id taken from the tag, then "-" for no
            // structured data.
            string header = String.Format("<{0}>1 {1} {2} {3} {4} {5} - ", sev, timestamp.ToUniversalTime().ToString("O"), Environment.MachineName, p.ProcessName, p.Id, tag);
            int headerLength = Encoding.UTF8.GetByteCount(header);
            
            string fullMessage;

            if (ex == null) {
                fullMessage = message;
            }
            else {
                fullMessage = string.Format("{0}\n{1}\n{2}", message, ex.Message, ex.StackTrace);
            }

            // Buffer holds the header bytes, three bytes for the UTF-8 BOM, then the message
            // bytes; sizes are computed in UTF-8 bytes, not characters, so multi-byte text is not
            // truncated.
            var dataBuffer = DataBufferPool.Instance.Take(headerLength + Encoding.UTF8.GetByteCount(fullMessage) + 3);
            
            Encoding.UTF8.GetBytes(header, 0, header.Length, dataBuffer.Data, dataBuffer.Index);
            // The message starts three bytes past the header, leaving the gap that the BOM fills
            // below.
            Encoding.UTF8.GetBytes(fullMessage, 0, fullMessage.Length, dataBuffer.Data, dataBuffer.Index + headerLength + 3);

            //Insert UTF-8 BOM
            dataBuffer.WriteBytes(Encoding.UTF8.GetPreamble(), headerLength);
            
            // Sent to the standard syslog UDP port; the buffer is returned to the pool only after
            // the send returns, since this call blocks until written.
            _socket.Send(dataBuffer, _sysLogIp, 514);

            dataBuffer.Free();
        }

        /// <summary>
        /// Maps log levels onto syslog severities; an unlisted level throws, which surfaces as an
        /// exception from DoLog.
        /// </summary>
        private int GetSeverity(LogLevel level) {
            switch (level) {
                case LogLevel.Fatal:
                    return 0; //Emergency: system is unusable
                case LogLevel.Error: //Error: error conditions
                    return 3;
                case LogLevel.Warn: //Warning: warning conditions
                    return 4;
                case LogLevel.Info:
                    return 6;
                case LogLevel.Debug:
                case LogLevel.Verbose:
                    return 7; //Debug: debug-level messages
                default:
                    throw new Exception("Invalid log level");
            }
        }
    }
}
