using System;
using System.IO;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// An IFileStream implementation for <see cref="Stream"/>.
    /// </summary>
    [ComVisibleAttribute(true)]
    public class FileStream : IFileStream
    {
        private string _Path;
        /// <summary>
        /// The path.
        /// </summary>
        public string Path
        {
            get
            {
                return _Path;
            }
        }

        /// <summary>
        /// Null until Open succeeds and again after Close. Every member checks for null, so calls
        /// on an unopened stream do nothing and return 0 or false.
        /// </summary>
        private System.IO.FileStream fileStream;

        /// <summary>
        /// Creates a stream object from a file path.
        /// </summary>
        /// <param name="path">The path.</param>
        public FileStream(String path)
        {
            // Only the path is stored. No file is touched until Open.
            _Path = path;
        }

        /// <summary>
        /// The length of the underlying stream.
        /// </summary>
        public long Length
        {
            get
            {
                // An unopened stream reports length 0, not an error.
                if (fileStream == null) { return 0; }
                return fileStream.Length;
            }
        }

        /// <summary>
        /// The position of the underlying stream.
        /// </summary>
        public long Position
        {
            get
            {
                if (fileStream == null) { return 0; }
                return fileStream.Position;
            }
            set
            {
                // Setting the position on an unopened stream is silently ignored.
                if (fileStream != null)
                {
                    fileStream.Position = value;
                }
            }
        }

        /// <summary>
        /// Returns whether the file exists.
        /// </summary>
        /// <returns>The value.</returns>
        public bool Exists()
        {
            return System.IO.File.Exists(Path);
        }

        /// <summary>
        /// Opens the file for a particular access mode.
        /// </summary>
        /// <param name="access"></param>
        public void Open(FileStreamAccess access)
        {
            // Only Read and Write are handled. Any other access value leaves the stream unopened.
            if (access == FileStreamAccess.Read)
            {
                fileStream = System.IO.File.OpenRead(Path);
            }
            else if (access == FileStreamAccess.Write)
            {
                // The parent directory is created first, because File.Open fails if the directory
                // is missing. A bare file name has no directory and skips this step.
                string directory = System.IO.Path.GetDirectoryName(Path);
                if (!string.IsNullOrEmpty(directory))
                {
                    System.IO.Directory.CreateDirectory(directory);
                }
                // Append mode creates the file if needed and always starts writing at its current
                // end. Existing content is never truncated.
                fileStream = System.IO.File.Open(Path, System.IO.FileMode.Append);
            }
        }

        /// <summary>
        /// Closes the file.
        /// </summary>
        public void Close()
        {
            if (fileStream != null)
            {
                fileStream.Close();
                fileStream.Dispose();
                // The field is cleared so that later calls see an unopened stream and Close can be
                // called more than once.
                fileStream = null;
            }
        }

        /// <summary>
        /// Flushes the file.
        /// </summary>
        /// <returns>True if successful.</returns>
        public bool Flush()
        {
            if (fileStream != null)
            {
                fileStream.Flush();
                return true;
            }
            return false;
        }

        /// <summary>
        /// Writes a binary buffer at the position.
        /// </summary>
        /// <param name="data">The data.</param>
        /// <param name="index">The index.</param>
        /// <param name="length">The length.</param>
        /// <returns>True if successful.</returns>
        public bool Write(byte[] data, int index, int length)
        {
            if (fileStream != null)
            {
                fileStream.Write(data, index, length);
                return true;
            }
            return false;
        }

        /// <summary>
        /// Writes a binary buffer at the specified location.
        /// </summary>
        /// <param name="location">The location.</param>
        /// <param name="data">The data.</param>
        /// <param name="index">The index.</param>
        /// <param name="length">The length.</param>
        /// <returns>True if successful.</returns>
        public bool WriteTo(int location, byte[] data, int index, int length)
        {
            if (fileStream != null)
            {
                // The position is saved and restored so the WriteTo call does not disturb
                // sequential writing.
                var oldPosition = fileStream.Position;
                fileStream.Seek(location, SeekOrigin.Begin);
                fileStream.Write(data, index, length);
                fileStream.Seek(oldPosition, SeekOrigin.Begin);
                return true;
            }
            return false;
        }

        /// <summary>
        /// Reads a binary buffer at the position.
        /// </summary>
        /// <param name="data">The data.</param>
        /// <param name="index">The index.</param>
        /// <param name="length">The length.</param>
        /// <returns>The length of read data.</returns>
        public int Read(byte[] data, int index, int length)
        {
            if (fileStream != null)
            {
                // This may return fewer bytes than requested, down to 0 at the end of the file.
                return fileStream.Read(data, index, length);
            }
            return 0;
        }

        /// <summary>
        /// Deletes the file
        /// </summary>
        /// <param name="filePath"></param>
        public static bool Delete(string filePath)
        {
            // Any failure is turned into false rather than an exception.
            try
            {
                System.IO.File.Delete(filePath);
                return true;
            }
            catch
            {
                return false;
            }
        }
    }
}
