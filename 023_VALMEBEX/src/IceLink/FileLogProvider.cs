using System;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Represents a log provider that writes to a local file stream.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class FileLogProvider : LogProvider
    {
        private FileStream _File;
        private Object _FileLock = new Object();
        /// <summary>
        /// Once one write fails, the flag stops every later attempt to open the file. The flag is
        /// volatile so logging threads see it without taking the lock.
        /// </summary>
        private volatile bool _Failed;
        private ILog _log = VALMEBEX.IceLink.Log.GetLogger(typeof(FileLogProvider));

        /// <summary>
        /// Gets the FilePath.
        /// </summary>
        public String FilePath
        {
            get;
            private set;
        }
        /// <summary>
        /// Creates a new instance of the <see cref="FileLogProvider" /> class.
        /// </summary>
        /// <param name="filePath">The file path.</param>
        public FileLogProvider(String filePath) : this(filePath, LogLevel.Info) { }

        /// <summary>
        /// Creates a new instance of the <see cref="FileLogProvider" /> class.
        /// </summary>
        /// <param name="filePath">The file path.</param>
        /// <param name="level">The log level.</param>
        public FileLogProvider(String filePath, LogLevel level)
        {
            FilePath = filePath;
            Level = level;
        }
        private static byte[] _NewLineBytes = Utf8.Encode("\n");

        /// <summary>
        /// Processes an individual log item.
        /// </summary>
        /// <param name="logEvent">The log event.</param>
        protected override void DoLog(LogEvent logEvent)
        {
            try
            {
                //always open at first
                if (_File == null)
                {
                    // After a failure the flag is never cleared, so this provider drops all log
                    // items for the rest of its lifetime.
                    if (_Failed)
                    {
                        return;
                    }

                    lock (_FileLock)
                    {
                        // The file is checked again inside the lock so that two threads racing
                        // past the first check open it only once.
                        if (_File == null)
                        {
                            _File = new FileStream(FilePath);
                            _File.Open(FileStreamAccess.Write);
                        }
                    }
                }

                var bytes = Utf8.Encode(GenerateLogLine(logEvent));
                // Each line and its newline are written under one lock, so lines from concurrent
                // threads do not interleave.
                lock (_FileLock)
                {
                    _File.Write(bytes, 0, bytes.Length);
                    _File.Write(_NewLineBytes, 0, _NewLineBytes.Length);
                    _File.Flush();
                }
            }
            catch (Exception e)
            {
                // Errors go to another logger. This provider has already failed, so it does not
                // try to log them itself.
                _log.Error("Could not process log item.", e);
                _Failed = true;
            }
        }
    }
}
