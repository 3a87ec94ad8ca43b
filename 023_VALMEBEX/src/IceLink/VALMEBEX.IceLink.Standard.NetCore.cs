using System;

namespace VALMEBEX.IceLink
{

	/// <summary>
	/// Provides access to environment properties.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public class Platform : IPlatform
	{

		private static IPlatform _Instance = new Platform();
		/// <summary>
		/// An instance of the platform abstraction.
		/// </summary>
		public static IPlatform Instance
		{
			get
			{
				return _Instance;
			}
		}

		/// <summary>
		/// This is never detected here; it stays false unless a caller sets it.
		/// </summary>
		private bool _IsMobile = false;
		/// <summary>
		/// The platform is running on a mobile device.
		/// </summary>
		public bool IsMobile
		{
			get
			{
				return _IsMobile;
			}
			set
			{
				_IsMobile = value;
			}
		}

		/// <summary>
		/// Is little endian.
		/// </summary>
		public bool IsLittleEndian
		{
			get
			{
				return BitConverter.IsLittleEndian;
			}
		}

		/// <summary>
		/// Operating system.
		/// </summary>
		public OperatingSystem OperatingSystem
		{
			get
			{
				// Values not listed here map to Unknown, and every Unix-like system reports as
				// Linux.
				switch (System.Environment.OSVersion.Platform)
				{
					case PlatformID.Win32S:
					case PlatformID.Win32Windows:
					case PlatformID.Win32NT:
					case PlatformID.WinCE:
						return OperatingSystem.Windows;
					case PlatformID.MacOSX:
						return OperatingSystem.MacOS;
					case PlatformID.Unix:
						return OperatingSystem.Linux;
					default:
						return OperatingSystem.Unknown;
				}
			}
		}

		/// <summary>
		/// Operating system version.
		/// </summary>
		public string OperatingSystemVersion
		{
			get
			{
				return System.Environment.OSVersion.Version.ToString();
			}
		}

		/// <summary>
		/// Application source language.
		/// </summary>
		public SourceLanguage SourceLanguage
		{
			get
			{
				 return SourceLanguage.CSharp;
			}
		}

		/// <summary>
		/// Architecture.
		/// </summary>
		public Architecture Architecture
		{
			get
			{
				// A pointer size of 4 means a 32-bit process; any other size is reported as X64,
				// so this gives the process bitness rather than the CPU's.
				if (IntPtr.Size == 4)
				{
					return Architecture.X86;
				}
				else
				{
					return Architecture.X64;
				}
			}
		}

		/// <summary>
		/// Core count.
		/// </summary>
		public int CoreCount
		{
			get
			{
				return System.Environment.ProcessorCount;
			}
		}

		/// <summary>
		/// Physical memory.
		/// </summary>
		public long PhysicalMemory
		{
			get
			{
				// Always 0; physical memory is not measured here.
				return 0;
			}
		}

		private string _MachineName;
		/// <summary>
		/// Machine name.
		/// </summary>
		public string MachineName
		{
			get
			{
				// Looked up once and then cached. Two threads racing here may both read the
				// environment, which does no harm.
				if (_MachineName == null)
				{
					_MachineName = System.Environment.MachineName;
				}
				return _MachineName;
			}
		}

		/// <summary>
		/// Directory separator.
		/// </summary>
		public string DirectorySeparator
		{
			get
			{
				return System.IO.Path.DirectorySeparatorChar.ToString();
			}
		}

		/// <summary>
		/// Process ID.
		/// </summary>
		public int ProcessId
		{
			get
			{
				// A new Process object is fetched on every read.
				return System.Diagnostics.Process.GetCurrentProcess().Id;
			}
		}

		/// <summary>
		/// Use FIPS algorithms.
		/// </summary>
		private bool _UseFips = false;
		public bool UseFipsAlgorithms
		{
			get
			{
				return _UseFips;
			}
			set
			{
				_UseFips = value;
			}
		}

		/// <summary>
		/// Cryptographic library (BouncyCastle or OpenSSL).
		/// </summary>
		private CryptoLibrary _CryptoLibrary = CryptoLibrary.BouncyCastle;
		public CryptoLibrary CryptoLibrary
		{
			get
			{
				return _CryptoLibrary;
			}
			set
			{
				_CryptoLibrary = value;
			}
		}

	}

}
