/*
 * Mixes 16-bit PCM audio from any number of sources on a background thread that the constructor
 * starts. Incoming frames go, by synchronization source, into per-source circular buffers. Every
 * FrameDuration milliseconds the loop reads one frame's worth from each buffer, sums the samples
 * and raises the result. The loop runs until DoDestroy clears the active flag.
 */
using System;
using System.Collections.Generic;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Represents an audio mixer.
    /// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
    public class AudioMixer
        : AudioPipe
    {
        /// <summary>
        /// One circular buffer per input synchronization source, created on that source's first
        /// frame; every dictionary access goes through _BuffersLock because DoProcessFrame and Loop
        /// run on different threads.
        /// </summary>
        Dictionary<long, CircularBuffer> _Buffers = new Dictionary<long, CircularBuffer>();
        object _BuffersLock = new object();

        /// <summary>
        /// Specifies the object type.
        /// </summary>
        public override string Label
        {
            get { return "Audio Mixer"; }
        }

        ManagedThread _Thread;
        /// <summary>
        /// Volatile so the loop thread sees DoDestroy clearing it.
        /// </summary>
        volatile bool _ThreadActive;

        /// <summary>
        /// Bytes per 16-bit sample, used in every byte-size calculation below.
        /// </summary>
        const int ShortLength = 2;

        /// <summary>
        /// Gets the frame duration, in milliseconds.
        /// </summary>
        public int FrameDuration { get; private set; }

        /// <summary>
        /// Gets the latency, in milliseconds.
        /// </summary>
        public int Latency { get; private set; }

        /// <summary>
        /// Creates an audio mixer.
        /// </summary>
        /// <param name="config"></param>
        public AudioMixer(AudioConfig config)
            : this(config, 0)
        {
        }

        /// <summary>
        /// Creates an audio mixer.
        /// </summary>
        /// <param name="format"></param>
        public AudioMixer(AudioFormat format)
            : this(format, 0)
        {
        }

        /// <summary>
        /// Creates an audio mixer.
        /// </summary>
        /// <param name="input"></param>
        public AudioMixer(IAudioOutput input)
            : this(input, 0)
        {
        }

        /// <summary>
        /// Creates an audio mixer.
        /// </summary>
        /// <param name="inputs"></param>
        public AudioMixer(IAudioOutput[] inputs)
            : this(inputs, 0)
        {
        }

        /// <summary>
        /// Creates an audio mixer.
        /// </summary>
        /// <param name="config"></param>
        /// <param name="latency"></param>
        public AudioMixer(AudioConfig config, int latency)
            : this(config, latency, 0)
        {
        }

        /// <summary>
        /// Creates an audio mixer.
        /// </summary>
        /// <param name="format"></param>
        /// <param name="latency"></param>
        public AudioMixer(AudioFormat format, int latency)
            : this(format, latency, 0)
        {
        }

        /// <summary>
        /// Creates an audio mixer.
        /// </summary>
        /// <param name="input"></param>
        /// <param name="latency"></param>
        public AudioMixer(IAudioOutput input, int latency)
            : this(input, latency, 0)
        {
        }

        /// <summary>
        /// Creates an audio mixer.
        /// </summary>
        /// <param name="inputs"></param>
        /// <param name="latency"></param>
        public AudioMixer(IAudioOutput[] inputs, int latency)
            : this(inputs, latency, 0)
        {
        }

        /// <summary>
        /// Creates an audio mixer.
        /// </summary>
        /// <param name="config"></param>
        /// <param name="latency"></param>
        /// <param name="frameDuration"></param>
        public AudioMixer(AudioConfig config, int latency, int frameDuration)
            : this(new Pcm.Format(config), latency, frameDuration)
        {
        }

        /// <summary>
        /// Creates an audio mixer.
        /// </summary>
        /// <param name="format"></param>
        /// <param name="latency"></param>
        /// <param name="frameDuration"></param>
        public AudioMixer(AudioFormat format, int latency, int frameDuration)
            : base(format.Clone(), format.Clone())
        {
            // Four random bytes become the 32-bit synchronization source set on the mixed output.
            var synchronizationSourceData = new byte[Int32Library.Size];
            LockedRandomizer.NextBytes(synchronizationSourceData);
            OutputSynchronizationSource = Binary.FromBytes32(synchronizationSourceData, 0, false);

            // Mixing adds raw 16-bit samples, so only PCM is accepted; the throw happens before
            // the thread starts, so a rejected mixer leaves no loop running.
            if (!format.IsPcm)
            {
                throw new Exception("Cannot mix non-PCM audio.");
            }

            // Zero or negative values, which the shorter constructors pass, fall back to 20 ms
            // frames and 200 ms latency.
            if (frameDuration <= 0)
            {
                frameDuration = 20;
            }
            if (latency <= 0)
            {
                latency = 200;
            }

            FrameDuration = frameDuration;
            Latency = latency;

            _ThreadActive = true;
            _Thread = new ManagedThread(Loop);
            _Thread.Start();
        }

        /// <summary>
        /// Creates an audio mixer.
        /// </summary>
        /// <param name="input"></param>
        /// <param name="latency"></param>
        /// <param name="frameDuration"></param>
        public AudioMixer(IAudioOutput input, int latency, int frameDuration)
            : this(input.OutputFormat, latency, frameDuration)
        {
            AddInput(input);
        }

        /// <summary>
        /// Creates an audio mixer.
        /// </summary>
        /// <param name="inputs"></param>
        /// <param name="latency"></param>
        /// <param name="frameDuration"></param>
        public AudioMixer(IAudioOutput[] inputs, int latency, int frameDuration)
            : this(inputs[0].OutputFormat, latency, frameDuration)
        {
            // The first input's output format becomes the mixer format; an empty array throws at
            // inputs[0] before any constructor body runs.
            AddInputs(inputs);
        }

        protected override void DoDestroy()
        {
            // Only signals the loop, which exits after finishing its current pass and sleep; the
            // thread is not waited for here.
            _ThreadActive = false;
        }

        private int CircularBufferLength
        {
            // Capacity in bytes for two latency periods of 16-bit samples: at 48000 Hz, 2 channels
            // and 200 ms latency, 48000 * 2 * 2 * 200 * 2 / 1000 = 76800.
            get { return Config.ClockRate * Config.ChannelCount * ShortLength * Latency * 2 / 1000; }
        }

        protected override void DoProcessFrame(AudioFrame frame, AudioBuffer inputBuffer)
        {
            CircularBuffer buffer;
            lock (_BuffersLock)
            {
                // Lookup and insert share one lock, so two frames from a new source cannot create
                // two buffers.
                if (!_Buffers.TryGetValue(frame.SynchronizationSource, out buffer))
                {
                    // The second argument is one latency period in bytes, half the capacity (38400
                    // in the example above); the buffer uses the output byte order.
                    buffer = new CircularBuffer(CircularBufferLength, Latency * Config.ClockRate * Config.ChannelCount * ShortLength / 1000, OutputFormat.LittleEndian);
                    _Buffers[frame.SynchronizationSource] = buffer;
                }
            }
            buffer.Write(inputBuffer.DataBuffer);
        }

        void Loop(ManagedThread thread)
        {
            // Bytes in one output frame: at 48000 Hz, 2 channels and 20 ms, 48000 * 2 * 2 * 20 /
            // 1000 = 3840.
            var monoDataSize = Config.ClockRate * Config.ChannelCount * ShortLength * FrameDuration / 1000;

            var buffers = new List<CircularBuffer>();

            var clock = new ManagedStopwatch();
            clock.Start();
            double accumulatedMilliseconds = 0;

            while (_ThreadActive)
            {
                thread.LoopBegin();

                var currentMilliseconds = clock.ElapsedMilliseconds;
                // Emits one frame per FrameDuration of elapsed time and catches up after a late
                // wake: with 65 ms elapsed, 40 accumulated and 20 ms frames, frames are raised at
                // 40 and 60, then accumulated reaches 80 and the loop stops.
                while (accumulatedMilliseconds < currentMilliseconds)
                {
                    // The buffer list is copied under the lock, so the lock is not held while
                    // reading and summing.
                    buffers.Clear();
                    lock (_BuffersLock)
                    {
                        foreach (var buffer in _Buffers.Values)
                        {
                            buffers.Add(buffer);
                        }
                    }

                    // sum 16-bit PCM data from different buffers
                    var outputBuffer = DataBufferPool.Instance.Take(monoDataSize, OutputFormat.LittleEndian);
                    {
                        var dataBuffers = new List<DataBuffer>();
                        foreach (var buffer in buffers)
                        {
                            // A source whose buffer returns null is left out of this frame's mix.
                            var dataBuffer = buffer.Read(outputBuffer.Length);
                            if (dataBuffer != null)
                            {
                                dataBuffers.Add(dataBuffer);
                            }
                        }
                        
                        // Zeroed first so that, when no source has data, a silent frame is still
                        // raised and output timing stays regular.
                        outputBuffer.Set(0);
                        if (dataBuffers.Count > 0)
                        {
                            for (var i = 0; i < monoDataSize; i += ShortLength)
                            {
                                var sample = 0;
                                for (var j = 0; j < dataBuffers.Count; j++)
                                {
                                    // Samples at the same byte offset from every source are added
                                    // in an int, so the running total does not wrap while several
                                    // sources are summed.
                                    sample += dataBuffers[j].Read16(i);
                                }
                                outputBuffer.Write16(sample, i);
                            }
                        }
                        // Goes through AudioPipe.RaiseFrame, which applies Volume to this PCM
                        // output before passing it on.
                        RaiseFrame(new AudioFrame(FrameDuration, new AudioBuffer(outputBuffer, OutputFormat)));
                        // Releases the buffer taken from DataBufferPool once RaiseFrame has
                        // returned.
                        outputBuffer.Free();
                    }
                    accumulatedMilliseconds += FrameDuration;
                }

                // Sleeps for elapsed time modulo the frame duration, or for a full frame when that
                // is zero; at 105 ms elapsed and 20 ms frames it sleeps 5 ms.
                int sleepDuration = ((int)currentMilliseconds % FrameDuration);
                ManagedThread.Sleep(sleepDuration == 0 ? FrameDuration : sleepDuration);

                thread.LoopEnd();
            }

            clock.Stop();
        }
    }
}
