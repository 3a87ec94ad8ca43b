/*
 * Records the audio frames reaching this sink into a Matroska file through an AudioRecorder. The
 * first frame that arrives while the sink is enabled opens a recorder. The recorder is closed when
 * the sink is disabled or destroyed. Every path that opens, writes or closes the recorder holds
 * the same lock, and each open or close raises the matching event.
 */
using System.Runtime.InteropServices;
using VALMEBEX.IceLink;

namespace VALMEBEX.IceLink.Matroska
{
	[ComVisible(true)]
	public class AudioSink : VALMEBEX.IceLink.AudioSink
	{
		private static ILog _Log = Log.GetLogger(typeof(AudioSink));

		private readonly object _Locker = new object();
		private AudioRecorder _Recorder;

		public string Path { get; private set; }

		public override string Label { get { return "Matroska Audio Sink"; } }

		public event Action0 OnFileOpen;

		public event Action0 OnFileClose;

		public string OpenFilePath
		{
			get
			{
				// The field is read into a local once so the null check and the use see the same
				// recorder; this getter takes no lock.
				var recorder = _Recorder;
				return (recorder == null) ? null : recorder.OpenPath;
			}
		}

		public long BaseTimestamp { get; private set; }

		public long LastTimestamp { get; private set; }

		public AudioSink(string path)
		{
			Initialize(path);
		}

		public AudioSink(string path, AudioFormat format)
			: base(format)
		{
			Initialize(path);
		}

		public AudioSink(string path, IAudioOutput input)
			: this(path, input.OutputFormat)
		{
			AddInput(input);
		}

		private void Initialize(string path)
		{
			Path = path;
			OnDisabledChange += AudioSink_OnDisabledChange;
		}

		private void AudioSink_OnDisabledChange()
		{
			// Only the switch to disabled acts here; after re-enabling, the next frame opens a new
			// recorder on the same Path.
			if (Disabled)
			{
				lock (_Locker)
				{
					if (_Recorder != null)
					{
						CloseRecorder();
					}
				}
			}
		}

		protected override void DoProcessFrame(AudioFrame frame, AudioBuffer inputBuffer)
		{
			lock (_Locker)
			{
				if (!Disabled)
				{
					if (_Recorder == null)
					{
						OpenRecorder(frame);
					}

					if (_Recorder.Opened)
					{
						if (_Recorder.Write(inputBuffer, frame.Timestamp))
						{
							// LastTimestamp moves only when the recorder reports that the frame
							// was written.
							LastTimestamp = frame.Timestamp;
						}
					}
					else
					{
						_Log.Warn("Cannot record. Recorder is not ready.");
					}
				}
			}
		}

		protected override void DoDestroy()
		{
			lock (_Locker)
			{
				if (_Recorder != null)
				{
					CloseRecorder();
				}
			}
		}

		private void OpenRecorder(AudioFrame frame)
		{
			_Recorder = new AudioRecorder(Path, InputFormat);
			_Recorder.Open();

			// Both timestamps start at the first frame's timestamp; CloseRecorder resets them to
			// -1.
			BaseTimestamp = frame.Timestamp;
			LastTimestamp = frame.Timestamp;

			var onFileOpen = OnFileOpen;
			if (onFileOpen != null)
			{
				onFileOpen();
			}
		}

		private void CloseRecorder()
		{
			// OnFileClose fires while the recorder is still open.
			var onFileClose = OnFileClose;
			if (onFileClose != null)
			{
				onFileClose();
			}

			BaseTimestamp = -1;
			LastTimestamp = -1;

			_Recorder.Close();
			_Recorder = null;
		}
	}
}
