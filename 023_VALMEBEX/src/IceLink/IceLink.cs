using System;
using System.Text;
using System.IO;
using System.Drawing;

namespace VALMEBEX.IceLink {
	/// <summary>
	/// HTTP methods.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible (true)]
	public enum HttpMethod : int {

		/// <summary>
		/// A HTTP GET method.
		/// </summary>
		Get = 1,

		/// <summary>
		/// A HTTP HEAD method.
		/// </summary>
		Head = 2,

		/// <summary>
		/// A HTTP POST method.
		/// </summary>
		Post = 3,

		/// <summary>
		/// A HTTP PUT method.
		/// </summary>
		Put = 4,

		/// <summary>
		/// A HTTP PATCH method.
		/// </summary>
		Patch = 5,

		/// <summary>
		/// A HTTP DELETE method.
		/// </summary>
		Delete = 6
	}
}

namespace VALMEBEX.IceLink {
	/// <summary>
	/// An interface implemented by data channels.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public interface IDataChannel<TDataChannel> {

		/// <summary>
		/// The label of the data channel.
		/// </summary>
		string Label {get;}

		/// <summary>
		/// True if the data channel data traffic is ordered, otherwise unordered.
		/// </summary>
		bool Ordered {get;}

		/// <summary>
		/// The subprotocol of this data channel.
		/// </summary>
		string Subprotocol {get;}

		/// <summary>
		/// A callback for when a data packet is received.
		/// </summary>
		Action1<DataChannelReceiveArgs> OnReceive {get; set;}

		/// <summary>
		/// The ID of the data channel.
		/// </summary>
		string Id {get;}

		/// <summary>
		/// The current state of the data channel.
		/// </summary>
		DataChannelState State {get;}

		/// <summary>
		/// An event that fires when the state of the data channel changes.
		/// </summary>
		event Action1<TDataChannel> OnStateChange;

		/// <summary>
		/// Sends the data packet as a string of UTF-8 encoded text. If the transport is not ready to send, the data packet will be dropped.
		/// </summary>
		Future<object> SendDataString(string dataString);

		/// <summary>
		/// Sends the data packet as binary data. If the transport is not ready to send, the data packet will be dropped.
		/// </summary>
		Future<object> SendDataBytes(DataBuffer dataBytes);

		/// <summary>
		/// Gets the information for this data channel.
		/// </summary>
		DataChannelInfo Info {get;}
	}
}

namespace VALMEBEX.IceLink {
	/// <summary>
	/// An interface implemented by data streams.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public interface IDataStream<TDataChannel> : IStream {

		/// <summary>
		/// An array of the created data channels.
		/// </summary>
		TDataChannel[] Channels {get;}

		/// <summary>
		/// Gets the information for this data stream.
		/// </summary>
		DataStreamInfo Info {get;}
	}
}

namespace VALMEBEX.IceLink {
	/// <summary>
	/// An interface used for queues that dispatch items.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public interface IDispatchQueue<T> {

		/// <summary>
		/// Gets the number of items in the queue.
		/// </summary>
		long QueueCount {get;}

		/// <summary>
		/// Enqueues an item to the queue.
		/// </summary>
		void Enqueue(T item);

		/// <summary>
		/// Destroys the instance.
		/// </summary>
		void Destroy();
	}
}

namespace VALMEBEX.IceLink {
	/// <summary>
	/// An interface implemented by elements with IDs.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public interface IElement {

		/// <summary>
		/// Gets the unique element ID assigned by IceLink. Do not use this ID to construct user-facing elements such as UI DOM elements.
		/// </summary>
		string Id {get;}

		/// <summary>
		/// Gets or sets the optional external element ID, which you may associate with your own element instances.
		/// </summary>
		string ExternalId {get; set;}

		/// <summary>
		/// Gets the internal structure of the remote pipeline upstream of this element in JSON diagnostic format.
		/// </summary>
		string PipelineJson {get;}
	}
}

namespace VALMEBEX.IceLink {
	/// <summary>
	/// An interface implemented by classes that can verify equivalent instances.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public interface IEquivalent<T> {

		/// <summary>
		/// Determines whether the provided instance is equivalent to this one.
		/// </summary>
		bool IsEquivalent(T instance);
	}
}

namespace VALMEBEX.IceLink {
	/// <summary>
	/// An interface implemented by files.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public interface IFileStream {

		/// <summary>
		/// Gets the path for the file.
		/// </summary>
		string Path {get;}

		/// <summary>
		/// Gets the length of the file in bytes.
		/// </summary>
		long Length {get;}

		/// <summary>
		/// Gets or sets the position within the current stream.
		/// </summary>
		long Position {get; set;}

		/// <summary>
		/// Determines whether the file exists.
		/// </summary>
		bool Exists();

		/// <summary>
		/// Opens the file.
		/// </summary>
		void Open(FileStreamAccess access);

		/// <summary>
		/// Closes the file.
		/// </summary>
		void Close();

		/// <summary>
		/// Flushes the file to disk.
		/// </summary>
		bool Flush();

		/// <summary>
		/// Writes a range of bytes to the file.
		/// </summary>
		bool Write(byte[] data, int index, int length);

		/// <summary>
		/// Writes a range of bytes to the file.
		/// </summary>
		bool WriteTo(int location, byte[] data, int index, int length);

		/// <summary>
		/// Reads a range of bytes from the file, and returns the number of bytes read.
		/// </summary>
		int Read(byte[] data, int index, int length);
	}
}

namespace VALMEBEX.IceLink {
	/// <summary>
	/// An interface implemented by inputs.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public interface IInput<TIOutput, TIInput, TFrame, TBuffer, TBufferCollection, TFormat> : IElement where TIOutput : IOutput<TIOutput, TIInput, TFrame, TBuffer, TBufferCollection, TFormat>
		where TIInput : IInput<TIOutput, TIInput, TFrame, TBuffer, TBufferCollection, TFormat>
		where TFrame : MediaFrame<TBuffer, TBufferCollection, TFormat, TFrame>
		where TBuffer : MediaBuffer<TFormat, TBuffer>
		where TBufferCollection : MediaBufferCollection<TBuffer, TBufferCollection, TFormat>
		where TFormat : MediaFormat<TFormat>
	{

		/// <summary>
		/// Gets the input format of the input.
		/// </summary>
		TFormat InputFormat {get;}

		/// <summary>
		/// Gets the input of this input.
		/// </summary>
		TIOutput Input {get;}

		/// <summary>
		/// Gets the inputs of this input.
		/// </summary>
		TIOutput[] Inputs {get;}

		/// <summary>
		/// Adds a input to the list of this input's inputs.
		/// </summary>
		void AddInput(TIOutput input);

		/// <summary>
		/// Adds inputs to the list of this input's inputs.
		/// </summary>
		void AddInputs(TIOutput[] inputs);

		/// <summary>
		/// Removes a input from the list of this input's inputs, and returns true if it was found and removed.
		/// </summary>
		bool RemoveInput(TIOutput input);

		/// <summary>
		/// Removes inputs from the list of this input's inputs.
		/// </summary>
		void RemoveInputs(TIOutput[] inputs);

		/// <summary>
		/// Removes all of the inputs from the list of this input's inputs.
		/// </summary>
		void RemoveInputs();

		/// <summary>
		/// Gets the internal structure of the upstream input in JSON diagnostic format.
		/// </summary>
		string PipelineJsonFromInput {get;}
	}
}

namespace VALMEBEX.IceLink {
	/// <summary>
	/// An interface implemented by local media.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public interface ILocalMedia<TLocalMedia, TIAudioTrack, TIVideoTrack> : IMedia<TIAudioTrack, TIVideoTrack>
		where TLocalMedia : class
		where TIAudioTrack : IAudioTrack
		where TIVideoTrack : IVideoTrack
	{

		/// <summary>
		/// Gets the current state of the local media.
		/// </summary>
		LocalMediaState State {get;}

		/// <summary>
		/// Gets all possible audio source inputs. Use this method when you want to create your own UI for media track source inputs.
		/// </summary>
		Future<SourceInput[]> GetAudioSourceInputs();

		/// <summary>
		/// Gets all possible video source inputs. Use this method when you want to create your own UI for media track source inputs.
		/// </summary>
		Future<SourceInput[]> GetVideoSourceInputs();

		/// <summary>
		/// Gets or sets the audio source input for the audio track.
		/// <para>When set before start, this is the provided source input. When desired source input is not available, first source input is chosen automatically.</para>
		/// <para>When get before start, this is the first source input in the list of available source inputs. Do not call this method before initializing a source, as the list will be empty.</para>
		/// <para>When get after start, this is previously provided source input (not null), or the first source input in the list of available source inputs.</para>
		/// <para>When set after start, this triggers a call to change audio source input, and raises an error if it fails.</para>
		/// </summary>
		SourceInput AudioSourceInput {get; set;}

		/// <summary>
		/// Gets or sets the video source input for the video track.
		/// <para>When set before start, this is the provided source input. When desired source input is not available, first source input is chosen automatically.</para>
		/// <para>When get before start, this is the first source input in the list of available source inputs. Do not call this method before initializing a source, as the list will be empty.</para>
		/// <para>When get after start, this is previously provided source input (not null), or the first source input in the list of available source inputs.</para>
		/// <para>When set after start, this triggers a call to change video source input, and raises an error if it fails.</para>
		/// </summary>
		SourceInput VideoSourceInput {get; set;}

		/// <summary>
		/// Sets all audio source inputs for the audio track to the desired state. This will throw an exception if the track has started, as you must stop the track before changing the source input.
		/// </summary>
		Future<object> ChangeAudioSourceInput(SourceInput audioSourceInput);

		/// <summary>
		/// Sets all video source inputs for the video track to the desired state. This will throw an exception if the track has started, as you must stop the track before changing the source input.
		/// </summary>
		Future<object> ChangeVideoSourceInput(SourceInput videoSourceInput);

		/// <summary>
		/// Starts the local media, activating all input and output sources, including audio, video and data. Throws an exception if not initialized.
		/// </summary>
		Future<TLocalMedia> Start();

		/// <summary>
		/// Stops the local media, deactivating all input/output sources, including audio, video and data. Throws an exception if not initialized.
		/// </summary>
		Future<TLocalMedia> Stop();

		/// <summary>
		/// An event that fires when all audio sources start.
		/// </summary>
		event Action0 OnAudioStarted;

		/// <summary>
		/// An event that fires when all video sources start.
		/// </summary>
		event Action0 OnVideoStarted;

		/// <summary>
		/// An event that fires when all audio sources stop.
		/// </summary>
		event Action0 OnAudioStopped;

		/// <summary>
		/// An event that fires when all video sources stop.
		/// </summary>
		event Action0 OnVideoStopped;

		/// <summary>
		/// Gets the fixed audio encoding configuration created from the <see cref="AudioEncodings" /> configuration.
		/// </summary>
		AudioEncodingConfig AudioEncoding {get;}

		/// <summary>
		/// Gets or sets the audio encoding configurations used for the audio track.
		/// <para>Get property should only be accessed when the media has initialized. Do not access when the media is still in the process of initializing.</para>
		/// <para>Set property should only be used when the media has NOT started. You can not change audio encoding configurations when the media has started.</para>
		/// </summary>
		AudioEncodingConfig[] AudioEncodings {get; set;}

		/// <summary>
		/// Gets the fixed video encoding configuration created from the <see cref="VideoEncodings" /> configuration.
		/// </summary>
		VideoEncodingConfig VideoEncoding {get;}

		/// <summary>
		/// Gets or sets the video encoding configurations used for the video track.
		/// <para>Get property should only be accessed when the media has initialized. Do not access when the media is still in the process of initializing.</para>
		/// <para>Set property should only be used when the media has NOT started. You can not change video encoding configurations when the media has started.</para>
		/// </summary>
		VideoEncodingConfig[] VideoEncodings {get; set;}
	}
}

namespace VALMEBEX.IceLink {
	/// <summary>
	/// An interface implemented by loggers.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public interface ILog {

		/// <summary>
		/// Gets the name of the log.
		/// </summary>
		string Tag {get;}

		/// <summary>
		/// Flushes the log, causing any log events waiting to be written to complete.
		/// </summary>
		void Flush();

		/// <summary>
		/// Write a verbose log event with the specified message.
		/// </summary>
		void Verbose(string message);

		/// <summary>
		/// Write a verbose log event with the specified scope and message.
		/// </summary>
		void Verbose(string scope, string message);

		/// <summary>
		/// Write a verbose log event with the specified message and exception.
		/// </summary>
		void Verbose(string message, Exception ex);

		/// <summary>
		/// Write a verbose log event with the specified scope, message and exception.
		/// </summary>
		void Verbose(string scope, string message, Exception ex);

		/// <summary>
		/// Write a debug log event with the specified message.
		/// </summary>
		void Debug(string message);

		/// <summary>
		/// Write a debug log event with the specified scope and message.
		/// </summary>
		void Debug(string scope, string message);

		/// <summary>
		/// Write a debug log event with the specified message and exception.
		/// </summary>
		void Debug(string message, Exception ex);

		/// <summary>
		/// Write a debug log event with the specified scope, message and exception.
		/// </summary>
		void Debug(string scope, string message, Exception ex);

		/// <summary>
		/// Write an info log event with the specified message.
		/// </summary>
		void Info(string message);

		/// <summary>
		/// Write an info log event with the specified scope and message.
		/// </summary>
		void Info(string scope, string message);

		/// <summary>
		/// Write an info log event with the specified message and exception.
		/// </summary>
		void Info(string message, Exception ex);

		/// <summary>
		/// Write an info log event with the specified scope, message and exception.
		/// </summary>
		void Info(string scope, string message, Exception ex);

		/// <summary>
		/// Write a warn log event with the specified message.
		/// </summary>
		void Warn(string message);

		/// <summary>
		/// Write a warn log event with the specified scope and message.
		/// </summary>
		void Warn(string scope, string message);

		/// <summary>
		/// Write a warn log event with the specified message and exception.
		/// </summary>
		void Warn(string message, Exception ex);

		/// <summary>
		/// Write a warn log event with the specified scope, message and exception.
		/// </summary>
		void Warn(string scope, string message, Exception ex);

		/// <summary>
		/// Write an error log event with the specified message.
		/// </summary>
		void Error(string message);

		/// <summary>
		/// Write an error log event with the specified scope and message.
		/// </summary>
		void Error(string scope, string message);

		/// <summary>
		/// Write an error log event with the specified message and exception.
		/// </summary>
		void Error(string message, Exception ex);

		/// <summary>
		/// Write an error log event with the specified scope, message and exception.
		/// </summary>
		void Error(string scope, string message, Exception ex);

		/// <summary>
		/// Write a fatal log event with the specified message.
		/// </summary>
		void Fatal(string message);

		/// <summary>
		/// Write a fatal log event with the specified scope and message.
		/// </summary>
		void Fatal(string scope, string message);

		/// <summary>
		/// Write a fatal log event with the specified message and exception.
		/// </summary>
		void Fatal(string message, Exception ex);

		/// <summary>
		/// Write a fatal log event with the specified scope, message and exception.
		/// </summary>
		void Fatal(string scope, string message, Exception ex);

		/// <summary>
		/// Write a log event.
		/// </summary>
		void Log(LogEvent logEvent);

		/// <summary>
		/// Write a log event with the specified message.
		/// </summary>
		void Log(string message);

		/// <summary>
		/// Write a log event with the specified scope and message.
		/// </summary>
		void Log(string scope, string message);

		/// <summary>
		/// Determines whether the specified log level is enabled.
		/// </summary>
		bool IsLogEnabled(LogLevel level);

		/// <summary>
		/// Determines whether IsVerboseEnabled is enabled.
		/// </summary>
		bool IsVerboseEnabled {get;}

		/// <summary>
		/// Determines whether IsDebugEnabled is enabled.
		/// </summary>
		bool IsDebugEnabled {get;}

		/// <summary>
		/// Determines whether IsInfoEnabled is enabled.
		/// </summary>
		bool IsInfoEnabled {get;}

		/// <summary>
		/// Determines whether IsWarnEnabled is enabled.
		/// </summary>
		bool IsWarnEnabled {get;}

		/// <summary>
		/// Determines whether IsErrorEnabled is enabled.
		/// </summary>
		bool IsErrorEnabled {get;}

		/// <summary>
		/// Determines whether IsFatalEnabled is enabled.
		/// </summary>
		bool IsFatalEnabled {get;}
	}
}

namespace VALMEBEX.IceLink {
	/// <summary>
	/// An interface implemented by media elements.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public interface IMediaElement : IElement {

		/// <summary>
		/// Gets whether the media element services other media elements after it is deactivated.
		/// </summary>
		bool Persistent {get;}

		/// <summary>
		/// Gets or sets whether the media element is activated or deactivated.
		/// </summary>
		bool Deactivated {get; set;}

		/// <summary>
		/// Gets whether the media element is disabled. Disabled media elements are disabled by IceLink in reaction to certain conditions, normally on the downstream end of a pipeline. The Deactivated property represents manual control of the Disabled property, and is stronger. Both will be checked when determining the state of the media element.
		/// </summary>
		bool Disabled {get;}

		/// <summary>
		/// Gets whether the media element is paused. Paused media elements are paused by IceLink and will accept frames but drop them immediately once they go all the way upstream.
		/// </summary>
		bool Paused {get;}

		/// <summary>
		/// Gets the label of the media element.
		/// </summary>
		string Label {get;}

		/// <summary>
		/// Gets or sets whether the media element is muted, meaning no media frames will be pushed.
		/// </summary>
		bool Muted {get; set;}

		/// <summary>
		/// Destroy the instance.
		/// </summary>
		bool Destroy();
	}
}

namespace VALMEBEX.IceLink {
	/// <summary>
	/// An interface implemented by media inputs.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public interface IMediaInput<TIOutput, TIInput, TFrame, TBuffer, TBufferCollection, TFormat> : IInput<TIOutput, TIInput, TFrame, TBuffer, TBufferCollection, TFormat>, IElement, IMediaElement
		where TIOutput : IMediaOutput<TIOutput, TIInput, TFrame, TBuffer, TBufferCollection, TFormat>
		where TIInput : IMediaInput<TIOutput, TIInput, TFrame, TBuffer, TBufferCollection, TFormat>
		where TFrame : MediaFrame<TBuffer, TBufferCollection, TFormat, TFrame>
		where TBuffer : MediaBuffer<TFormat, TBuffer>
		where TBufferCollection : MediaBufferCollection<TBuffer, TBufferCollection, TFormat>
		where TFormat : MediaFormat<TFormat>
	{

		/// <summary>
		/// Gets or sets the process frame policy.
		/// </summary>
		ProcessFramePolicy ProcessFramePolicy {get; set;}

		/// <summary>
		/// An event that fires when this instance has decide to raise control frames regardless of any previous calls to ProcessFrame.
		/// </summary>
		event Action1<MediaControlFrame[]> OnRaiseControlFrames;

		/// <summary>
		/// An event that fires when this instance accepts a frame and is taking some action or processing the frame asynchronously.
		/// </summary>
		event Action1<TFrame> OnProcessFrame;

		/// <summary>
		/// An event that fires when the disabled property has changed value.
		/// </summary>
		event Action0 OnDisabledChange;

		/// <summary>
		/// An event that fires when the paused property has changed value.
		/// </summary>
		event Action0 OnPausedChange;

		/// <summary>
		/// Processes the frame. Returns true if frame was accepted, false otherwise.
		/// </summary>
		bool ProcessFrame(TFrame frame);

		/// <summary>
		/// Processes the control frame responses.
		/// </summary>
		void ProcessControlFrameResponses(MediaControlFrame[] controlFrameResponses);

		/// <summary>
		/// Called when an SDP media description is created by an upstream peer.
		/// </summary>
		Error ProcessSdpMediaDescriptionFromInput(VALMEBEX.IceLink.Sdp.MediaDescription mediaDescription, bool isOffer, bool isLocalDescription);

		/// <summary>
		/// Processes the track stats from the upstream media source.
		/// </summary>
		void ProcessTrackStatsFromInput(MediaTrackStats trackStats);

		/// <summary>
		/// Processes the sink stats from the upstream media sink.
		/// </summary>
		void ProcessSinkStatsFromInput(MediaSinkStats sinkStats);

		/// <summary>
		/// Gets a value indicating whether input is muted.
		/// </summary>
		bool InputMuted {get;}

		/// <summary>
		/// Gets or sets the synchronization source, which are the RTCP SSRCs reported in RTCP reports.
		/// </summary>
		long InputSynchronizationSource {get; set;}

		/// <summary>
		/// Gets or sets the RTP stream ID, which is the RTP stream identifier reported in RTCP reports.
		/// </summary>
		string InputRtpStreamId {get; set;}

		/// <summary>
		/// Gets whether conditions have been met for input source to get destroyed automatically.
		/// </summary>
		bool InputDeactivated {get;}

		/// <summary>
		/// Gets the minimum input bitrate.
		/// </summary>
		int MinInputBitrate {get;}

		/// <summary>
		/// Gets the maximum input bitrate.
		/// </summary>
		int MaxInputBitrate {get;}

		/// <summary>
		/// Gets the minimum input encoding.
		/// </summary>
		EncodingInfo MinInputEncoding {get;}

		/// <summary>
		/// Gets the maximum input encoding.
		/// </summary>
		EncodingInfo MaxInputEncoding {get;}

		/// <summary>
		/// Gets the estimated system delay (in nanoseconds) that will be incurred by the sink to render media.
		/// </summary>
		long SystemDelay {get;}

		/// <summary>
		/// Gets the estimated delay (in nanoseconds) incurred by frames passing through the pipeline ending with the specified output format.
		/// </summary>
		long GetPipelineSystemDelay(TFormat outputFormat);
	}
}

namespace VALMEBEX.IceLink {
	/// <summary>
	/// An interface implemented by media outputs.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public interface IMediaOutput<TIOutput, TIInput, TFrame, TBuffer, TBufferCollection, TFormat> : IOutput<TIOutput, TIInput, TFrame, TBuffer, TBufferCollection, TFormat>, IElement, IMediaElement
		where TIOutput : IMediaOutput<TIOutput, TIInput, TFrame, TBuffer, TBufferCollection, TFormat>
		where TIInput : IMediaInput<TIOutput, TIInput, TFrame, TBuffer, TBufferCollection, TFormat>
		where TFrame : MediaFrame<TBuffer, TBufferCollection, TFormat, TFrame>
		where TBuffer : MediaBuffer<TFormat, TBuffer>
		where TBufferCollection : MediaBufferCollection<TBuffer, TBufferCollection, TFormat>
		where TFormat : MediaFormat<TFormat>
	{

		/// <summary>
		/// An event that fires when this instance has prepared a frame after processing.
		/// </summary>
		event Action1<TFrame> OnRaiseFrame;

		/// <summary>
		/// An event that fires when this instance has a control frame to send.
		/// </summary>
		event Action1<MediaControlFrame[]> OnProcessControlFrames;

		/// <summary>
		/// An event that fires when the disabled property has changed value.
		/// </summary>
		event Action0 OnDisabledChange;

		/// <summary>
		/// An event that fires when the paused property has changed value.
		/// </summary>
		event Action0 OnPausedChange;

		/// <summary>
		/// Processes control frames generated by input.
		/// </summary>
		void ProcessControlFrames(MediaControlFrame[] controlFrames);

		/// <summary>
		/// Called when an SDP media description has been accepted by upstream peers.
		/// </summary>
		Error ProcessSdpMediaDescriptionFromOutput(VALMEBEX.IceLink.Sdp.MediaDescription mediaDescription, bool isOffer, bool isLocalDescription);

		/// <summary>
		/// Increments the CCM sequence number.
		/// </summary>
		void IncrementCcmSequenceNumber();

		/// <summary>
		/// Gets the CCM sequence number.
		/// </summary>
		int GetCcmSequenceNumber();

		/// <summary>
		/// Processes the track stats from the upstream media source.
		/// </summary>
		void ProcessTrackStatsFromOutput(MediaTrackStats trackStats);

		/// <summary>
		/// Processes the source stats from the upstream media source.
		/// </summary>
		void ProcessSourceStatsFromOutput(MediaSourceStats sourceStats);

		/// <summary>
		/// Gets a value indicating whether output is muted.
		/// </summary>
		bool OutputMuted {get;}

		/// <summary>
		/// Gets the synchronization source, which is the sender SSRC for RTCP reports.
		/// </summary>
		long OutputSynchronizationSource {get;}

		/// <summary>
		/// Gets whether conditions have been met for output source to get destroyed automatically.
		/// </summary>
		bool OutputDeactivated {get;}

		/// <summary>
		/// Gets whether the output source can be synchronized.
		/// </summary>
		bool OutputSynchronizable {get;}

		/// <summary>
		/// Gets the minimum output bitrate.
		/// </summary>
		int MinOutputBitrate {get;}

		/// <summary>
		/// Gets the maximum output bitrate.
		/// </summary>
		int MaxOutputBitrate {get;}

		/// <summary>
		/// Gets the target output bitrate.
		/// </summary>
		int TargetOutputBitrate {get;}

		/// <summary>
		/// Gets the minimum output encoding.
		/// </summary>
		EncodingInfo MinOutputEncoding {get;}

		/// <summary>
		/// Gets the maximum output encoding.
		/// </summary>
		EncodingInfo MaxOutputEncoding {get;}

		/// <summary>
		/// Gets the target output encoding.
		/// </summary>
		EncodingInfo TargetOutputEncoding {get;}

		/// <summary>
		/// Gets the estimated system delay (in nanoseconds) that will be incurred by the source to send media.
		/// </summary>
		long SystemDelay {get;}

		/// <summary>
		/// Gets the estimated delay (in nanoseconds) incurred by frames passing through the pipeline ending with the specified output format.
		/// </summary>
		long GetPipelineSystemDelay(TFormat outputFormat);
	}
}

namespace VALMEBEX.IceLink {
	/// <summary>
	/// An interface implemented by media streams.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public interface IMediaStream : IStream {

		/// <summary>
		/// Gets or sets the local bandwidth, expressed in kilobits per second.
		/// </summary>
		int LocalBandwidth {get; set;}

		/// <summary>
		/// Gets the remote bandwidth, expressed in kilobits per second.
		/// </summary>
		int RemoteBandwidth {get;}

		/// <summary>
		/// Gets the local canonical name, which is an arbitrary RTCP SDES item present in all RTCP packets that uniquely identifies a particular track.
		/// </summary>
		string LocalCanonicalName {get;}

		/// <summary>
		/// Gets the remote canonical name, which is an arbitrary RTCP SDES item present in all RTCP packets that uniquely identifies a particular remote track.
		/// </summary>
		string RemoteCanonicalName {get;}

		/// <summary>
		/// Gets or sets a value indicating whether input is muted, meaning RTP packets will be contructed but not sent to the remote peer, preserving sequence numbers.
		/// </summary>
		bool InputMuted {get; set;}

		/// <summary>
		/// Gets or sets a value indicating whether output is muted, meaning RTP packets will be dropped immediately instead of processed.
		/// </summary>
		bool OutputMuted {get; set;}

		/// <summary>
		/// Gets or sets the preferred list of codecs, in order of preference. The first codec to match both sides is the one that is chosen; others will not be negotiated.
		/// <para>You can call SetCodecDisabled to disable a codec. These methods do not change the supported codecs of the stream, only whether they are negotiated and chosen.</para>
		/// </summary>
		string[] PreferredCodecs {get; set;}

		/// <summary>
		/// Gets whether a particular codec is disabled.
		/// </summary>
		bool GetCodecDisabled(string name);

		/// <summary>
		/// Sets whether a particular codec is disabled.
		/// </summary>
		void SetCodecDisabled(string name, bool disabled);

		/// <summary>
		/// Gets the remote encoding for the primary codec.
		/// </summary>
		EncodingInfo RemoteEncoding {get; set;}

		/// <summary>
		/// Gets or sets the simulcast mode. Disabled does not negotiate simulcast and does not simulcast. Active negotiates simulcast if it is supported by the remote, and simulcasts if it is negotiated. Passive negotiates simulcast if it is supported by the remote, and does not simulcast regardless. Force behaves as Active, but it also forces simulcast to be negotiated even if the remote does not support it. Force is only available for testing purposes. This should not be used on production systems, as it will likely cause failure on legacy systems.
		/// </summary>
		SimulcastMode SimulcastMode {get; set;}

		/// <summary>
		/// Gets the information for this media stream.
		/// </summary>
		MediaStreamInfo Info {get;}

		/// <summary>
		/// Gets the control transport info.
		/// </summary>
		TransportInfo ControlTransportInfo {get;}

		/// <summary>
		/// An event that fires when a local encoding is disabled.
		/// </summary>
		event Action1<EncodingInfo> OnLocalEncodingDisabled;

		/// <summary>
		/// An event that fires when a local encoding is enabled.
		/// </summary>
		event Action1<EncodingInfo> OnLocalEncodingEnabled;
	}
}

namespace VALMEBEX.IceLink {
	/// <summary>
	/// An interface implemented by media tracks.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public interface IMediaTrack {

		/// <summary>
		/// An event that fires when all sources start.
		/// </summary>
		event Action0 OnStarted;

		/// <summary>
		/// An event that fires when all sources stop.
		/// </summary>
		event Action0 OnStopped;

		/// <summary>
		/// An event that fires when the instance has been destroyed.
		/// </summary>
		event Action0 OnDestroyed;

		/// <summary>
		/// Gets all possible source inputs. Use this method when you want to create your own UI for media track source inputs.
		/// </summary>
		Future<SourceInput[]> GetSourceInputs();

		/// <summary>
		/// Gets all possible sink outputs. Use this method when you want to create your own UI for media track sink outputs.
		/// </summary>
		Future<SinkOutput[]> GetSinkOutputs();

		/// <summary>
		/// Gets or sets the source input for this track.
		/// <para>When set before start, this is the provided source input. When desired source input is not available, first source input is chosen automatically.</para>
		/// <para>When get before start, this is the first source input in the list of available source inputs. Do not call this method before initializing a source, as the list will be empty.</para>
		/// <para>When get after start, this is previously provided source input (not null), or the first source input in the list of available source inputs.</para>
		/// <para>When set after start, this triggers a call to change source input, and raises an error if it fails.</para>
		/// </summary>
		SourceInput SourceInput {get; set;}

		/// <summary>
		/// Gets or sets the sink output for this track.
		/// <para>When set before start, this is the provided sink output. When desired sink output is not available, first sink output is chosen automatically.</para>
		/// <para>When get before start, this is the first sink output in the list of available sink outputs. Do not call this method before initializing a sink, as the list will be empty.</para>
		/// <para>When get after start, this is previously provided sink output (not null), or the first sink output in the list of available sink outputs.</para>
		/// <para>When set after start, this triggers a call to change sink output, and raises an error if it fails.</para>
		/// </summary>
		SinkOutput SinkOutput {get; set;}

		/// <summary>
		/// Sets the source input for the media track to the desired state. This will throw an exception if the track has started, as you must stop the track before changing the source input.
		/// </summary>
		Future<object> ChangeSourceInput(SourceInput sourceInput);

		/// <summary>
		/// Sets the sink output for the media track to the desired state. This will throw an exception if the track has started, as you must stop the track before changing the sink output.
		/// </summary>
		Future<object> ChangeSinkOutput(SinkOutput sinkOutput);

		/// <summary>
		/// Gets or sets whether the instance is muted.
		/// </summary>
		bool Muted {get; set;}

		/// <summary>
		/// Destroy the instance.
		/// </summary>
		bool Destroy();
	}
}

namespace VALMEBEX.IceLink {
	/// <summary>
	/// An interface implemented by media transports.
	/// </summary>
	internal interface IMediaTransport {
		/// <summary>
		/// Gets the identifier of this transport. Handlers of OnStateChange can read it to tell
		/// apart several transports that share one handler.
		/// </summary>
		string Id {get;}
		/// <summary>
		/// Fires when State changes. The transport passes itself as the argument, so one subscribed
		/// delegate can serve many transports without capturing each one. Read State from the
		/// argument inside the handler rather than from a reference held elsewhere.
		/// </summary>
		event Action1<IMediaTransport> OnStateChange;
		/// <summary>
		/// Gets the current transport state. The numeric values of MediaTransportState do not
		/// follow the lifecycle order: Started is 2 but Starting is 3, and Stopped is 4 but
		/// Stopping is 5. Compare states for equality only. A check such as "State &gt;= Started"
		/// would also match Starting and the stop states, and would treat Failed (6) as further
		/// along than any of them.
		/// </summary>
		MediaTransportState State {get;}
		/// <summary>
		/// Gets the RTP parameters for this transport as the FM.IceLink.Rtp.IParameters interface.
		/// This interface is internal, so these parameters are reachable only inside this assembly.
		/// </summary>
		VALMEBEX.IceLink.Rtp.IParameters Parameters {get;}
	}
}

namespace VALMEBEX.IceLink {
	/// <summary>
	/// An interface implemented by media.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public interface IMedia<TIAudioTrack, TIVideoTrack>
		where TIAudioTrack : IAudioTrack
		where TIVideoTrack : IVideoTrack
	{

		/// <summary>
		/// Gets or sets the unique ID of this instance.
		/// </summary>
		string Id {get; set;}

		/// <summary>
		/// Gets the currently selected audio track. Getting and setting the audio track changes the order within the array.
		/// </summary>
		TIAudioTrack AudioTrack {get;}

		/// <summary>
		/// Gets all tracks. Getting and setting the audio track changes the order within the array.
		/// </summary>
		TIAudioTrack[] AudioTracks {get;}

		/// <summary>
		/// Gets the currently selected video track. Getting and setting the video track changes the order within the array.
		/// </summary>
		TIVideoTrack VideoTrack {get;}

		/// <summary>
		/// Gets all tracks. Getting and setting the video track changes the order within the array.
		/// </summary>
		TIVideoTrack[] VideoTracks {get;}

		/// <summary>
		/// An event that fires when the audio level changes.
		/// </summary>
		event Action1<double> OnAudioLevel;

		/// <summary>
		/// An event that fires when the video size changes.
		/// </summary>
		event Action1<Size> OnVideoSize;

		/// <summary>
		/// Gets or sets the gain for the audio track. Gain is similar to volume, but does a nonlinear scaling of the input signal, and can cause clipping.
		/// </summary>
		double AudioGain {get; set;}

		/// <summary>
		/// Gets or sets the volume for the audio track.
		/// </summary>
		double AudioVolume {get; set;}

		/// <summary>
		/// Gets or sets whether the audio track is muted.
		/// </summary>
		bool AudioMuted {get; set;}

		/// <summary>
		/// Gets or sets whether the video track is muted.
		/// </summary>
		bool VideoMuted {get; set;}

		/// <summary>
		/// Gets the dimensions of the video track.
		/// </summary>
		Size VideoSize {get;}

		/// <summary>
		/// Grabs the current video track image as a 32bpp BGRA format media image.
		/// </summary>
		Future<VideoBuffer> GrabVideoFrame();

		/// <summary>
		/// Destroys any media-related resources held by this track. This method only exists for very specific scenarios in which you don't want to use streams, which is not ideal, and it cannot be guaranteed that it will function properly.
		/// </summary>
		void Destroy();

		/// <summary>
		/// An event that fires when the audio track destroys media-related resources.
		/// </summary>
		event Action0 OnAudioDestroyed;

		/// <summary>
		/// An event that fires when the video track destroys media-related resources.
		/// </summary>
		event Action0 OnVideoDestroyed;
	}
}

namespace VALMEBEX.IceLink {
	/// <summary>
	/// An interface implemented by outputs.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public interface IOutput<TIOutput, TIInput, TFrame, TBuffer, TBufferCollection, TFormat> : IElement
		where TIOutput : IOutput<TIOutput, TIInput, TFrame, TBuffer, TBufferCollection, TFormat>
		where TIInput : IInput<TIOutput, TIInput, TFrame, TBuffer, TBufferCollection, TFormat>
		where TFrame : MediaFrame<TBuffer, TBufferCollection, TFormat, TFrame>
		where TBuffer : MediaBuffer<TFormat, TBuffer>
		where TBufferCollection : MediaBufferCollection<TBuffer, TBufferCollection, TFormat>
		where TFormat : MediaFormat<TFormat>
	{

		/// <summary>
		/// Gets the output format of the output.
		/// </summary>
		TFormat OutputFormat {get;}

		/// <summary>
		/// Gets the output of this output.
		/// </summary>
		TIInput Output {get;}

		/// <summary>
		/// Gets the outputs of this output.
		/// </summary>
		TIInput[] Outputs {get;}

		/// <summary>
		/// Adds a output to the list of this output's outputs.
		/// </summary>
		void AddOutput(TIInput output);

		/// <summary>
		/// Adds outputs to the list of this output's outputs.
		/// </summary>
		void AddOutputs(TIInput[] outputs);

		/// <summary>
		/// Removes a output from the list of this output's outputs, and returns true if it was found and removed.
		/// </summary>
		bool RemoveOutput(TIInput output);

		/// <summary>
		/// Removes outputs from the list of this output's outputs.
		/// </summary>
		void RemoveOutputs(TIInput[] outputs);

		/// <summary>
		/// Removes all of the outputs from the list of this output's outputs.
		/// </summary>
		void RemoveOutputs();

		/// <summary>
		/// Gets the internal structure of the downstream output in JSON diagnostic format.
		/// </summary>
		string PipelineJsonFromOutput {get;}
	}
}

namespace VALMEBEX.IceLink {
	/// <summary>
	/// An interface implemented by platforms.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public interface IPlatform {

		/// <summary>
		/// Gets or sets whether this device is mobile.
		/// </summary>
		bool IsMobile {get; set;}

		/// <summary>
		/// Gets whether this device is little endian.
		/// </summary>
		bool IsLittleEndian {get;}

		/// <summary>
		/// Gets the operating system running on this device.
		/// </summary>
		OperatingSystem OperatingSystem {get;}

		/// <summary>
		/// Gets the operating system version running on this device.
		/// </summary>
		string OperatingSystemVersion {get;}

		/// <summary>
		/// Gets the source language running on this device.
		/// </summary>
		SourceLanguage SourceLanguage {get;}

		/// <summary>
		/// Gets the architecture running on this device.
		/// </summary>
		Architecture Architecture {get;}

		/// <summary>
		/// Gets the core count running on this device.
		/// </summary>
		int CoreCount {get;}

		/// <summary>
		/// Gets the physical memory running on this device.
		/// </summary>
		long PhysicalMemory {get;}

		/// <summary>
		/// Gets the machine name of this device.
		/// </summary>
		string MachineName {get;}

		/// <summary>
		/// Gets the directory separator for this device.
		/// </summary>
		string DirectorySeparator {get;}

		/// <summary>
		/// Gets the current process ID of this device.
		/// </summary>
		int ProcessId {get;}

		/// <summary>
		/// Gets or sets whether the system should prefer FIPS algorithms.
		/// </summary>
		bool UseFipsAlgorithms {get; set;}

		/// <summary>
		/// Gets or sets the crypto library.
		/// </summary>
		CryptoLibrary CryptoLibrary {get; set;}
	}
}

namespace VALMEBEX.IceLink {
	/// <summary>
	/// An interface implemented by promises.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public interface IPromise {

		/// <summary>
		/// Sets the promise's exception, including start exception, value and finish exception for this and all future observers.
		/// </summary>
		bool Reject(Exception exception);
	}
}

namespace VALMEBEX.IceLink {
	/// <summary>
	/// An interface implemented by remote media.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public interface IRemoteMedia<TIAudioTrack, TIVideoTrack> : IMedia<TIAudioTrack, TIVideoTrack>
		where TIAudioTrack : IAudioTrack
		where TIVideoTrack : IVideoTrack
	{

		/// <summary>
		/// Gets all possible audio sink outputs. Use this method when you want to create your own UI for media track sink outputs.
		/// </summary>
		Future<SinkOutput[]> GetAudioSinkOutputs();

		/// <summary>
		/// Gets all possible video sink outputs. Use this method when you want to create your own UI for media track sink outputs.
		/// </summary>
		Future<SinkOutput[]> GetVideoSinkOutputs();

		/// <summary>
		/// Gets or sets the audio sink output for the audio track.
		/// <para>When set before set remote source, this is the provided audio sink output. When desired audio sink output is not available, first audio sink output is chosen automatically.</para>
		/// <para>When get before set remote source, this is the first audio sink output in the list of available audio sink outputs. Do not call this method before initializing a sink, as the list will be empty.</para>
		/// <para>When get after set remote source, this is previously provided audio sink output (not null), or the first audio sink output in the list of available audio sink outputs.</para>
		/// <para>When set after set remote source, this triggers a call to change audio sink output, and raises an error if it fails.</para>
		/// </summary>
		SinkOutput AudioSinkOutput {get; set;}

		/// <summary>
		/// Gets or sets the video sink output for the video track.
		/// <para>When set before set remote source, this is the provided video sink output. When desired video sink output is not available, first video sink output is chosen automatically.</para>
		/// <para>When get before set remote source, this is the first video sink output in the list of available video sink outputs. Do not call this method before initializing a sink, as the list will be empty.</para>
		/// <para>When get after set remote source, this is previously provided video sink output (not null), or the first video sink output in the list of available video sink outputs.</para>
		/// <para>When set after set remote source, this triggers a call to change video sink output, and raises an error if it fails.</para>
		/// </summary>
		SinkOutput VideoSinkOutput {get; set;}

		/// <summary>
		/// Sets the audio sink output for the audio track to the desired state. This will throw an exception if the track has set remote source, as you must set remote source to stop before changing the audio sink output.
		/// </summary>
		Future<object> ChangeAudioSinkOutput(SinkOutput audioSinkOutput);

		/// <summary>
		/// Sets the video sink output for the video track to the desired state. This will throw an exception if the track has set remote source, as you must set remote source to stop before changing the video sink output.
		/// </summary>
		Future<object> ChangeVideoSinkOutput(SinkOutput videoSinkOutput);
	}
}

namespace VALMEBEX.IceLink {
	/// <summary>
	/// An interface implemented by RTP header extensions.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public interface IRtpHeaderExtension {

		/// <summary>
		/// Gets the ID.
		/// </summary>
		byte[] Id {get;}

		/// <summary>
		/// Gets the length.
		/// </summary>
		int Length {get;}

		/// <summary>
		/// Fills the buffer starting at the specified offset with a serialized copy of this RTP header extension.
		/// </summary>
		void FillBuffer(DataBuffer buffer, int offset);
	}
}

namespace VALMEBEX.IceLink {
	/// <summary>
	/// An interface implemented by streams.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public interface IStream {

		/// <summary>
		/// Gets the unique stream ID assigned by IceLink. Do not use this ID to construct user-facing elements such as UI DOM elements.
		/// </summary>
		string Id {get;}

		/// <summary>
		/// Gets or sets the optional external stream ID, which you may associate with your own stream instances.
		/// </summary>
		string ExternalId {get; set;}

		/// <summary>
		/// Gets the type of this stream.
		/// </summary>
		StreamType Type {get;}

		/// <summary>
		/// Gets or sets an optional tag meant to help distinguish streams with a particular UI format. For example, you might set the tag to "main" for a particular audio stream used as one of the main audio sources in a UI. This tag is solely for you, is never communicated to a remote peer, and may be set to any format.
		/// </summary>
		string Tag {get; set;}

		/// <summary>
		/// Gets the direction of this stream.
		/// </summary>
		StreamDirection Direction {get;}

		/// <summary>
		/// Gets or sets the local direction of the stream.
		/// </summary>
		StreamDirection LocalDirection {get; set;}

		/// <summary>
		/// Gets the remote direction of the stream.
		/// </summary>
		StreamDirection RemoteDirection {get;}

		/// <summary>
		/// Changes the direction of the stream. If the direction indicates sending should be enabled, the media track will be started. If it indicates that sending should be disabled, the media track will be unstarted.
		/// </summary>
		Error ChangeDirection(StreamDirection newDirection);

		/// <summary>
		/// Gets the label of this stream.
		/// </summary>
		string Label {get;}

		/// <summary>
		/// An event that fires when the direction of the stream changes.
		/// </summary>
		event Action0 OnDirectionChange;

		/// <summary>
		/// Gets or sets whether local sending is enabled.
		/// </summary>
		bool LocalSend {get; set;}

		/// <summary>
		/// Gets or sets whether local receiving is enabled.
		/// </summary>
		bool LocalReceive {get; set;}

		/// <summary>
		/// Gets whether remote sending is enabled.
		/// </summary>
		bool RemoteSend {get;}

		/// <summary>
		/// Gets whether remote receiving is enabled.
		/// </summary>
		bool RemoteReceive {get;}

		/// <summary>
		/// Gets the current state of the stream.
		/// </summary>
		StreamState State {get;}

		/// <summary>
		/// An event that fires when the state of the stream changes.
		/// </summary>
		event Action0 OnStateChange;

		/// <summary>
		/// Gets the transport information for the stream.
		/// </summary>
		TransportInfo TransportInfo {get;}
	}
}

namespace VALMEBEX.IceLink {
	/// <summary>
	/// An interface implemented by synchronizable streams.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public interface ISynchronizableStream {

		/// <summary>
		/// Gets the unique stream ID assigned by IceLink. Do not use this ID to construct user-facing elements such as UI DOM elements.
		/// </summary>
		string Id {get;}

		/// <summary>
		/// Gets the type of this stream.
		/// </summary>
		StreamType Type {get;}

		/// <summary>
		/// Gets the remote SDP media description media ID.
		/// </summary>
		string RemoteDescriptionMediaId {get;}

		/// <summary>
		/// Gets or sets the synchronize context for this stream. The synchronize context if present will be used when the Synchronize method is called.
		/// </summary>
		SynchronizeContext SynchronizeContext {get; set;}

		/// <summary>
		/// Gets the synchronizers.
		/// </summary>
		ISynchronizer[] Synchronizers {get;}

		/// <summary>
		/// An event that fires when the master synchronize context is ready.
		/// </summary>
		event Action1<SynchronizeContext> OnMasterSynchronizeContextReady;

		/// <summary>
		/// Triggers synchronization. For this method to have any effect at all, both the desired stream and remote synchronization context must be set, and the stream instance cannot be in the ready or established state. The stream's synchronizers will be passed the desired information and it will trigger synchronization.
		/// </summary>
		void Synchronize(bool master);

		/// <summary>
		/// Gets or sets whether output synchronization has been disabled.
		/// </summary>
		bool OutputSynchronizationDisabled {get; set;}
	}
}

namespace VALMEBEX.IceLink {
	/// <summary>
	/// An interface implemented by synchronizers.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public interface ISynchronizer {

		/// <summary>
		/// Gets whether the instance is active. Assume that this instance has other state variables that it only enables after this method is called.
		/// </summary>
		bool Active {get;}

		/// <summary>
		/// Gets whether the instance is the master.
		/// </summary>
		bool Master {get;}

		/// <summary>
		/// Gets the slaves.
		/// </summary>
		ISynchronizer[] Slaves {get;}

		/// <summary>
		/// Activates this instance, which synchronizes media between one master and many slaves, with this instance being either the master or one of the slaves. If master is true, this instance will guide the others in synchronization.
		/// </summary>
		void Activate(bool master, ISynchronizer[] slaves);

		/// <summary>
		/// Gets or sets the master system timestamp.
		/// </summary>
		long MasterSystemTimestamp {get; set;}
	}
}

namespace VALMEBEX.IceLink {
	/// <summary>
	/// An interface implemented by a timeout timer.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public interface ITimeoutTimer {

		/// <summary>
		/// Starts running the timeout timer.
		/// </summary>
		void Start(int timeout);

		/// <summary>
		/// Stops the timeout timer.
		/// </summary>
		bool Stop();
	}
}

namespace VALMEBEX.IceLink {
	/// <summary>
	/// An interface implemented by video inputs.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public interface IVideoInput : IMediaInput<IVideoOutput, IVideoInput, VideoFrame, VideoBuffer, VideoBufferCollection, VideoFormat>, IInput<IVideoOutput, IVideoInput, VideoFrame, VideoBuffer, VideoBufferCollection, VideoFormat>, IElement, IMediaElement, IVideoElement {

		/// <summary>
		/// Gets the minimum input scale.
		/// </summary>
		double MinInputScale {get;}

		/// <summary>
		/// Gets the maximum input scale.
		/// </summary>
		double MaxInputScale {get;}

		/// <summary>
		/// Gets the minimum input frame rate.
		/// </summary>
		double MinInputFrameRate {get;}

		/// <summary>
		/// Gets the maximum input frame rate.
		/// </summary>
		double MaxInputFrameRate {get;}

		/// <summary>
		/// Gets the minimum input size.
		/// </summary>
		Size MinInputSize {get;}

		/// <summary>
		/// Gets the maximum input size.
		/// </summary>
		Size MaxInputSize {get;}

		/// <summary>
		/// Gets the minimum input width.
		/// </summary>
		int MinInputWidth {get;}

		/// <summary>
		/// Gets the maximum input width.
		/// </summary>
		int MaxInputWidth {get;}

		/// <summary>
		/// Gets the minimum input height.
		/// </summary>
		int MinInputHeight {get;}

		/// <summary>
		/// Gets the maximum input height.
		/// </summary>
		int MaxInputHeight {get;}
	}
}

namespace VALMEBEX.IceLink {
	/// <summary>
	/// An interface implemented by video outputs.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public interface IVideoOutput : IMediaOutput<IVideoOutput, IVideoInput, VideoFrame, VideoBuffer, VideoBufferCollection, VideoFormat>, IOutput<IVideoOutput, IVideoInput, VideoFrame, VideoBuffer, VideoBufferCollection, VideoFormat>, IElement, IMediaElement, IVideoElement {

		/// <summary>
		/// Gets the minimum output scale.
		/// </summary>
		double MinOutputScale {get;}

		/// <summary>
		/// Gets the maximum output scale.
		/// </summary>
		double MaxOutputScale {get;}

		/// <summary>
		/// Gets the target output scale.
		/// </summary>
		double TargetOutputScale {get;}

		/// <summary>
		/// Gets the minimum output frame rate.
		/// </summary>
		double MinOutputFrameRate {get;}

		/// <summary>
		/// Gets the maximum output frame rate.
		/// </summary>
		double MaxOutputFrameRate {get;}

		/// <summary>
		/// Gets the target output frame rate.
		/// </summary>
		double TargetOutputFrameRate {get;}

		/// <summary>
		/// Gets the minimum output size.
		/// </summary>
		Size MinOutputSize {get;}

		/// <summary>
		/// Gets the maximum output size.
		/// </summary>
		Size MaxOutputSize {get;}

		/// <summary>
		/// Gets the target output size.
		/// </summary>
		Size TargetOutputSize {get;}

		/// <summary>
		/// Gets the minimum output width.
		/// </summary>
		int MinOutputWidth {get;}

		/// <summary>
		/// Gets the maximum output width.
		/// </summary>
		int MaxOutputWidth {get;}

		/// <summary>
		/// Gets the target output width.
		/// </summary>
		int TargetOutputWidth {get;}

		/// <summary>
		/// Gets the minimum output height.
		/// </summary>
		int MinOutputHeight {get;}

		/// <summary>
		/// Gets the maximum output height.
		/// </summary>
		int MaxOutputHeight {get;}

		/// <summary>
		/// Gets the target output height.
		/// </summary>
		int TargetOutputHeight {get;}
	}
}

namespace VALMEBEX.IceLink {
	/// <summary>
	/// An interface implemented by video streams.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public interface IVideoStream : IMediaStream, IStream {

		/// <summary>
		/// Gets or sets whether the VP8 codec is disabled.
		/// <para>NOTE: The stream should be created with the Invite action or READY state if you want this property to have any effect.</para>
		/// </summary>
		bool Vp8Disabled {get; set;}

		/// <summary>
		/// Gets or sets whether the VP9 codec is disabled.
		/// <para>NOTE: The stream should be created with the Invite action or READY state if you want this property to have any effect.</para>
		/// </summary>
		bool Vp9Disabled {get; set;}

		/// <summary>
		/// Gets or sets whether the H264 codec is disabled.
		/// <para>NOTE: The stream should be created with the Invite action or READY state if you want this property to have any effect.</para>
		/// </summary>
		bool H264Disabled {get; set;}
	}
}

namespace VALMEBEX.IceLink {
	/// <summary>
	/// An interface implemented by video tracks.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public interface IVideoTrack : IMediaTrack {

		/// <summary>
		/// An event that fires when the video size changes.
		/// </summary>
		event Action1<Size> OnSize;

		/// <summary>
		/// Gets the dimensions of the video.
		/// </summary>
		Size Size {get;}

		/// <summary>
		/// Grabs the current image as a 32bpp BGRA format media image.
		/// </summary>
		Future<VideoBuffer> GrabFrame();
	}
}

namespace VALMEBEX.IceLink {
	/// <summary>
	/// An interface implemented by view sinks.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public interface IViewSink<TView> {

		/// <summary>
		/// Gets the view holding the video track.
		/// </summary>
		TView View {get;}

		/// <summary>
		/// Gets or sets the view scale.
		/// </summary>
		LayoutScale ViewScale {get; set;}

		/// <summary>
		/// Gets or sets whether the view is mirrored.
		/// </summary>
		bool ViewMirror {get; set;}
	}
}

namespace VALMEBEX.IceLink {
	/// <summary>
	/// An interface implemented by view sinkable media.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public interface IViewSinkableMedia<TView, TViewSink> : IViewableMedia<TView>
		where TViewSink : IViewSink<TView>
	{

		/// <summary>
		/// Gets the view sink for the media.
		/// </summary>
		TViewSink ViewSink {get;}
	}
}

namespace VALMEBEX.IceLink {
	/// <summary>
	/// An interface implemented by viewable media.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public interface IViewableMedia<TView> {

		/// <summary>
		/// Gets the unique ID of this instance.
		/// </summary>
		string Id {get;}

		/// <summary>
		/// Gets the view holding the track.
		/// </summary>
		TView View {get;}
	}
}

namespace VALMEBEX.IceLink {
	/// <summary>
	/// An interface implemented by web sockets.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public interface IWebSocket {

		/// <summary>
		/// Gets the number of bytes of message data queued for transmission.
		/// </summary>
		int BufferedAmount {get;}

		/// <summary>
		/// Gets whether the socket is connected and ready to send or receive data.
		/// </summary>
		bool IsOpen {get;}

		/// <summary>
		/// Gets whether a particular WebSocket is secure or not.
		/// </summary>
		bool Secure {get;}

		/// <summary>
		/// Attempts to open a connection with the specified URL.
		/// </summary>
		void Open(WebSocketOpenArgs openArgs);

		/// <summary>
		/// Sends data to the connected remote host.
		/// </summary>
		void Send(WebSocketSendArgs sendArgs);

		/// <summary>
		/// Terminates a WebSocket connection gracefully.
		/// </summary>
		void Close();

		/// <summary>
		/// Terminates a WebSocket connection gracefully.
		/// </summary>
		void Close(WebSocketCloseArgs closeArgs);
	}
}

namespace VALMEBEX.IceLink {
	/// <summary>
	/// ICE connection states.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public enum IceConnectionState : int {

		/// <summary>
		/// New ICE connection.
		/// </summary>
		New = 1,

		/// <summary>
		/// ICE connection is attempting to connect.
		/// </summary>
		Checking = 2,

		/// <summary>
		/// ICE connection is connected.
		/// </summary>
		Connected = 3,

		/// <summary>
		/// ICE connection has completed.
		/// </summary>
		Completed = 4,

		/// <summary>
		/// ICE connection has failed.
		/// </summary>
		Failed = 5,

		/// <summary>
		/// ICE connection has disconnected.
		/// </summary>
		Disconnected = 6,

		/// <summary>
		/// ICE connection has closed.
		/// </summary>
		Closed = 7
	}
}

namespace VALMEBEX.IceLink {
	/// <summary>
	/// ICE gather policies.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public enum IceGatherPolicy : int {

		/// <summary>
		/// Lets ICE gather all possible candidates.
		/// </summary>
		All = 1,

		/// <summary>
		/// Asks ICE to not gather host candidates.
		/// </summary>
		NoHost = 2,

		/// <summary>
		/// Asks ICE to only gather relay candidates.
		/// </summary>
		Relay = 3
	}
}

namespace VALMEBEX.IceLink {
	/// <summary>
	/// ICE gathering states.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public enum IceGatheringState : int {

		/// <summary>
		/// New gathering session.
		/// </summary>
		New = 1,

		/// <summary>
		/// ICE is attempting to gather new candidates.
		/// </summary>
		Gathering = 2,

		/// <summary>
		/// ICE has finished attempting to gather new candidates.
		/// </summary>
		Complete = 3,

		/// <summary>
		/// ICE gathering session is closing.
		/// </summary>
		Closing = 4,

		/// <summary>
		/// ICE gathering session has closed.
		/// </summary>
		Closed = 5,

		/// <summary>
		/// ICE gathering session has failed.
		/// </summary>
		Failed = 6
	}
}

namespace VALMEBEX.IceLink {
	/// <summary>
	/// ICE policies.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public enum IcePolicy : int {

		/// <summary>
		/// ICE is required.
		/// </summary>
		Required = 1,

		/// <summary>
		/// ICE is disabled.
		/// </summary>
		Disabled = 2,

		/// <summary>
		/// ICE can be negotiated.
		/// </summary>
		Negotiated = 3
	}
}

namespace VALMEBEX.IceLink {
	/// <summary>
	/// ICE roles.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public enum IceRole : int {

		/// <summary>
		/// Controlling agent.
		/// </summary>
		Controlling = 1,

		/// <summary>
		/// Controlled agent.
		/// </summary>
		Controlled = 2
	}
}

namespace VALMEBEX.IceLink {
	/// <summary>
	/// Possible JSON checker modes.
	/// </summary>
	internal enum JsonCheckerMode : int {

		/// <summary>
		/// Expects a JSON array value next.
		/// </summary>
		Array = 1,

		/// <summary>
		/// Expects nothing next.
		/// </summary>
		Done = 2,

		/// <summary>
		/// Expects an object key next.
		/// </summary>
		Key = 3,

		/// <summary>
		/// Expects a JSON object value next.
		/// </summary>
		Object = 4,

		/// <summary>
		/// Expects a string value next.
		/// </summary>
		String = 5
	}
}

namespace VALMEBEX.IceLink {
	/// <summary>
	/// Layout alignment.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public enum LayoutAlignment : int {

		/// <summary>
		/// Top-left align.
		/// </summary>
		TopLeft = 1,

		/// <summary>
		/// Top align.
		/// </summary>
		Top = 2,

		/// <summary>
		/// Top-right align.
		/// </summary>
		TopRight = 3,

		/// <summary>
		/// Left align.
		/// </summary>
		Left = 4,

		/// <summary>
		/// Center align.
		/// </summary>
		Center = 5,

		/// <summary>
		/// Right align.
		/// </summary>
		Right = 6,

		/// <summary>
		/// Bottom-left align.
		/// </summary>
		BottomLeft = 7,

		/// <summary>
		/// Bottom align.
		/// </summary>
		Bottom = 8,

		/// <summary>
		/// Bottom-right align.
		/// </summary>
		BottomRight = 9
	}
}

namespace VALMEBEX.IceLink {
	/// <summary>
	/// Layout direction.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public enum LayoutDirection : int {

		/// <summary>
		/// Horizontal layout direction.
		/// </summary>
		Horizontal = 1,

		/// <summary>
		/// Vertical layout direction.
		/// </summary>
		Vertical = 2
	}
}

namespace VALMEBEX.IceLink {
	/// <summary>
	/// Layout modes.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public enum LayoutMode : int {

		/// <summary>
		/// Float the local sink on top of the view.
		/// </summary>
		FloatLocal = 1,

		/// <summary>
		/// Float the remote sink on top of the view.
		/// </summary>
		FloatRemote = 2,

		/// <summary>
		/// Connect the local and remote sinks to the view as block elements.
		/// </summary>
		Block = 3,

		/// <summary>
		/// Connect the local and remote sinks to the view as inline elements. This mode is only useful when using non-absolute CSS layout.
		/// </summary>
		Inline = 4
	}
}

namespace VALMEBEX.IceLink {
	/// <summary>
	/// Layout origins.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public enum LayoutOrigin : int {

		/// <summary>
		/// Top-left origin.
		/// </summary>
		TopLeft = 1,

		/// <summary>
		/// Top-right origin.
		/// </summary>
		TopRight = 2,

		/// <summary>
		/// Bottom-right origin.
		/// </summary>
		BottomRight = 3,

		/// <summary>
		/// Bottom-left origin.
		/// </summary>
		BottomLeft = 4
	}
}

namespace VALMEBEX.IceLink {
	/// <summary>
	/// Layout scale.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public enum LayoutScale : int {

		/// <summary>
		/// Contain the image inside the designated area.
		/// </summary>
		Contain = 1,

		/// <summary>
		/// Cover the designated area with the image, clipping it in the process.
		/// </summary>
		Cover = 2,

		/// <summary>
		/// Stretch the image inside the designated area.
		/// </summary>
		Stretch = 3
	}
}

namespace VALMEBEX.IceLink {
	/// <summary>
	/// Possible states for local media instances.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public enum LocalMediaState : int {

		/// <summary>
		/// The local media stream has not been initialized.
		/// </summary>
		New = 1,

		/// <summary>
		/// The local media stream is in the process of starting.
		/// </summary>
		Starting = 2,

		/// <summary>
		/// The local media stream has started and is running.
		/// </summary>
		Started = 3,

		/// <summary>
		/// The local media stream is in the process of stopping.
		/// </summary>
		Stopping = 4,

		/// <summary>
		/// The local media stream has stopped.
		/// </summary>
		Stopped = 5,

		/// <summary>
		/// The local media stream is destroying its resources.
		/// </summary>
		Destroying = 6,

		/// <summary>
		/// The local media stream has been destroyed.
		/// </summary>
		Destroyed = 7
	}
}

namespace VALMEBEX.IceLink {
	/// <summary>
	/// Possible log levels.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public enum LogLevel : int {

		/// <summary>
		/// Verbose log level.
		/// </summary>
		Verbose = 1,

		/// <summary>
		/// Debug log level.
		/// </summary>
		Debug = 2,

		/// <summary>
		/// Info log level.
		/// </summary>
		Info = 3,

		/// <summary>
		/// Warn log level.
		/// </summary>
		Warn = 4,

		/// <summary>
		/// Error log level.
		/// </summary>
		Error = 5,

		/// <summary>
		/// Fatal log level.
		/// </summary>
		Fatal = 6,

		/// <summary>
		/// None log level.
		/// </summary>
		None = 7
	}
}

namespace VALMEBEX.IceLink {
	/// <summary>
	/// MAC types.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public enum MacType : int {

		/// <summary>
		/// HMAC-MD5
		/// </summary>
		HmacMd5 = 1,

		/// <summary>
		/// HMAC-SHA1
		/// </summary>
		HmacSha1 = 2,

		/// <summary>
		/// HMAC-SHA256
		/// </summary>
		HmacSha256 = 3
	}
}

namespace VALMEBEX.IceLink {
	/// <summary>
	/// Media header extension policies.
	/// </summary>
	internal enum MediaHeaderExtensionPolicy : int {

		/// <summary>
		/// Header extensions are enabled only when negotiation completes successfully.
		/// </summary>
		Negotiated = 1,

		/// <summary>
		/// Header extensions are disabled.
		/// </summary>
		Disabled = 2
	}
}

namespace VALMEBEX.IceLink {
	/// <summary>
	/// The possible states for a media pipe.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public enum MediaPipeState : int {

		/// <summary>
		/// The media pipe has been initialized but nothing else has happened after that.
		/// </summary>
		Initialized = 1,

		/// <summary>
		/// Destroy has been called on the media pipe either manually or automatically (as the result of an external state change).
		/// </summary>
		Destroying = 2,

		/// <summary>
		/// The media pipe is no longer doing anything.
		/// </summary>
		Destroyed = 3
	}
}

namespace VALMEBEX.IceLink {
	/// <summary>
	/// The possible states for a media sink.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public enum MediaSinkState : int {

		/// <summary>
		/// The media sink has been initialized but nothing else has happened after that.
		/// </summary>
		Initialized = 1,

		/// <summary>
		/// Destroy has been called on the media sink either manually or automatically (as the result of an external state change).
		/// </summary>
		Destroying = 2,

		/// <summary>
		/// The media sink is no longer doing anything.
		/// </summary>
		Destroyed = 3
	}
}

namespace VALMEBEX.IceLink {
	/// <summary>
	/// The possible states for a media source.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public enum MediaSourceState : int {

		/// <summary>
		/// New source.
		/// </summary>
		New = 1,

		/// <summary>
		/// The source is in the process of starting.
		/// </summary>
		Starting = 2,

		/// <summary>
		/// The source has started and is running.
		/// </summary>
		Started = 3,

		/// <summary>
		/// The source is in the process of stopping.
		/// </summary>
		Stopping = 4,

		/// <summary>
		/// The source has stopped.
		/// </summary>
		Stopped = 5,

		/// <summary>
		/// The source is destroying its resources.
		/// </summary>
		Destroying = 6,

		/// <summary>
		/// The source has been destroyed.
		/// </summary>
		Destroyed = 7
	}
}

namespace VALMEBEX.IceLink {
	/// <summary>
	/// Possible media transport states.
	/// </summary>
	internal enum MediaTransportState : int {

		/// <summary>
		/// A new media transport state.
		/// </summary>
		New = 1,

		/// <summary>
		/// A media transport has started.
		/// </summary>
		Started = 2,

		/// <summary>
		/// A media transport is starting.
		/// </summary>
		Starting = 3,

		/// <summary>
		/// A media transport has stopped.
		/// </summary>
		Stopped = 4,

		/// <summary>
		/// A media transport is stopping.
		/// </summary>
		Stopping = 5,

		/// <summary>
		/// A media transport has failed.
		/// </summary>
		Failed = 6
	}
}

namespace VALMEBEX.IceLink {
	/// <summary>
	/// Multiplex policies.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public enum MultiplexPolicy : int {

		/// <summary>
		/// Channel multiplexing is negotiated. If the remote peer does not support it, multiplexing policy will be disabled.
		/// </summary>
		Negotiated = 1,

		/// <summary>
		/// Channel multiplexing is required. If the remote peer does not support it, negotiation will fail.
		/// </summary>
		Required = 2
	}
}

namespace VALMEBEX.IceLink {
	/// <summary>
	/// NACK PLI policies.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public enum NackPliPolicy : int {

		/// <summary>
		/// NACK PLI is disabled.
		/// </summary>
		Disabled = 1,

		/// <summary>
		/// NACK PLI is negotiated. If the remote peer does not support it, NACK PLI policy will be disabled.
		/// </summary>
		Negotiated = 2
	}
}

namespace VALMEBEX.IceLink {
	/// <summary>
	/// NACK policies.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public enum NackPolicy : int {

		/// <summary>
		/// Disabled. If the remote peer supports it, NACK will still be used in one direction.
		/// </summary>
		Disabled = 1,

		/// <summary>
		/// Enabled if negotiated. If the remote peer does not support it, NACK policy will be disabled.
		/// </summary>
		Negotiated = 2
	}
}

namespace VALMEBEX.IceLink {
	/// <summary>
	/// Possible network types.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public enum NetworkType : int {

		/// <summary>
		/// Network type is unknown.
		/// </summary>
		Unknown = 1,

		/// <summary>
		/// Connection is over wired Ethernet.
		/// </summary>
		Wired = 2,

		/// <summary>
		/// Connection is over wireless Ethernet.
		/// </summary>
		Wireless = 3,

		/// <summary>
		/// Connection is over cellular network.
		/// </summary>
		Cellular = 4,

		/// <summary>
		/// Connection is a VPN connection.
		/// </summary>
		Vpn = 5
	}
}

namespace VALMEBEX.IceLink {
	/// <summary>
	/// Operating systems.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public enum OperatingSystem : int {

		/// <summary>
		/// An unknown operating system.
		/// </summary>
		Unknown = 1,

		/// <summary>
		/// Windows operating systems.
		/// </summary>
		Windows = 2,

		/// <summary>
		/// Android operating system.
		/// </summary>
		Android = 3,

		/// <summary>
		/// MacOS operating systems.
		/// </summary>
		MacOS = 4,

		/// <summary>
		/// iOS operating system.
		/// </summary>
		IOS = 5,

		/// <summary>
		/// Linux operating systems.
		/// </summary>
		Linux = 6,

		/// <summary>
		/// tvOS operating systems.
		/// </summary>
		TvOS = 7,

		/// <summary>
		/// watchOS operating system.
		/// </summary>
		WatchOS = 8
	}
}

namespace VALMEBEX.IceLink {
	/// <summary>
	/// Process frame policies.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public enum ProcessFramePolicy : int {

		/// <summary>
		/// The input handles everything on the same thread it is given, and when it is finished processing, assumes more can be given.
		/// </summary>
		Synchronous = 1,

		/// <summary>
		/// The input runs a separate thread to handle processing work.
		/// </summary>
		Asynchronous = 2
	}
}

namespace VALMEBEX.IceLink {
	/// <summary>
	/// Protocol types.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public enum ProtocolType : int {

		/// <summary>
		/// UDP network protocol.
		/// </summary>
		Udp = 1,

		/// <summary>
		/// TCP network protocol.
		/// </summary>
		Tcp = 2,

		/// <summary>
		/// Secure TLS network protocol.
		/// </summary>
		Tls = 3,

		/// <summary>
		/// An unknown protocol.
		/// </summary>
		Unknown = 4
	}
}

namespace VALMEBEX.IceLink {
	/// <summary>
	/// RED (forward error correction) policies.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public enum RedFecPolicy : int {

		/// <summary>
		/// RED (forward error correction) is disabled.
		/// </summary>
		Disabled = 1,

		/// <summary>
		/// RED (forward error correction) is negotiated. If the remote peer does not support it, RED (forward error correction) policy will be disabled.
		/// </summary>
		Negotiated = 2
	}
}
