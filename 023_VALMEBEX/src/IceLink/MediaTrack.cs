/*
 * Models a media track as an ordered chain of elements. Each Next call links the new element to
 * the current tail and then appends it. A branch at the tail fans the chain out into parallel
 * tracks, and a later input is attached to every open leaf of those tracks, merging them; a sink
 * at the tail closes the track. Most properties are computed on demand from the head element
 * (source, input, disabled, deactivated) or the tail (sink, output, paused), descending into
 * branches where needed. Source and sink operations are forwarded to the resolved source or active
 * sink, or complete with an empty or rejected future when there is none.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using VALMEBEX;

namespace VALMEBEX.IceLink
{
    [System.Runtime.InteropServices.ComVisible(true)]
    public abstract class MediaTrack<
        TIOutput, TIOutputCollection, TIInput, TIInputCollection, TIElement,
        TSource, TSink, TPipe, TTrack, TBranch,
        TFrame, TBuffer, TBufferCollection, TFormat> : MediaTrackBase, IMediaTrack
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

        // Generated once per track and read-only afterwards.
        private String _Id = Utility.GenerateId();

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

        // MediaBranch.Destroy reads this flag: a persistent track is skipped when its branch is
        // destroyed.
        public bool Persistent
        {
            get;
            set;
        }

        // The chain in order from head to tail, supplied by the subclass; every head and tail
        // property and every search below reads it.
        public abstract TIElement[] Elements
        {
            get;
        }

        // OnStarted and OnStopped fire through RaiseOnStarted and RaiseOnStopped; OnDestroyed
        // fires from Destroy.
        public override event Action0 OnStarted;
        public override event Action0 OnStopped;
        public override event Action0 OnDestroyed;

        public TIElement FirstElement
        {
            get
            {
                return Utility.FirstOrDefault(Elements);
            }
        }

        public TIElement LastElement
        {
            get
            {
                return Utility.LastOrDefault(Elements);
            }
        }

        // Delegates to the head element only. An empty track is never deactivated, and setting the
        // value on an empty track does nothing.
        public bool Deactivated
        {
            get
            {
                TIElement firstElement = FirstElement;
                return firstElement != null && firstElement.Deactivated;
            }
            set
            {
                TIElement firstElement = FirstElement;
                if (firstElement != null)
                {
                    firstElement.Deactivated = value;
                }
            }
        }

        // Read from the head element; MediaBranch uses this flag to decide which of its tracks are
        // active.
        public bool Disabled
        {
            get
            {
                TIElement firstElement = FirstElement;
                return firstElement != null && firstElement.Disabled;
            }
        }

        // Unlike Disabled, the pause state comes from the tail element.
        public bool Paused
        {
            get
            {
                TIElement lastElement = LastElement;
                return lastElement != null && lastElement.Paused;
            }
        }

        // Null unless the head is an input, so a branch at the head yields null even if its tracks
        // have inputs.
        public TFormat InputFormat
        {
            get
            {
                TIElement firstElement = FirstElement;
                if (firstElement != null && IsInput(firstElement))
                {
                    return ((TIInput)firstElement).InputFormat;
                }
                return null;
            }
        }

        public TFormat OutputFormat
        {
            get
            {
                TIElement lastElement = LastElement;
                if (lastElement != null && IsOutput(lastElement))
                {
                    return ((TIOutput)lastElement).OutputFormat;
                }
                return null;
            }
        }

        // Only the head can be the source; any other head gives the default.
        public TSource Source
        {
            get
            {
                TIElement firstElement = FirstElement;
                if (firstElement != null && IsSource(firstElement))
                {
                    return (TSource)firstElement;
                }
                return default(TSource);
            }
        }

        public TSink Sink
        {
            get
            {
                TIElement lastElement = LastElement;
                if (lastElement != null && IsSink(lastElement))
                {
                    return (TSink)lastElement;
                }
                return default(TSink);
            }
        }

        // Collects sinks recursively. A sink at the tail is returned alone, and a branch at the
        // tail contributes the sinks of each of its tracks, nested branches included. For example,
        // a tail branch whose tracks end in sink A and in branch{B, C} gives [A, B, C].
        public TSink[] Sinks
        {
            get
            {
                List<TSink> sinks = new List<TSink>();

                TIElement lastElement = LastElement;
                if (IsSink(lastElement))
                {
                    sinks.Add((TSink)lastElement);
                }
                else if (IsBranch(lastElement))
                {
                    foreach (TTrack track in ((TBranch)lastElement).Tracks)
                    {
                        if (track != null)
                        {
                            sinks.AddRange(track.Sinks);
                        }
                    }
                }

                return ArrayFromSinks(sinks);
            }
        }

        // Prefers the tail sink if it is not disabled. Otherwise, when the tail is a branch, it
        // follows that branch's first active track down recursively. A disabled tail sink with no
        // branch gives the default.
        public TSink ActiveSink
        {
            get
            {
                TSink sink = Sink;
                // The cast goes through object because C# has no direct conversion from a type
                // parameter to an unrelated class type; it throws InvalidCastException at runtime
                // if the sink is not that MediaSink type.
                if (sink != null && !((MediaSink<TIOutput, TIOutputCollection, TIInput, TSink, TFrame, TBuffer, TBufferCollection, TFormat>)(object)sink).Disabled)
                {
                    return sink;
                }

                TIElement lastElement = LastElement;
                if (IsBranch(lastElement))
                {
                    TTrack track = ((TBranch)lastElement).ActiveTrack;
                    if (track != null)
                    {
                        return track.ActiveSink;
                    }
                }

                return default(TSink);
            }
        }

        // Takes the first entry of Inputs, so with a branch at the head it is the head input of
        // the first branch track that has one.
        public TIInput Input
        {
            get
            {
                TIInput[] inputs = Inputs;
                if (inputs.Length == 0)
                {
                    return null;
                }
                return inputs[0];
            }
        }

        public TIInput[] Inputs
        {
            get
            {
                // Mirrors Sinks at the head: either the head input itself, or, for a branch at the
                // head, the inputs of every branch track gathered recursively, with null tracks
                // skipped.
                List<TIInput> inputs = new List<TIInput>();

                TIElement firstElement = FirstElement;
                if (IsInput(firstElement))
                {
                    inputs.Add((TIInput)firstElement);
                }
                else if (IsBranch(firstElement))
                {
                    foreach (TTrack track in ((TBranch)firstElement).Tracks)
                    {
                        if (track != null)
                        {
                            inputs.AddRange(track.Inputs);
                        }
                    }
                }

                return ArrayFromInputs(inputs);
            }
        }

        public TIOutput Output
        {
            get
            {
                TIOutput[] outputs = Outputs;
                if (outputs.Length == 0)
                {
                    return null;
                }
                return outputs[0];
            }
        }

        public TIOutput[] Outputs
        {
            get
            {
                // Same recursion at the tail: the tail output itself, or the outputs of each track
                // of a tail branch.
                List<TIOutput> outputs = new List<TIOutput>();

                TIElement lastElement = LastElement;
                if (IsOutput(lastElement))
                {
                    outputs.Add((TIOutput)lastElement);
                }
                else if (IsBranch(lastElement))
                {
                    foreach (TTrack track in ((TBranch)lastElement).Tracks)
                    {
                        if (track != null)
                        {
                            outputs.AddRange(track.Outputs);
                        }
                    }
                }

                return ArrayFromOutputs(outputs);
            }
        }

        // In this state Next(TIInput) merges the branch and Next(TBranch) is refused.
        public bool IsBranched
        {
            get
            {
                return !IsEmpty && IsBranch(LastElement);
            }
        }

        // A sink at the tail closes the track. Both Next overloads throw afterwards, and
        // AddToBranch skips tracks in this state.
        public bool IsTerminated
        {
            get
            {
                return !IsEmpty && IsSink(LastElement);
            }
        }

        public bool IsEmpty
        {
            get
            {
                return FirstElement == null;
            }
        }

        #endregion

        protected void RaiseOnStarted()
        {
            // The delegate is copied to a local first, so an unsubscribe on another thread between
            // the null check and Invoke cannot lead to a call on null.
            Action0 onStarted = OnStarted;
            if (onStarted != null)
            {
                onStarted.Invoke();
            }
        }

        protected void RaiseOnStopped()
        {
            Action0 onStopped = OnStopped;
            if (onStopped != null)
            {
                onStopped.Invoke();
            }
        }

        #region Methods

        // Next reads the old tail through Elements and links to it before calling this, so the
        // order of those two steps matters.
        protected abstract void AddElement(TIElement element);

        protected abstract TIOutput[] ArrayFromOutputs(List<TIOutput> outputs);

        protected abstract TSink[] ArrayFromSinks(List<TSink> sinks);

        protected abstract TIInput[] ArrayFromInputs(List<TIInput> inputs);

        // Next(TTrack[]) calls this to wrap plain tracks in the subclass's branch type.
        protected abstract TBranch BranchFromTracks(TTrack[] tracks);

        protected abstract Boolean IsBranch(TIElement element);

        protected abstract Boolean IsSource(TIElement element);

        protected abstract Boolean IsPipe(TIElement element);

        protected abstract Boolean IsSink(TIElement element);

        protected abstract Boolean IsStream(TIElement element);

        protected abstract Boolean IsInput(TIElement element);

        protected abstract Boolean IsOutput(TIElement element);

        // Appends an input after the tail and returns this track for chaining; null is ignored.
        // Streams and terminated tracks are refused with an exception before anything is linked.
        // If the tail is a branch, next is wired to every open leaf of it; otherwise next becomes
        // an output of the tail.
        public TTrack Next(TIInput next)
        {
            if (next != null)
            {
                if (IsStream(next))
                {
                    throw new Exception("A stream cannot belong to a media track.");
                }

                if (IsTerminated)
                {
                    throw new Exception("Cannot add to a terminated track.");
                }

                if (!IsEmpty)
                {
                    // For example, on [source, branch{[pipeA], [sinkB]}], Next(pipeC) connects
                    // pipeA to pipeC and skips the terminated [sinkB] track. It then appends
                    // pipeC, so the chain reads source, branch, pipeC.
                    if (IsBranched)
                    {
                        AddToBranch((TBranch)LastElement, next);
                    }
                    else
                    {
                        ((TIOutput)LastElement).AddOutput(next);
                    }
                }
                // An empty track just takes next as its head, with nothing to link.
                AddElement(next);
            }

            return (TTrack)this;
        }

        // Walks the branch's tracks depth-first and attaches next after the tail of each track
        // that is neither empty nor terminated. Nested branches are descended rather than linked,
        // so next connects only to tails that are not branches.
        private void AddToBranch(TBranch branch, TIInput next)
        {
            foreach (TTrack track in branch.Tracks)
            {
                if (track != null && !track.IsTerminated && !track.IsEmpty)
                {
                    if (track.IsBranched)
                    {
                        AddToBranch((TBranch)track.LastElement, next);
                    }
                    else
                    {
                        ((TIOutput)track.LastElement).AddOutput(next);
                    }
                }
            }
        }

        // Forks the chain: the current tail feeds the head of each non-empty branch track, and the
        // branch becomes the new tail. A track that already ends in a branch has to be merged with
        // Next(TIInput) first, and a terminated track cannot fork; null is ignored.
        public TTrack Next(TBranch branch)
        {
            if (branch != null)
            {
                if (IsBranched)
                {
                    throw new Exception("Cannot branch a branched track. Try merging first.");
                }

                if (IsTerminated)
                {
                    throw new Exception("Cannot branch a terminated track.");
                }

                if (!IsEmpty)
                {
                    foreach (TTrack track in branch.Tracks)
                    {
                        // Empty branch tracks get no link here, and AddToBranch later skips them
                        // as well.
                        if (track != null && !track.IsEmpty)
                        {
                            ((TIOutput)LastElement).AddOutput((TIInput)track.FirstElement);
                        }
                    }
                }
                
                AddElement(branch);
            }

            return (TTrack)this;
        }

        // Wraps the tracks with the subclass's BranchFromTracks and forks with the result.
        public TTrack Next(TTrack[] tracks)
        {
            return Next(BranchFromTracks(tracks));
        }

        public TIElement FindElement(Function1<TIElement, Boolean> where)
        {
            return FindElement(where, true);
        }

        public TIElement FindElement(Function1<TIElement, Boolean> where, Boolean recurse)
        {
            // Builds the full match list and returns its first entry in pre-order, or the default
            // when nothing matches.
            List<TIElement> elements = FindElements(where, recurse);
            if (elements.Count == 0)
            {
                return default(TIElement);
            }
            return elements[0];
        }

        public List<TIElement> FindElements(Function1<TIElement, Boolean> where)
        {
            return FindElements(where, true);
        }

        public List<TIElement> FindElements(Function1<TIElement, Boolean> where, Boolean recurse)
        {
            // Pre-order search: each element is tested, and when recurse is true a branch is
            // tested itself before its tracks are searched in order. For example, [S, B{[P1],
            // [P2]}] with a predicate that matches everything gives [S, B, P1, P2], or [S, B]
            // without recursion.
            List<TIElement> elements = new List<TIElement>();
            foreach (TIElement element in Elements)
            {
                if (where(element))
                {
                    elements.Add(element);
                }
                if (recurse && IsBranch(element))
                {
                    foreach (TTrack track in ((TBranch)element).Tracks)
                    {
                        elements.AddRange(track.FindElements(where, recurse));
                    }
                }
            }

            return elements;
        }

        public T FindElement<T>() where T : TIElement
        {
            return FindElement<T>(true);
        }

        public T FindElement<T>(Boolean recurse) where T : TIElement
        {
            List<T> elements = FindElements<T>(recurse);
            if (elements.Count == 0)
            {
                return default(T);
            }
            return elements[0];
        }

        public List<T> FindElements<T>() where T : TIElement
        {
            return FindElements<T>(true);
        }

        public List<T> FindElements<T>(Boolean recurse) where T : TIElement
        {
            // Uses the same traversal but selects by runtime type; a null element fails the is
            // test and is never returned.
            List<T> elements = new List<T>();
            foreach (TIElement element in Elements)
            {
                if (element is T)
                {
                    elements.Add((T)element);
                }
                if (recurse && IsBranch(element))
                {
                    foreach (TTrack track in ((TBranch)element).Tracks)
                    {
                        elements.AddRange(track.FindElements<T>(recurse));
                    }
                }
            }

            return elements;
        }

        public override Boolean Destroy()
        {
            // Destroys every non-persistent element in chain order, including a branch element,
            // which then destroys its own non-persistent tracks. OnDestroyed fires only if at
            // least one element reports that it was destroyed, and that result is returned.
            Boolean didDestroy = false;

            foreach (TIElement element in Elements)
            {
                if (!element.Persistent)
                {
                    if (element.Destroy())
                    {
                        didDestroy = true;
                    }
                }
            }

            if (didDestroy)
            {
                Action0 onDestroyed = OnDestroyed;
                if (onDestroyed != null)
                {
                    onDestroyed.Invoke();
                }
            }

            return didDestroy;
        }

        public override Boolean Muted
        {
            // Any muted element makes the track muted. Setting the value applies to every element,
            // persistent or not.
            get
            {
                foreach (TIElement element in Elements)
                {
                    if (element.Muted)
                    {
                        return true;
                    }
                }
                return false;
            }
            set
            {
                foreach (TIElement element in Elements)
                {
                    element.Muted = value;
                }
            }
        }

        #region JSON Methods

        public String PipelineJson
        {
            get
            {
                // Delegates entirely to the head element. An empty track gives the JSON literal
                // null, which MediaBranch.PipelineJson places as an array entry.
                TIElement element = FirstElement;

                if (element != null)
                {
                    return element.PipelineJson;
                }

                return "null";
            }
        }

        #endregion

        #endregion

        // Resolves at once with an empty array when the head is not a source, so callers always
        // receive a future to wait on.
        public override Future<SourceInput[]> GetSourceInputs()
        {
            TSource source = Source;
            if (source != null)
            {
                return ((MediaSource<TIOutput, TIInput, TIInputCollection, TSource, TFrame, TBuffer, TBufferCollection, TFormat>)(object)source).GetInputs();
            }

            Promise<SourceInput[]> promise = new Promise<SourceInput[]>();
            promise.Resolve(new SourceInput[0]);
            return promise;
        }

        // Uses ActiveSink rather than Sink, so a track ending in a branch reports the outputs of
        // the first active sink found down its branches.
        public override Future<SinkOutput[]> GetSinkOutputs()
        {
            TSink sink = ActiveSink;
            if (sink != null)
            {
                return ((MediaSink<TIOutput, TIOutputCollection, TIInput, TSink, TFrame, TBuffer, TBufferCollection, TFormat>)(object)sink).GetOutputs();
            }

            Promise<SinkOutput[]> promise = new Promise<SinkOutput[]>();
            promise.Resolve(new SinkOutput[0]);
            return promise;
        }

        // Null when the head is not a source, and setting the value then does nothing.
        public override SourceInput SourceInput
        {
            get
            {
                TSource source = Source;
                if (source != null)
                {
                    return ((MediaSource<TIOutput, TIInput, TIInputCollection, TSource, TFrame, TBuffer, TBufferCollection, TFormat>)(object)source).Input;
                }
                return null;
            }

            set
            {
                TSource source = Source;
                if (source != null)
                {
                    ((MediaSource<TIOutput, TIInput, TIInputCollection, TSource, TFrame, TBuffer, TBufferCollection, TFormat>)(object)source).Input = value;
                }
            }
        }

        // Reads and writes go to ActiveSink, so they may reach a sink inside a nested branch.
        public override SinkOutput SinkOutput
        {
            get
            {
                TSink sink = ActiveSink;
                if (sink != null)
                {
                    return ((MediaSink<TIOutput, TIOutputCollection, TIInput, TSink, TFrame, TBuffer, TBufferCollection, TFormat>)(object)sink).Output;
                }
                return null;
            }

            set
            {
                TSink sink = ActiveSink;
                if (sink != null)
                {
                    ((MediaSink<TIOutput, TIOutputCollection, TIInput, TSink, TFrame, TBuffer, TBufferCollection, TFormat>)(object)sink).Output = value;
                }
            }
        }

        // Unlike GetSourceInputs, a missing source counts as an error here: the future is rejected
        // instead of resolved.
        public override Future<Object> ChangeSourceInput(SourceInput sourceInput)
        {
            TSource source = Source;
            if (source != null)
            {
                return ((MediaSource<TIOutput, TIInput, TIInputCollection, TSource, TFrame, TBuffer, TBufferCollection, TFormat>)(object)source).ChangeInput(sourceInput);
            }

            Promise<Object> promise = new Promise<Object>();
            promise.Reject(new Exception("Track has no source."));
            return promise;
        }

        // The future is rejected when no active sink exists, for example when the tail sink is
        // disabled and there is no branch to fall back on.
        public override Future<Object> ChangeSinkOutput(SinkOutput sinkOutput)
        {
            TSink sink = ActiveSink;
            if (sink != null)
            {
                return ((MediaSink<TIOutput, TIOutputCollection, TIInput, TSink, TFrame, TBuffer, TBufferCollection, TFormat>)(object)sink).ChangeOutput(sinkOutput);
            }

            Promise<Object> promise = new Promise<Object>();
            promise.Reject(new Exception("Track has no active sink."));
            return promise;
        }
    }
}
