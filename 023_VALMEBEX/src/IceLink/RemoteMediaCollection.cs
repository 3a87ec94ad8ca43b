using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
  /// <summary>
  /// Represents a type-safe collection of remote media.
  /// </summary>
  [ComVisible(true)]
  public class RemoteMediaCollection : Collection<RemoteMedia, RemoteMediaCollection>
  {
    /// <summary>
    /// Keyed by Id, so a second media with the same Id replaces the earlier lookup entry.
    /// </summary>
    private Dictionary<string, RemoteMedia> _Lookup = new Dictionary<string, RemoteMedia>();
    private object _LookupLock = new object();

    /// <summary>
    /// Overloaded. Gets remote media.
    /// </summary>
    /// <param name="id">The remote media ID.</param>
    /// <returns>The remote media.</returns>
    public RemoteMedia GetById(string id)
    {
      RemoteMedia remoteMedia = null;
      lock (_LookupLock) {
        // TryGetValue throws on a null id.
        if (_Lookup.TryGetValue(id, out remoteMedia)) {
          return remoteMedia;
        }
      }
      return null;
    }

    protected override void AddSuccess(RemoteMedia value)
    {
      // The base list is updated first, and the lookup only changes after that succeeds.
      base.AddSuccess(value);
      lock (_LookupLock)
      {
        _Lookup[value.Id] = value;
      }
    }

    protected override void RemoveSuccess(RemoteMedia value)
    {
      base.RemoveSuccess(value);
      lock (_LookupLock)
      {
        // Removing by Id also drops a different media that was stored under the same Id.
        _Lookup.Remove(value.Id);
      }
    }

    protected override RemoteMedia[] ArrayFromList(List<RemoteMedia> list)
    {
      return list.ToArray();
    }
    protected override RemoteMediaCollection CreateCollection()
    {
      return new RemoteMediaCollection();
    }
  }

  /// <summary>
	/// Represents a type-safe collection of remote media.
	/// </summary>
  [Obsolete("Use RemoteMediaCollection instead.")]
  [ComVisible(true)]
  public class MediaCollection : RemoteMediaCollection
  {
  }
}
