/*
 * Exposes the Win32 LoadLibrary call so native DLLs load by path.
 */
using System;
using System.Runtime.InteropServices;

namespace OMTHelper
{
    class Kernel32
    {
        [DllImport("kernel32.dll")]
        public static extern IntPtr LoadLibrary(string lpFileName);
    }
}
