using System;
using System.Collections.Generic;
using System.Text;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
  /// <summary>
  /// Media formats.
  /// </summary>
  /// <typeparam name="TFormat">The format type</typeparam>
  [ComVisible(true)]
  public abstract class MediaFormat<TFormat> where TFormat : MediaFormat<TFormat>
  {
    private string _Name;
    private string _PacketizationMode;

    protected abstract TFormat CreateInstance();

    public static string RedName
    {
      get { return "red"; }
    }

    public static string UlpFecName
    {
      get { return "ulpfec"; }
    }

    public abstract string Parameters { get; }

    /// <summary>
    /// Is format compressed.
    /// </summary>
    public abstract bool IsCompressed { get; }

    /// <summary>
    /// Format information.
    /// </summary>
    public abstract FormatInfo Info { get; }

    /// <summary>
    /// The format name.
    /// </summary>
    public string Name
    {
      get { return _Name; }
      set
      {
        if (value == null)
        {
          throw new Exception("Name cannot be null.");
        }
        _Name = value;
      }
    }

    /// <summary>
    /// The format clock rate.
    /// </summary>
    public int ClockRate
    {
      get;
      set;
    }

    /// <summary>
    /// Is the format packetized.
    /// </summary>
    public bool IsPacketized
    {
      get;
      set;
    }
    
    /// <summary>
    /// The format packetization mode. Null if the <see cref="IsPacketized">IsPacketized</see> is false or if packetization modes are not supported by the format.
    /// </summary>
    public string PacketizationMode
    {
      // Reads null whenever IsPacketized is false, even if a mode was stored; the stored value
      // comes back once it is set true.
      get { return IsPacketized ? _PacketizationMode : null; }
      set { _PacketizationMode = value; }
    }

    /// <summary>
    /// The format profile. Null if not specified or not supported by the format.
    /// </summary>
    public string Profile
    {
      get;
      set;
    }

    /// <summary>
    /// The format level. Null if not specified or not supported by the format.
    /// </summary>
    public string Level
    {
      get;
      set;
    }

    /// <summary>
    /// Is the format level strict.
    /// </summary>
    public bool LevelIsStrict
    {
      get;
      set;
    }

    /// <summary>
    /// Is the format encrypted.
    /// </summary>
    public bool IsEncrypted
    {
      get;
      set;
    }

    /// <summary>
    /// Is the format injected.
    /// </summary>
    public bool IsInjected
    {
      get;
      set;
    }

    /// <summary>
    /// Is the bitrate fixed for this format.
    /// </summary>
    public bool IsFixedBitrate
    {
      get;
      protected set;
    }

    /// <summary>
    /// The full format name.
    /// </summary>
    public string FullName
    {
      // Name/ClockRate, plus /Parameters when there are any. For example, a name of opus at 48000
      // with parameters 2 gives "opus/48000/2".
      get
      {
        if (Name == null)
        {
          throw new Exception("Name cannot be null.");
        }
        var parameters = Parameters;
        if (String.IsNullOrEmpty(parameters))
        {
          return String.Format("{0}/{1}", Name, ClockRate.ToString());
        }
        else
        {
          return String.Format("{0}/{1}/{2}", Name, ClockRate.ToString(), parameters);
        }
      }
    }

    internal int RegisteredPayloadType
    {
      get;
      set;
    }

    public int StaticPayloadType
    {
      get;
      protected set;
    }

    /// <summary>
    /// Creates an instance of MediaFormat.
    /// </summary>
    protected MediaFormat()
    {
      // -1 marks both payload types as unassigned.
      Initialize();
    }

    /// <summary>
    /// Creates an instance of MediaFormat.
    /// </summary>
    /// <param name="name">The format name.</param>
    /// <param name="clockRate">The format clock rate.</param>
    public MediaFormat(string name, int clockRate)
    {
      Initialize();
      Initialize(name, clockRate, null, null, null);
    }

    /// <summary>
    /// Creates an instance of MediaFormat.
    /// </summary>
    /// <param name="name">The format name.</param>
    /// <param name="clockRate">The format clock rate.</param>
    /// <param name="profile">The format profile.</param>
    /// <param name="level">The format level.</param>
    public MediaFormat(string name, int clockRate, string profile, string level)
    {
      Initialize();
      Initialize(name, clockRate, profile, level, null);
    }

    /// <summary>
    /// Creates an instance of MediaFormat.
    /// </summary>
    /// <param name="name">The format name.</param>
    /// <param name="clockRate">The format clock rate.</param>
    /// <param name="packetizationMode">The format packetization mode.</param>
    public MediaFormat(string name, int clockRate, string packetizationMode)
    {
      Initialize();
      Initialize(name, clockRate, null, null, packetizationMode);
    }

    /// <summary>
    /// Creates an instance of MediaFormat.
    /// </summary>
    /// <param name="name">The format name.</param>
    /// <param name="clockRate">The format clock rate.</param>
    /// <param name="profile">The format profile.</param>
    /// <param name="level">The format level.</param>
    /// <param name="packetizationMode">The format packetization mode.</param>
    public MediaFormat(string name, int clockRate, string profile, string level, string packetizationMode)
    {
      Initialize();
      Initialize(name, clockRate, profile, level, packetizationMode);
    }

    private void Initialize()
    {
      RegisteredPayloadType = -1;
      StaticPayloadType = -1;
    }

    private void Initialize(string name, int clockRate, string profile, string level, string packetizationMode)
    {
      Name = name;
      ClockRate = clockRate;
      Profile = profile;
      Level = level;
      // Assigned before IsPacketized is set, but the setter stores it regardless; any non-null
      // mode then turns packetization on.
      PacketizationMode = packetizationMode;
      if (packetizationMode != null)
      {
        IsPacketized = true;
      }
    }

    /// <summary>
    /// Clones this instance of MediaFormat.
    /// </summary>
    /// <returns>A cloned copy.</returns>
    public virtual TFormat Clone()
    {
      TFormat clone = CreateInstance();
      clone.Name = Name;
      clone.ClockRate = ClockRate;
      clone.IsPacketized = IsPacketized;
      // IsPacketized is copied before this, so the mode read here is the effective one, which is
      // null when not packetized.
      clone.PacketizationMode = PacketizationMode;
      clone.Profile = Profile;
      clone.Level = Level;
      clone.LevelIsStrict = LevelIsStrict;
      clone.IsEncrypted = IsEncrypted;
      clone.IsInjected = IsInjected;
      clone.RegisteredPayloadType = RegisteredPayloadType;
      clone.StaticPayloadType = StaticPayloadType;
      clone.IsFixedBitrate = IsFixedBitrate;
      return clone;
    }

    /// <summary>
    /// Determines whether this format is equivalent to the specified format.
    /// </summary>
    /// <param name="format">The format to compare to.</param>
    /// <returns>True if the formats are equivalent; false otherwise.</returns>
    public bool IsEquivalent(TFormat format)
    {
      return IsEquivalent(format, false);
    }

    /// <summary>
    /// Determines whether this format is equivalent to the specified format.
    /// </summary>
    /// <param name="format">The format to compare to.</param>
    /// <param name="ignoreIsPacketized">Whether to ignore the IsPacketized and PacketizationMode properties.</param>
    /// <returns>True if the formats are equivalent; false otherwise.</returns>
    public virtual bool IsEquivalent(TFormat format, bool ignoreIsPacketized)
    {
      if (format == null)
      {
        return false;
      }

      // Name compare ignores case; Name must not be null here.
      if (!Name.Equals(format.Name, StringComparison.InvariantCultureIgnoreCase))
      {
        return false;
      }

      if (ClockRate != format.ClockRate)
      {
        return false;
      }

      if (!ignoreIsPacketized)
      {
        if (IsPacketized != format.IsPacketized)
        {
          return false;
        }

        if (PacketizationMode != format.PacketizationMode)
        {
          return false;
        }
      }

      // Equivalence needs profile and level both null or equal ignoring case, unlike IsCompatible,
      // which skips them when either side is null.
      if (Profile == null)
      {
        if (format.Profile != null)
        {
          return false;
        }
      }
      else
      {
        if (!Profile.Equals(format.Profile, StringComparison.InvariantCultureIgnoreCase))
        {
          return false;
        }
      }

      if (Level == null)
      {
        if (format.Level != null)
        {
          return false;
        }
      }
      else
      {
        if (!Level.Equals(format.Level, StringComparison.InvariantCultureIgnoreCase))
        {
          return false;
        }
      }

      return true;
    }

    /// <summary>
    /// Determines whether this format is compatible with the specified format.
    /// </summary>
    /// <param name="format">The format to compare to.</param>
    /// <returns>True if the formats are compatible; false otherwise.</returns>
    public virtual bool IsCompatible(TFormat format)
    {
      if (format == null)
      {
        return false;
      }

      if (!Name.Equals(format.Name, StringComparison.InvariantCultureIgnoreCase))
      {
        return false;
      }

      if (ClockRate != format.ClockRate)
      {
        return false;
      }

      if (IsPacketized != format.IsPacketized)
      {
        return false;
      }

      if (PacketizationMode != format.PacketizationMode)
      {
        return false;
      }

      // A mismatch is accepted when the subclass reports the other profile as compatible; by
      // default nothing is.
      if (Profile != null && format.Profile != null)
      {
        if (!Profile.Equals(format.Profile, StringComparison.InvariantCultureIgnoreCase) && !IsProfileCompatible(format.Profile))
        {
          return false;
        }
      }

      if (Level != null && format.Level != null)
      {
        // A level mismatch only counts when this format's level is strict.
        if (LevelIsStrict && !Level.Equals(format.Level, StringComparison.InvariantCultureIgnoreCase) && !IsLevelCompatible(format.Level))
        {
          return false;
        }
      }

      return true;
    }

    protected virtual bool IsProfileCompatible(string profile)
    {
      return false;
    }

    protected virtual bool IsLevelCompatible(string level)
    {
      return false;
    }

    /// <summary>
    /// Profile goes first, then level, and strictness last, because the level step reads this
    /// format's current LevelIsStrict.
    /// </summary>
    internal void UpdateToCompatible(TFormat format)
    {
      UpdateProfileToCompatible(format);
      UpdateLevelToCompatible(format);
      UpdateLevelIsStrictToCompatible(format);
    }

    protected virtual void UpdateProfileToCompatible(TFormat format)
    {
      if (format.Profile != null)
      {
        Profile = format.Profile;
      }
    }

    protected virtual void UpdateLevelToCompatible(TFormat format)
    {
      if (format.Level != null)
      {
        if (Level == null)
        {
          Level = format.Level;
        }
        else
        {
          // A strict level here is never changed. Otherwise the other side's level is taken if it
          // is strict, or the minimum of the two if it is not.
          if (!LevelIsStrict)
          {
            if (format.LevelIsStrict)
            {
              Level = format.Level;
            }
            else
            {
              Level = GetMinLevel(Level, format.Level);
            }
          }
        }
      }
    }

    protected virtual void UpdateLevelIsStrictToCompatible(TFormat format)
    {
      if (format.LevelIsStrict)
      {
        LevelIsStrict = true;
      }
    }

    /// <summary>
    /// By default the first argument is returned; subclasses that know their level order override
    /// this.
    /// </summary>
    protected virtual string GetMinLevel(string level1, string level2)
    {
      return level1;
    }
    protected virtual string GetMaxLevel(string level1, string level2)
    {
      return level1;
    }

    /// <summary>
    /// Returns a string that represents this format.
    /// </summary>
    /// <returns>A string that represents this format.</returns>
    public override string ToString()
    {
      StringBuilder sb = new StringBuilder();
      sb.Append(FullName);
      var extraProps = new List<string>();
      if (PacketizationMode != null)
      {
        extraProps.Add(String.Format("Packetization Mode {0}", PacketizationMode));
      }
      if (Profile != null)
      {
        extraProps.Add(String.Format("Profile {0}", Profile));
      }
      if (Level != null)
      {
        extraProps.Add(String.Format("Level {0}", Level));
      }
      if (extraProps.Count > 0)
      {
        sb.Append(" (");
        sb.Append(String.Join("; ", extraProps.ToArray()));
        sb.Append(")");
      }
      return sb.ToString();
    }
  }
}
