using System;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Re-frames PCM audio frames.
    /// </summary>
    [ComVisible(true)]
    public class SoundReframer : AudioPipe
    {
        private SoundReframerContext _ReframerContext;

        /// <summary>
        /// Gets the label.
        /// </summary>
        /// <value>The label.</value>
        public override string Label { get { return "Sound Reframer"; } }

        /// <summary>
        /// Initializes a new instance of the <see cref="SoundReframer" /> class using the specified configuration.
        /// </summary>
        /// <param name="config">The audio configuration.</param>
        public SoundReframer(AudioConfig config)
            : this(config, 0)
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="SoundReframer" /> class using the specified configuration and frame duration.
        /// </summary>
        /// <param name="config">The audio configuration.</param>
        /// <param name="frameDuration">The frame duration.</param>
        public SoundReframer(AudioConfig config, int frameDuration)
            : base(new VALMEBEX.IceLink.Pcm.Format(config), new VALMEBEX.IceLink.Pcm.Format(config))
        {
            // Reframing slices raw bytes at fixed sample boundaries, which only works for PCM
            // data.
            if (!InputFormat.IsPcm)
            {
                throw new Exception("Input format must be PCM.");
            }

            // A zero or negative duration falls back to 20 ms. The context applies the same
            // default.
            if (frameDuration <= 0)
            {
                frameDuration = 20;
            }

            _ReframerContext = new SoundReframerContext(frameDuration, config);
            // Reframed frames go straight out through this pipe's RaiseFrame.
            _ReframerContext.OnFrame += RaiseFrame;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="SoundReframer" /> class using the specified input and frame duration.
        /// </summary>
        /// <param name="input">The input.</param>
        /// <param name="frameDuration">The frame duration.</param>
        public SoundReframer(IAudioOutput input, int frameDuration)
            : this(input.Config, frameDuration)
        {
            AddInput(input);
        }

        /// <summary>
        /// Gets or sets whether the auto-timestamping should use timestamp resetting when detecting a gap. Defaults to <c>false</c>.
        /// </summary>
        /// <value>Whether the auto-timestamping should use timestamp resetting when detecting a gap.</value>
        public bool DisableTimestampReset
        {
            get { return _ReframerContext.DisableTimestampReset; }
            set { _ReframerContext.DisableTimestampReset = value; }
        }

        /// <summary>
        /// Gets or sets whether to force a timestamp reset on the next frame. This is automatically reset after the next frame. This can improve timestamping for retrospective audio. Defaults to <c>false</c>.
        /// </summary>
        /// <value>Whether to force a timestamp reset on the next frame.</value>
        public bool ForceTimestampReset
        {
            get { return _ReframerContext.ForceTimestampReset; }
            set { _ReframerContext.ForceTimestampReset = value; }
        }

        /// <summary>
        /// Gets or sets the gap duration which would trigger a timestamp resync. Defaults to 1 second.
        /// </summary>
        /// <value>The gap duration which would trigger a timestamp resync.</value>
        public int TimestampResetInterval
        {
            get { return _ReframerContext.TimestampResetInterval; }
            set { _ReframerContext.TimestampResetInterval = value; }
        }

        /// <summary>
        /// Gets the frame duration.
        /// </summary>
        /// <value>The frame duration.</value>
        public int FrameDuration
        {
            get { return _ReframerContext.FrameDuration; }
        }

        /// <summary>
        /// Processes the frame.
        /// </summary>
        /// <param name="frame">The frame.</param>
        /// <param name="inputBuffer">The input buffer.</param>
        protected override void DoProcessFrame(AudioFrame frame, AudioBuffer inputBuffer)
        {
            _ReframerContext.ProcessFrame(frame, inputBuffer);
        }

        /// <summary>
        /// Disposes any internal resources.
        /// </summary>
        protected override void DoDestroy()
        {
        }
    }
}
