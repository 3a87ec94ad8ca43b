using System;
using System.IO;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Provides helper functions for dealing with paths.
    /// </summary>
    [System.Runtime.InteropServices.ComVisibleAttribute(true)]
    public static class PathUtility
    {
        /// <summary>
        /// This Windows API is declared here. It is only called from CreateSymlink when running on
        /// Windows.
        /// </summary>
        [DllImport("kernel32.dll")]
        private static extern bool CreateSymbolicLink(string symlinkFilename, string targetFilename, SymbolicLink dwFlags);

        /// <summary>
        /// Gets the system temp path.
        /// </summary>
        /// <returns>The system temp path.</returns>
        public static string GetTempPath()
        {
            return System.IO.Path.GetTempPath();
        }

        /// <summary>
        /// Returns the normalized version of a path relative to the current working directory.
        /// </summary>
        /// <param name="path">The path.</param>
        /// <returns>The absolute path.</returns>
        public static string GetAbsolutePath(string path)
        {
            // Relative paths are resolved against the process's current working directory, not an
            // application base directory.
            return System.IO.Path.GetFullPath(path);
        }

        /// <summary>
        /// Combines two paths into one.
        /// </summary>
        /// <param name="path1">The first path fragment.</param>
        /// <param name="path2">The second path fragment.</param>
        /// <returns>The path.</returns>
        public static string CombinePaths(string path1, string path2)
        {
            return System.IO.Path.Combine(path1, path2);
        }

        /// <summary>
        /// Combines two paths into one.
        /// </summary>
        /// <param name="paths">The path fragments.</param>
        /// <returns>The path.</returns>
        public static string CombinePaths(string[] paths)
        {
            // An empty array gives an empty string. Otherwise the fragments are combined from left
            // to right.
            if (paths.Length == 0) { return string.Empty; }
            string path = paths[0];
            for (int index = 1; index < paths.Length; index++)
            {
                // Path.Combine discards everything before a rooted fragment. For example, {"a",
                // "/b", "c"} gives "/b/c".
                path = CombinePaths(path, paths[index]);
            }
            return path;
        }

        /// <summary>
        /// Deletes a file.
        /// </summary>
        /// <param name="path">The path.</param>
        public static void Delete(string path)
        {
            File.Delete(path);
        }

        /// <summary>
        /// Creates a symlink
        /// </summary>
        /// <param name="destinationPath"></param>
        /// <param name="linkPath"></param>
        public static void CreateSymlink(string destinationPath, string linkPath)
        {
            // On other operating systems this does nothing. The native call's return value is also
            // not checked, so failures are silent.
            if (Platform.Instance.OperatingSystem == OperatingSystem.Windows)
            {
                var dwFlags = SymbolicLink.File;
                // The native argument order is link first, then target, which is the reverse of
                // this method's parameters.
                CreateSymbolicLink(linkPath, destinationPath, dwFlags);
            }
        }

        private enum SymbolicLink
        {
            /// <summary>
            /// A value of 0 creates a file link and 1 a directory link. Only File is used here.
            /// </summary>
            File = 0,
            Directory = 1
        }
    }
}
