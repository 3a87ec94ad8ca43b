using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
	/// <summary>
	/// Represents a layout manager of type <see cref="VALMEBEX.IceLink.LayoutManager{T}"/> for
	/// a video conference.
	/// </summary>
	/// <typeparam name="T">The UI element which media streams are rendered to.</typeparam>
	[ComVisible(true)]
	public abstract class LayoutManager<T>
		: LayoutPreset
	{
		/// <summary>
		/// Read and written on the main thread through the UI helpers; it is not guarded by
		/// RemoteViewsLock.
		/// </summary>
		private T LocalView;
		/// <summary>
		/// Each id maps to its views, newest first: index 0 is the newest and the last entry is the
		/// oldest. An id with no views is removed, never left with an empty list.
		/// </summary>
		private Dictionary<string, List<T>> RemoteViewsTable = new Dictionary<string, List<T>>();
		private object RemoteViewsLock = new object();
		/// <summary>
		/// While true, the single add and remove helpers skip Layout so a batch triggers just one
		/// Layout at the end.
		/// </summary>
		private bool InBatch;

		/// <summary>
		/// The origin for layouts for this manager, which might vary by platform.
		/// The default value is TopLeft.
		/// </summary>
		public LayoutOrigin LayoutOrigin { get; protected set; }

		/// <summary>
		/// Raised when a new layout is calculated.
		/// </summary>
		public event Action1<Layout> OnLayout;

		/// <summary>
		/// Creates a LayoutManager object with default settings.
		/// </summary>
		public LayoutManager() : this((LayoutPreset)null)
		{
		}

		/// <summary>
		/// Creates a LayoutManager object with a preset.
		/// </summary>
		/// <param name="preset">The preset to initialize the manager with.</param>
		public LayoutManager(LayoutPreset preset)
		{
			if (preset == null)
			{
				// With no preset, the Facetime preset's settings are copied into this manager.
				preset = Facetime;
			}
			preset.CopyToPreset(this);
			// Set after the preset copy, so the origin is always TopLeft at construction whatever
			// the preset holds.
			LayoutOrigin = LayoutOrigin.TopLeft;
		}

		/// <summary>
		/// Gets a new layout composed of frames for a local view and a set of remote views.
		/// </summary>
		/// <param name="layoutWidth">The desired width of the layout.</param>
		/// <param name="layoutHeight">The desired height of the layout.</param>
		/// <param name="remoteCount">The desired number of remote views.</param>
		/// <returns>The new layout.</returns>
		protected virtual Layout GetLayout(int layoutWidth, int layoutHeight, int remoteCount)
		{
			var layout = CalculateLayout(layoutWidth, layoutHeight, remoteCount, LayoutOrigin);
			var onLayout = OnLayout;
			if (onLayout != null)
			{
				// Handler exceptions are logged and swallowed so a faulty subscriber cannot stop
				// the layout from being returned.
				try { onLayout(layout); }
				catch (Exception ex) { Unhandled.LogException(ex, "LayoutManager -> OnLayout"); }
			}
			return layout;
		}

		/// <summary>
		/// Gets a new layout composed of frames for a local view and a set of remote views.
		/// </summary>
		/// <param name="layoutWidth">The desired width of the layout.</param>
		/// <param name="layoutHeight">The desired height of the layout.</param>
		/// <param name="remoteCount">The desired number of remote views.</param>
		/// <param name="remoteViewIds">A list of ids for each remote view, used to assign them to specific frames if necessary.</param>
		/// <returns>The new layout.</returns>
		protected virtual Layout GetLayout(int layoutWidth, int layoutHeight, int remoteCount, string[] remoteViewIds)
		{
			var layout = CalculateLayout(layoutWidth, layoutHeight, remoteCount, LayoutOrigin);
			var remoteFrames = layout.RemoteFrames;
			for (var a = 0; a < remoteFrames.Length; a++)
			{
				// remoteViewIds needs at least as many entries as the layout has remote frames, or
				// this throws IndexOutOfRangeException.
				remoteFrames[a].ViewId = remoteViewIds[a];
			}
			var onLayout = OnLayout;
			if (onLayout != null)
			{
				try { onLayout(layout); }
				catch (Exception ex) { Unhandled.LogException(ex, "LayoutManager -> OnLayout"); }
			}
			return layout;
		}

		/// <summary>
		/// Adds a view to the layout container.
		/// </summary>
		protected abstract void AddView(T view);

		/// <summary>
		/// Removes a view from the layout container.
		/// </summary>
		protected abstract void RemoveView(T view);

		/// <summary>
		/// Dispatches the execution of a method to the main UI thread.
		/// Implementations should use platform-specific constructs or libraries
		/// to dispatch to the UI thread.
		/// </summary>
		/// <param name="action">The method to execute on the main thread.</param>
		/// <param name="arg1">A parameter to pass to the method.</param>
		/// <param name="arg2">A parameter to pass to the method.</param>
		protected abstract void DispatchToMainThread(Action2<object, object> action, object arg1, object arg2);

		/// <summary>
		/// Redraws the layout on the main thread. You should only
		/// call this manually when you know the layout needs to be refreshed.
		/// </summary>
		public abstract void Layout();

		/// <summary>
		/// Gets the local view so that media streams can be rendered to it.
		/// </summary>
		/// <returns>The local view.</returns>
		public T GetLocalView()
		{
			return LocalView;
		}

		/// <summary>
		/// Sets the local view.
		/// </summary>
		/// <param name="localMedia">The local media.</param>
		/// <returns>Whether or not the assignment was successful.</returns>
		public bool SetLocalMedia(IViewableMedia<T> localMedia)
		{
			if (localMedia == null)
			{
				return false;
			}
			return SetLocalView(localMedia.View);
		}

		/// <summary>
		/// Sets the local view.
		/// </summary>
		/// <param name="view">The view to assign as local.</param>
		/// <returns>Whether or not the assignment was successful.</returns>
		public bool SetLocalView(T view)
		{
			if (view == null)
			{
				Log.Warn("Could not set local view. The view cannot be null.");
				return false;
			}
			if (view != null)
			{
				try
				{
					// The change happens later on the main thread; true only means it was
					// dispatched, not that the view has been applied.
					DispatchToMainThread(SetLocalViewUI, view, null);
				}
				catch (Exception e)
				{
					Log.Error("Could not set local view.", e);
				}
			}
			return true;
		}

		/// <summary>
		/// Unsets the current local view.
		/// </summary>
		/// <returns>Whether or not the unset was successful.</returns>
		public bool UnsetLocalView()
		{
			// This reads LocalView at call time, so a set that is still waiting to be dispatched
			// is not seen here.
			var currentView = GetLocalView();
			if (currentView == null)
			{
				Log.Warn("Could not unset local view. A view does not exist.");
				return false;
			}
			try
			{
				DispatchToMainThread(UnsetLocalViewUI, currentView, null);
			}
			catch (Exception e)
			{
				Log.Error("Could not unset local view.", e);
			}
			return true;
		}

		/// <summary>
		/// Gets the remote view for a given id.
		/// </summary>
		/// <param name="id">The id of the view to get.</param>
		/// <returns>The view.</returns>
		public T GetRemoteView(string id)
		{
			if (id == null)
			{
				return default(T);
			}
			return GetNewestRemoteView(id);
		}

		private T GetNewestRemoteView(string id)
		{
			var views = GetRemoteViewsInternal(id);
			if (views == null)
			{
				return default(T);
			}
			// A list stored in the table is never empty, so index 0 always exists.
			return views[0];
		}

		private T GetOldestRemoteView(string id)
		{
			var views = GetRemoteViewsInternal(id);
			if (views == null)
			{
				return default(T);
			}
			// The oldest view is removed first, so for an id added twice the first view added goes
			// first.
			return views[views.Count - 1];
		}

		private List<T> GetRemoteViewsInternal(string id)
		{
			if (id == null)
			{
				// Throws rather than returning null, so public callers check for a null id before
				// reaching here.
				throw new Exception("The ID cannot be null.");
			}
			List<T> views = null;
			// The lock is re-entrant, so this also works when called from UI helpers that already
			// hold RemoteViewsLock.
			lock (RemoteViewsLock)
			{
				if (!RemoteViewsTable.TryGetValue(id, out views))
				{
					views = null;
				}
			}
			return views;
		}

		/// <summary>
		/// Adds a remote view for a media.
		/// </summary>
		/// <param name="remoteMedia">The remote media.</param>
		public bool AddRemoteMedia(IViewableMedia<T> remoteMedia)
		{
			if (remoteMedia == null)
			{
				return false;
			}
			return AddRemoteView(remoteMedia.Id, remoteMedia.View);
		}

		/// <summary>
		/// Adds a remote view for a given id.
		/// </summary>
		/// <param name="id">The id to set.</param>
		/// <param name="view">The view to add for the id.</param>
		/// <returns>Whether or not the operation was successful.</returns>
		public bool AddRemoteView(string id, T view)
		{
			if (id == null)
			{
				Log.Warn("Could not add remote view. The ID cannot be null.");
				return false;
			}
			if (view == null)
			{
				Log.Warn("Could not add remote view. The view cannot be null.");
				return false;
			}
			try
			{
				// Adding an id that already has views stacks the new view in front instead of
				// replacing the old one.
				DispatchToMainThread(AddRemoteViewUI, id, view);
			}
			catch (Exception e)
			{
				Log.Error("Could not add remote view.", e);
			}
			return true;
		}

		/// <summary>
		/// Removes a remote media.
		/// </summary>
		/// <param name="remoteMedia">The remote media.</param>
		public bool RemoveRemoteMedia(IViewableMedia<T> remoteMedia)
		{
			if (remoteMedia == null)
			{
				return false;
			}
			return RemoveRemoteView(remoteMedia.Id);
		}

		/// <summary>
		/// Removes a remote view for a given id.
		/// </summary>
		/// <param name="id">The id to remove.</param>
		/// <returns>Whether or not the removal was successful.</returns>
		public bool RemoveRemoteView(string id)
		{
			if (id == null)
			{
				Log.Warn("Could not remove remote view. The ID cannot be null.");
				return false;
			}
			// Resolved before dispatching, so the removal targets whichever view was oldest at
			// call time.
			var viewToRemove = GetOldestRemoteView(id);
			if (viewToRemove != null)
			{
				try
				{
					// With no view for the id, nothing is dispatched, yet the method still returns
					// true.
					DispatchToMainThread(RemoveRemoteViewUI, id, viewToRemove);
				}
				catch (Exception e)
				{
					Log.Error("Could not remove remote view.", e);
				}
			}
			return true;
		}

		/// <summary>
		/// Swaps remote media.
		/// </summary>
		/// <param name="remoteMediaToRemove">The remote media to remove.</param>
		/// <param name="remoteMediaToAdd">The remote media to add.</param>
		public bool SwapRemoteMedia(IViewableMedia<T> remoteMediaToRemove, IViewableMedia<T> remoteMediaToAdd)
		{
			if (remoteMediaToRemove == null)
			{
				return false;
			}
			if (remoteMediaToAdd == null)
			{
				return false;
			}
			return SwapRemoteView(remoteMediaToRemove.Id, remoteMediaToAdd.Id, remoteMediaToAdd.View);
		}

		/// <summary>
		/// Swaps remove views for a given id.
		/// </summary>
		/// <param name="idToRemove">The id to remove.</param>
		/// <param name="idToAdd">The id to add.</param>
		/// <param name="viewToAdd">The view to add for the id.</param>
		/// <returns>Whether or not the swapping was successful.</returns>
		public bool SwapRemoteView(string idToRemove, string idToAdd, T viewToAdd)
		{
			if (idToRemove == null)
			{
				Log.Warn("Could not swap remote view. The ID to remove cannot be null.");
				return false;
			}
			if (idToAdd == null)
			{
				Log.Warn("Could not swap remote view. The ID to add cannot be null.");
				return false;
			}
			if (viewToAdd == null)
			{
				Log.Warn("Could not swap remote view. The view to add cannot be null.");
				return false;
			}
			DoSwapRemoteView(idToRemove, GetOldestRemoteView(idToRemove), idToAdd, viewToAdd);
			return true;
		}

		private void DoSwapRemoteView(string idToRemove, T viewToRemove, string idToAdd, T viewToAdd)
		{
			try
			{
				// Remove and add run in one dispatch, so no Layout or other UI work can land
				// between them.
				DispatchToMainThread((unused1, unused2) =>
				{
					if (viewToRemove != null)
					{
						RemoveRemoteViewUI(idToRemove, viewToRemove);
					}
					// The add goes ahead even if there was nothing to remove.
					AddRemoteViewUI(idToAdd, viewToAdd);
				}, null, null);
			}
			catch (Exception e)
			{
				Log.Error("Could not swap remote view.", e);
			}
		}

		/// <summary>
		/// Gets a set of remote views for a given set of ids.
		/// </summary>
		/// <param name="ids">The ids to get.</param>
		/// <returns>The views.</returns>
		public List<T> GetRemoteViews(string[] ids)
		{
			if (ids == null)
			{
				throw new Exception("Could not get remote views. The IDs cannot be null.");
			}
			var views = new List<T>();
			// Holding the lock across the whole loop gives a consistent snapshot; ids that are
			// null or unknown yield default(T) at the same position.
			lock (RemoteViewsLock)
			{
				foreach (var id in ids)
				{
					views.Add(GetRemoteView(id));
				}
			}
			return views;
		}

		/// <summary>
		/// Adds a set of remote views for a given set of ids.
		/// </summary>
		/// <param name="ids">The ids to set.</param>
		/// <param name="views">The views to add for the ids.</param>
		/// <returns>Whether or not the operation was successful.</returns>
		public bool AddRemoteViews(string[] ids, T[] views)
		{
			if (ids == null)
			{
				Log.Warn("Could not add remote views. The IDs cannot be null.");
				return false;
			}
			if (views == null)
			{
				Log.Warn("Could not add remote views. The views cannot be null.");
				return false;
			}
			if (ids.Length != views.Length)
			{
				Log.Warn("Could not add remote views. The number of IDs and views must match.");
				return false;
			}
			try
			{
				DispatchToMainThread(AddRemoteViewsUI, ids, views);
			}
			catch (Exception e)
			{
				Log.Error("Could not add remote views.", e);
			}
			return true;
		}

		/// <summary>
		/// Removes a set of remote views for a given set of ids.
		/// </summary>
		/// <param name="ids">The ids to remove.</param>
		/// <returns>Whether or not the removal was successful.</returns>
		public bool RemoveRemoteViews(string[] ids)
		{
			if (ids == null)
			{
				Log.Warn("Could not remove remote views. The IDs cannot be null.");
				return false;
			}
			try
			{
				// The views are resolved now, in the same order as ids, so index a in the UI
				// callback matches ids[a]; a default(T) entry is still passed to
				// RemoveRemoteViewUI.
				DispatchToMainThread(RemoveRemoteViewsUI, ids, GetRemoteViews(ids));
			}
			catch (Exception e)
			{
				Log.Error("Could not remove remote views.", e);
			}
			return true;
		}

		/// <summary>
		/// Swaps remove views for a given set of ids.
		/// </summary>
		/// <param name="idsToRemove">The ids to remove.</param>
		/// <param name="idsToAdd">The ids to add.</param>
		/// <param name="viewsToAdd">The views to add for the ids.</param>
		/// <returns>Whether or not the swapping was successful.</returns>
		public bool SwapRemoteViews(string[] idsToRemove, string[] idsToAdd, T[] viewsToAdd)
		{
			if (idsToRemove == null)
			{
				Log.Warn("Could not swap remote views. The IDs to remove cannot be null.");
				return false;
			}
			if (idsToAdd == null)
			{
				Log.Warn("Could not swap remote views. The IDs to add cannot be null.");
				return false;
			}
			if (viewsToAdd == null)
			{
				Log.Warn("Could not swap remote views. The views to add cannot be null.");
				return false;
			}
			if (idsToAdd.Length != viewsToAdd.Length)
			{
				Log.Warn("Could not swap remote views. The number of IDs and views to add must match.");
				return false;
			}
			DoSwapRemoteViews(idsToRemove, GetRemoteViews(idsToRemove), idsToAdd, viewsToAdd);
			return true;
		}

		private void DoSwapRemoteViews(string[] idsToRemove, List<T> viewsToRemove, string[] idsToAdd, T[] viewsToAdd)
		{
			try
			{
				DispatchToMainThread((unused1, unused2) =>
				{
					RemoveRemoteViewsUI(idsToRemove, viewsToRemove);
					AddRemoteViewsUI(idsToAdd, viewsToAdd);
				}, null, null);
			}
			catch (Exception e)
			{
				Log.Error("Could not swap remote views.", e);
			}
		}

		/// <summary>
		/// Gets a list of the current ids of all remote views.
		/// </summary>
		/// <returns>The list of ids.</returns>
		public string[] GetRemoteViewIds()
		{
			var ids = new List<string>();
			lock (RemoteViewsLock)
			{
				// Copied under the lock so callers get a snapshot array that later table changes
				// will not affect.
				foreach (var key in RemoteViewsTable.Keys)
				{
					ids.Add(key);
				}
			}
			return ids.ToArray();
		}

		/// <summary>
		/// Gets a list of the current remote views.
		/// </summary>
		/// <returns>The list of remote views.</returns>
		public List<T> GetRemoteViews()
		{
			return GetRemoteViews(GetRemoteViewIds());
		}

		/// <summary>
		/// Removes all remote views.
		/// </summary>
		public void RemoveRemoteViews()
		{
			var ids = new List<string>();
			var views = new List<T>();
			lock (RemoteViewsLock)
			{
				foreach (var entry in RemoteViewsTable)
				{
					foreach (var view in entry.Value)
					{
						ids.Add(entry.Key);
						views.Add(view);
					}
				}
			}
			try
			{
				DispatchToMainThread(RemoveRemoteViewsUI, ids.ToArray(), views);
			}
			catch (Exception e)
			{
				Log.Error("Could not remove remote views.", e);
			}
		}

		/// <summary>
		/// Removes all remote views and clears the local view.
		/// </summary>
		public void Reset()
		{
			RemoveRemoteViews();
			UnsetLocalView();
		}

		private void SetLocalViewUI(object viewObj, object unused)
		{
			// Any existing local view is removed from the container before the new one is added,
			// so only one local view is ever shown.
			var view = (T)viewObj;
			var currentView = LocalView;
			if (currentView != null)
			{
				RemoveView(currentView);
			}
			LocalView = view;
			AddView(view);
			Layout();
		}

		private void UnsetLocalViewUI(object viewObj, object unused)
		{
			var view = (T)viewObj;
			LocalView = default(T);
			RemoveView(view);
			Layout();
		}

		private void AddRemoteViewUI(object idObj, object viewObj)
		{
			var id = (string)idObj;
			var view = (T)viewObj;
			lock (RemoteViewsLock)
			{
				// A new list is built and stored rather than editing the old one in place, so
				// lists already handed out are never changed.
				var views = new List<T>();
				views.Add(view);
				var currentViews = GetRemoteViewsInternal(id);
				if (currentViews != null)
				{
					views.AddRange(currentViews);
				}
				AddView(view);
				RemoteViewsTable[id] = views;
				if (!InBatch)
				{
					Layout();
				}
			}
		}

		private void RemoveRemoteViewUI(object idObj, object viewObj)
		{
			var id = (string)idObj;
			var view = (T)viewObj;
			lock (RemoteViewsLock)
			{
				var views = new List<T>();
				var currentViews = GetRemoteViewsInternal(id);
				if (currentViews != null)
				{
					views.AddRange(currentViews);
				}
				// List.Remove removes only the first equal entry; if the view is missing, the list
				// is left unchanged.
				views.Remove(view);
				RemoveView(view);
				if (views.Count == 0)
				{
					RemoteViewsTable.Remove(id);
				}
				else
				{
					RemoteViewsTable[id] = views;
				}
				if (!InBatch)
				{
					Layout();
				}
			}
		}

		private void AddRemoteViewsUI(object idsObj, object viewsObj)
		{
			var ids = (string[])idsObj;
			var views = (T[])viewsObj;
			lock (RemoteViewsLock)
			{
				// InBatch is set and cleared inside the lock, so a single add or remove from
				// another thread cannot see it part-way through.
				InBatch = true;
				for (var a = 0; a < ids.Length; a++)
				{
					// The caller has already checked that ids and views have the same length.
					AddRemoteViewUI(ids[a], views[a]);
				}
				InBatch = false;
				Layout();
			}
		}

		private void RemoveRemoteViewsUI(object idsObj, object viewsObj)
		{
			var ids = (string[])idsObj;
			var views = (List<T>)viewsObj;
			lock (RemoteViewsLock)
			{
				InBatch = true;
				for (var a = 0; a < ids.Length; a++)
				{
					// views has one entry per id in the same order, so views[a] belongs to
					// ids[a]; an id may repeat when it has several views.
					RemoveRemoteViewUI(ids[a], views[a]);
				}
				InBatch = false;
				Layout();
			}
		}

		/// <summary>
		/// Redraws the layout on the main thread. You should only 
		/// call this manually when you know the layout needs to be refreshed.
		/// </summary>
		public void LayoutOnMainThread()
		{
			// Safe to call from any thread, because the actual Layout call runs through the
			// dispatcher.
			DispatchToMainThread(LayoutOnMainThreadUI, null, null);
		}

		private void LayoutOnMainThreadUI(object unused1, object unused2)
		{
			Layout();
		}
	}
}
