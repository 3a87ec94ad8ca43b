using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
	/// <summary>
	/// Provides configurable options for Forward Error Correction.
	/// </summary>
	/// <threadsafety static="true" instance="false" />
	/// <module name="Core" />
[ComVisible(true)]
public class FecConfig
{
	/// <summary>
	/// Gets or sets if the Fec is disabled.
	/// </summary>
	/// <module name="Core" />
	/// <example source="Media/Chats/Case 5/Player/Mobile/PlayerConnection.xaml.cs" region="PayloadTypes" lang="CS" title="Winforms | Wpf" />
	/// <example source="Media/Chats/Case 5/Player/Player/PlayerConnection.xaml.cs" region="FecConfig" lang="CS" title="Winforms | Wpf" />
	public bool Disabled { get; set; }

	/// <overloads>Initializes an instance of the <see cref="FecConfig" /> class.</overloads>
	/// <summary>
	/// Initializes an instance of the
	/// <see cref="FecConfig" /> class to the default
	/// configuration, i.e. Disabled = true.
	/// </summary>
	/// <module name="Core" />
	public FecConfig()
		: this(true)
	{
	}

	/// <summary>
	/// Initializes an instance of the
	/// <see cref="FecConfig" /> class.
	/// </summary>
	/// <param name="disabled">
	/// Whether or not to disable Forward Error Correction.
	/// </param>
	/// <module name="Core" />
	public FecConfig(bool disabled)
	{
		// The parameterless constructor passes true, so forward error correction is off unless
		// explicitly enabled.
		Disabled = disabled;
	}
}
}
