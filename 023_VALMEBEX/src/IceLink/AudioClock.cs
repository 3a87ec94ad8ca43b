using System;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// An audio clock.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class AudioClock
    {
        private ManagedThread _thread;
        private Action2<int, int> _raiseCallback;

        /// <summary>
        /// Bytes per sample.
        /// </summary>
        private const int BytesPerSample = 2;

        /// <summary>
        /// Gets the clock rate.
        /// </summary>
        public int ClockRate { get; private set; }

        /// <summary>
        /// Gets the channel count.
        /// </summary>
        public int ChannelCount { get; private set; }

        /// <summary>
        /// Gets the block align.
        /// </summary>
        public int BlockAlign { get; private set; }

        /// <summary>
        /// Gets a value indicating whether the clock is running.
        /// </summary>
        public bool Running { get; private set; }

        /// <summary>
        /// Gets or sets a strict duration to emit. Set to 0 for no strict duration.
        /// </summary>
        public int StrictDuration { get; set; }

        /// <summary>
        /// Initializes a new instance of the AudioClock class with 
        /// a specified clock rate, channel count, and 
        /// raise callback. The block align will be the byte length of
        /// each frame (two bytes per sample for each frame).
        /// </summary>
        /// <param name="clockRate">The clock rate.</param>
        /// <param name="channelCount">The channel count.</param>
        /// <param name="raiseCallback">The raise callback, which accepts 
        /// a length and duration.</param>
        public AudioClock(int clockRate, int channelCount, Action2<int, int> raiseCallback)
            : this(clockRate, channelCount, channelCount * BytesPerSample, raiseCallback)
        {
        }

        /// <summary>
        /// Initializes a new instance of the AudioClock class with 
        /// a specified clock rate, channel count, 
        /// block align, and raise callback.
        /// </summary>
        /// <param name="clockRate">The clock rate.</param>
        /// <param name="channelCount">The channel count.</param>
        /// <param name="blockAlign">The block align.</param>
        /// <param name="raiseCallback">The raise callback, which accepts 
        /// a length and duration.</param>
        public AudioClock(int clockRate, int channelCount, int blockAlign, Action2<int, int> raiseCallback)
        {
            this.ClockRate = clockRate;
            this.ChannelCount = channelCount;
            this.BlockAlign = blockAlign;
            this.StrictDuration = 0;
            this._raiseCallback = raiseCallback;
        }

        /// <summary>
        /// Starts the clock.
        /// </summary>
        public void Start()
        {
            if (Running) throw new Exception("Already running.");

            Running = true;

            _thread = new ManagedThread(InnerLoop);
            _thread.Start();
        }

        /// <summary>
        /// Stops the clock.
        /// </summary>
        public void Stop()
        {
            Running = false;

            _thread = null;
        }

        private void InnerLoop(ManagedThread thread)
        {
            bool strictDuration = StrictDuration > 0;

            ManagedStopwatch sw = new ManagedStopwatch();
            long swDelta = 0;
            sw.Start();

            while (Running && _thread == thread)
            {
                int duration = (int)(sw.ElapsedMilliseconds - swDelta);

                //might not be accurate, but should avoid annoying backup
                if (duration > 10000)
                {
                    swDelta = 0;
                    sw.Restart();
                }
                else if (duration > 0)
                {
                    if (strictDuration && duration >= StrictDuration)
                    {
                        int count = duration / StrictDuration;

                        int length = (ClockRate * ChannelCount * BytesPerSample * StrictDuration / 1000 + BlockAlign - 1) / BlockAlign * BlockAlign;

                        for (int i = 0; i < count; i++)
                        {
                            _raiseCallback(length, StrictDuration);
                            swDelta += StrictDuration;
                        }
                    }
                    else if (!strictDuration)
                    {
                        int length = (ClockRate * ChannelCount * BytesPerSample * duration / 1000 + BlockAlign - 1) / BlockAlign * BlockAlign;
                        _raiseCallback(length, duration);
                        swDelta += duration;
                    }

                    ManagedThread.Sleep(strictDuration ? StrictDuration : 20);
                }
            }
        }
    }
}
