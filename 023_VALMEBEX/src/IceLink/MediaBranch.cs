/*
 * Groups parallel media tracks into one element that can occupy a slot in a track's chain. Status
 * is recomputed from the tracks on each read: Disabled, Deactivated and Paused need at least one
 * relevant track and agreement among all of them, while Muted is true if any track is muted.
 * Setters fan out to the tracks. The private track list is filled only by the constructor, the
 * subclass supplies the concrete array type through ArrayFromTracks, and Destroy tears down
 * non-persistent tracks on its first call only.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using VALMEBEX;

namespace VALMEBEX.IceLink
{
    [System.Runtime.InteropServices.ComVisible(true)]
    public abstract class MediaBranch<
        TIOutput, TIOutputCollection, TIInput, TIInputCollection, TIElement,
        TSource, TSink, TPipe, TTrack, TBranch,
        TFrame, TBuffer, TBufferCollection, TFormat> : Dynamic, IMediaElement
        where TIOutput : class, IMediaOutput<TIOutput, TIInput, TFrame, TBuffer, TBufferCollection, TFormat>, TIElement
        where TIOutputCollection : IMediaOutputCollection<TIOutput, TIInput, TFrame, TBuffer, TBufferCollection, TFormat, TIOutputCollection>
        where TIInput : class, IMediaInput<TIOutput, TIInput, TFrame, TBuffer, TBufferCollection, TFormat>, TIElement
        where TIInputCollection : IMediaInputCollection<TIOutput, TIInput, TFrame, TBuffer, TBufferCollection, TFormat, TIInputCollection>
        where TIElement : IMediaElement
        where TSource : TIOutput
        where TSink : TIInput
        where TPipe : TIInput
        where TTrack : MediaTrack<TIOutput, TIOutputCollection, TIInput, TIInputCollection, TIElement, TSource, TSink, TPipe, TTrack, TBranch, TFrame, TBuffer, TBufferCollection, TFormat>
        where TBranch : MediaBranch<TIOutput, TIOutputCollection, TIInput, TIInputCollection, TIElement, TSource, TSink, TPipe, TTrack, TBranch, TFrame, TBuffer, TBufferCollection, TFormat>, TIElement
        where TFrame : MediaFrame<TBuffer, TBufferCollection, TFormat, TFrame>
        where TBuffer : MediaBuffer<TFormat, TBuffer>
        where TBufferCollection : MediaBufferCollection<TBuffer, TBufferCollection, TFormat>
        where TFormat : MediaFormat<TFormat>
    {
        #region Fields

        private Boolean Destroyed;
        // Generated once per instance; Id has no setter, so it never changes.
        private String _Id = Utility.GenerateId();
        private List<TTrack> _Tracks = new List<TTrack>();
        // Guards only the Destroyed flag, so concurrent Destroy calls agree on which single call
        // proceeds.
        private Object DestroyLock = new Object();

        #endregion

        #region Properties

        public String Id
        {
            get
            {
                return _Id;
            }
        }

        public abstract String Label
        {
            get;
        }

        public String ExternalId
        {
            get;
            set;
        }

        public Boolean Deactivated
        {
            get
            {
                // Only active (non-disabled) tracks count. The result is true only when there is
                // at least one such track and all of them are deactivated. For example, track A
                // disabled with B and C deactivated gives true, and no active tracks gives false.
                bool deactivated = false;

                TTrack[] tracks = ActiveTracks;
                if (tracks != null && tracks.Length > 0)
                {
                    deactivated = true;
                    foreach (TTrack track in tracks)
                    {
                        if (!track.Deactivated)
                        {
                            deactivated = false;
                            break;
                        }
                    }
                }

                return deactivated;
            }
            set
            {
                // Disabled tracks are left untouched and keep their own deactivated state.
                TTrack[] tracks = ActiveTracks;
                if (tracks != null)
                {
                    foreach (TTrack track in tracks)
                    {
                        track.Deactivated = value;
                    }
                }
            }
        }

        // True only when there is at least one track and every track is disabled.
        public Boolean Disabled
        {
            get
            {
                Boolean disabled = false;

                TTrack[] tracks = Tracks;
                if (tracks != null && tracks.Length > 0)
                {
                    disabled = true;
                    foreach (TTrack track in tracks)
                    {
                        if (!track.Disabled)
                        {
                            disabled = false;
                            break;
                        }
                    }
                }

                return disabled;
            }
        }

        public Boolean Paused
        {
            get
            {
                // Uses the same rule as Deactivated over the active tracks: one running active
                // track makes the result false, and no active tracks also gives false.
                Boolean paused = false;

                TTrack[] tracks = ActiveTracks;
                if (tracks != null && tracks.Length > 0)
                {
                    paused = true;
                    foreach (TTrack track in tracks)
                    {
                        if (!track.Paused)
                        {
                            paused = false;
                            break;
                        }
                    }
                }

                return paused;
            }
        }

        public Boolean Persistent
        {
            get;
            set;
        }

        #region Branched Tracks Methods

        public TTrack ActiveTrack
        {
            get
            {
                // Gives the first non-disabled track in list order; MediaTrack.ActiveSink follows
                // this to find a sink inside a branch.
                return Utility.FirstOrDefault<TTrack>(ActiveTracks);
            }
        }

        public TTrack[] ActiveTracks
        {
            get
            {
                // A fresh list is built on each call, so it reflects each track's current Disabled
                // state and never alters _Tracks.
                List<TTrack> activeTracks = new List<TTrack>();
                foreach (TTrack track in Tracks)
                {
                    if (!track.Disabled)
                    {
                        activeTracks.Add(track);
                    }
                }
                return ArrayFromTracks(activeTracks);
            }
        }

        public TTrack Track
        {
            get
            {
                // Gives the first track even if it is disabled, and null for a branch with no
                // tracks.
                TTrack[] tracks = Tracks;
                if (tracks != null && tracks.Length > 0)
                {
                    return tracks[0];
                }
                return null;
            }
        }

        public TTrack[] Tracks
        {
            get
            {
                return ArrayFromTracks(_Tracks);
            }
        }

        #endregion

        #endregion

        // Lets the subclass produce its own array type from a list; every track-array property
        // here goes through it.
        protected abstract TTrack[] ArrayFromTracks(List<TTrack> tracks);

        #region Constructors

        // A null array and null entries are skipped, so a branch may have zero tracks but never
        // stores a null one.
        public MediaBranch(TTrack[] tracks)
        {
            if (tracks != null)
            {
                foreach (TTrack track in tracks)
                {
                    if (track != null)
                    {
                        _Tracks.Add(track);
                    }
                }
            }
        }

        #endregion

        #region JSON Methods

        public String PipelineJson
        {
            get
            {
                // Wraps each track's pipeline JSON in a JSON array: two tracks give "[t1, t2]", no
                // tracks give "[]", and an empty track contributes the literal null.
                List<String> tracksJson = new List<String>();
                foreach (TTrack track in Tracks)
                {
                    tracksJson.Add(track.PipelineJson);
                }

                return "[" + String.Join(", ", tracksJson.ToArray()) + "]";
            }
        }

        #endregion

        public override String ToString()
        {
            return Label;
        }

        #region Control Methods

        public virtual Boolean Destroy()
        {
            // Only the check-and-set runs under the lock. The first caller sets Destroyed and
            // returns true even if no track gets destroyed; every later call returns false at
            // once.
            lock (DestroyLock)
            {
                if (Destroyed)
                {
                    return false;
                }

                Destroyed = true;
            }

            // Tracks are destroyed outside the lock. Persistent tracks are skipped and outlive the
            // branch.
            foreach (TTrack track in Tracks)
            {
                if (!track.Persistent)
                {
                    ((MediaTrackBase)track).Destroy();
                }
            }

            return true;
        }

        #endregion

        #region Mute Methods

        public Boolean Muted
        {
            get
            {
                // Unlike Paused, a single muted track, disabled or not, makes the whole branch
                // report muted.
                foreach (MediaTrackBase track in Tracks)
                {
                    if (track.Muted)
                    {
                        return true;
                    }
                }
                return false;
            }
            set
            {
                // Applies to every track, including disabled ones.
                foreach (MediaTrackBase track in Tracks)
                {
                    track.Muted = value;
                }
            }
        }

        #endregion
    }
}
