/*
 * Describes video formats by name and lays out raw pictures. Packed RGB-family formats take 3 or 4
 * bytes per pixel. Planar and semi-planar YUV (I420, YV12, NV12, NV21) hold a full luma plane
 * followed by chroma at half width and half height, rounded up. VideoBuffer computes strides and
 * sizes for these layouts, fills a buffer with one colour, and converts between raw formats pixel
 * by pixel through RGB using integer BT.601 formulas. VideoFrame builds black frames on top of
 * this. The remaining types are the base source, packetizer, fragment and config classes, and
 * audio packetizers that pass payloads through unchanged.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
	/// <summary>
	/// A video format: a codec name or a raw pixel layout and a clock rate.
	/// </summary>
	[ComVisible(true)]
	public class VideoFormat : MediaFormat<VideoFormat>
	{
		public static string Vp8Name { get { return "VP8"; } }
		public static string Vp9Name { get { return "VP9"; } }
		public static string H264Name { get { return "H264"; } }
		public static string I420Name { get { return "I420"; } }
		public static string YV12Name { get { return "YV12"; } }
		public static string NV12Name { get { return "NV12"; } }
		public static string NV21Name { get { return "NV21"; } }
		public static string RgbName { get { return "RGB"; } }
		public static string BgrName { get { return "BGR"; } }
		public static string RgbaName { get { return "RGBA"; } }
		public static string BgraName { get { return "BGRA"; } }
		public static string ArgbName { get { return "ARGB"; } }
		public static string AbgrName { get { return "ABGR"; } }

		/// <summary>
		/// Each access builds a new instance, so a caller may change the returned format without
		/// affecting others.
		/// </summary>
		public static VideoFormat I420 { get { return new VideoFormat(I420Name); } }
		public static VideoFormat Rgb { get { return new VideoFormat(RgbName); } }
		public static VideoFormat Bgr { get { return new VideoFormat(BgrName); } }
		public static VideoFormat Rgba { get { return new VideoFormat(RgbaName); } }
		public static VideoFormat Bgra { get { return new VideoFormat(BgraName); } }
		public static VideoFormat Argb { get { return new VideoFormat(ArgbName); } }
		public static VideoFormat Abgr { get { return new VideoFormat(AbgrName); } }

		public bool IsVp8 { get { return Is(Vp8Name); } }
		public bool IsVp9 { get { return Is(Vp9Name); } }
		public bool IsH264 { get { return Is(H264Name); } }
		public bool IsI420 { get { return Is(I420Name); } }
		public bool IsYV12 { get { return Is(YV12Name); } }
		public bool IsNV12 { get { return Is(NV12Name); } }
		public bool IsNV21 { get { return Is(NV21Name); } }
		public bool IsRgb { get { return Is(RgbName); } }
		public bool IsBgr { get { return Is(BgrName); } }
		public bool IsRgba { get { return Is(RgbaName); } }
		public bool IsBgra { get { return Is(BgraName); } }
		public bool IsArgb { get { return Is(ArgbName); } }
		public bool IsAbgr { get { return Is(AbgrName); } }

		public bool IsRaw
		{
			// Every name outside these ten, including VP8, VP9, H264 and unknown names, counts as
			// compressed.
			get { return IsI420 || IsYV12 || IsNV12 || IsNV21 || IsRgb || IsBgr || IsRgba || IsBgra || IsArgb || IsAbgr; }
		}

		private bool Is(string name)
		{
			// Names match case-insensitively, so "vp8" and "VP8" are the same format.
			return Name != null && Name.Equals(name, StringComparison.OrdinalIgnoreCase);
		}

		public override bool IsCompressed
		{
			get { return !IsRaw; }
		}

		public override string Parameters
		{
			get { return null; }
		}

		public override FormatInfo Info
		{
			get { return new FormatInfo(this); }
		}

		protected VideoFormat()
			: base()
		{
		}

		/// <summary>
		/// A clock rate of 90000 is used when none is given.
		/// </summary>
		public VideoFormat(string name)
			: base(name, 90000)
		{
		}

		public VideoFormat(string name, int clockRate)
			: base(name, clockRate)
		{
		}

		public VideoFormat(string name, int clockRate, string packetizationMode)
			: base(name, clockRate, packetizationMode)
		{
		}

		public VideoFormat(string name, int clockRate, string profile, string level)
			: base(name, clockRate, profile, level)
		{
		}

		public VideoFormat(string name, int clockRate, string profile, string level, string packetizationMode)
			: base(name, clockRate, profile, level, packetizationMode)
		{
		}

		protected override VideoFormat CreateInstance()
		{
			return new VideoFormat();
		}
	}

	[ComVisible(true)]
	public class VideoFormatCollection : MediaFormatCollection<VideoFormat, VideoFormatCollection>
	{
		protected override VideoFormat[] ArrayFromList(List<VideoFormat> list)
		{
			return list.ToArray();
		}

		protected override VideoFormatCollection CreateCollection()
		{
			return new VideoFormatCollection();
		}
	}

	/// <summary>
	/// A video buffer: the data of one picture (raw or encoded) with its size.
	/// </summary>
	[ComVisible(true)]
	public class VideoBuffer : MediaBuffer<VideoFormat, VideoBuffer>
	{
		private bool _IsMuted;

		public int Width { get; set; }

		public int Height { get; set; }

		public int[] Strides { get; set; }

		public int Stride
		{
			// With no strides this returns 0; the setter replaces the whole array with one entry.
			get { return Strides == null || Strides.Length == 0 ? 0 : Strides[0]; }
			set { Strides = new[] { value }; }
		}

		public bool IsRgb { get { return Format.IsRgb; } }
		public bool IsBgr { get { return Format.IsBgr; } }
		public bool IsRgba { get { return Format.IsRgba; } }
		public bool IsBgra { get { return Format.IsBgra; } }
		public bool IsArgb { get { return Format.IsArgb; } }
		public bool IsAbgr { get { return Format.IsAbgr; } }
		public bool IsI420 { get { return Format.IsI420; } }
		public bool IsYV12 { get { return Format.IsYV12; } }
		public bool IsNV12 { get { return Format.IsNV12; } }
		public bool IsNV21 { get { return Format.IsNV21; } }

		public override bool IsMuted
		{
			get { return _IsMuted; }
		}

		/// <summary>Blanks a raw picture (black); encoded data cannot be muted.</summary>
		public override bool Mute()
		{
			// Muting is refused for compressed or format-less buffers, and the buffer is left
			// untouched.
			if (Format == null || !Format.IsRaw)
			{
				return false;
			}
			// CreateCustom overwrites this buffer's own data in place with black. The wrapper it
			// returns is discarded, and only whether it is null is used.
			var fill = CreateCustom(Width, Height, 0, 0, 0, Format.Name, DataBuffer);
			_IsMuted = fill != null;
			return _IsMuted;
		}

		protected VideoBuffer()
		{
		}

		public VideoBuffer(int width, int height, DataBuffer dataBuffer, VideoFormat format)
			: base(dataBuffer, format)
		{
			Width = width;
			Height = height;
			// Strides follow from width and format; they are null for compressed formats or a
			// non-positive width.
			Strides = GetStrides(width, format == null ? null : format.Name);
		}

		public VideoBuffer(int width, int height, DataBuffer[] dataBuffers, VideoFormat format)
			: base(dataBuffers, format)
		{
			Width = width;
			Height = height;
			Strides = GetStrides(width, format == null ? null : format.Name);
		}

		/// <summary>
		/// Whether the (first) data buffer holds a key frame of the buffer's codec.
		/// </summary>
		public bool IsKeyFrame
		{
			get
			{
				var format = Format;
				if (format == null)
				{
					return false;
				}
				// Only the first data buffer is inspected. Codecs other than these three always
				// report false.
				if (format.IsVp8) return Vp8.Utility.IsKeyFrame(DataBuffer);
				if (format.IsVp9) return Vp9.Utility.IsKeyFrame(DataBuffer);
				if (format.IsH264) return H264.Utility.IsKeyFrame(DataBuffer);
				return false;
			}
		}

		public override VideoBuffer Clone()
		{
			var clone = base.Clone();
			clone.Width = Width;
			clone.Height = Height;
			// The Strides array is shared by reference with the clone, not copied.
			clone.Strides = Strides;
			return clone;
		}

		protected override VideoBuffer CreateInstance()
		{
			return new VideoBuffer();
		}

		private static int GetBytesPerPixel(string formatName)
		{
			var f = new VideoFormat(formatName);
			if (f.IsRgb || f.IsBgr) return 3;
			if (f.IsRgba || f.IsBgra || f.IsArgb || f.IsAbgr) return 4;
			// A result of 0 means "not packed RGB"; callers then try the YUV layouts.
			return 0;
		}

		private static int[] GetStrides(int width, string formatName)
		{
			if (width <= 0 || formatName == null)
			{
				return null;
			}
			var bpp = GetBytesPerPixel(formatName);
			if (bpp > 0)
			{
				// For example, width 640 in RGBA gives a single stride of 2560.
				return new[] { width * bpp };
			}
			var f = new VideoFormat(formatName);
			if (f.IsI420 || f.IsYV12)
			{
				// Chroma rows round up for odd widths; width 641 gives {641, 321, 321}.
				return new[] { width, (width + 1) / 2, (width + 1) / 2 };
			}
			if (f.IsNV12 || f.IsNV21)
			{
				// The interleaved UV row holds two bytes per half-width sample, which equals width
				// when the width is even.
				return new[] { width, width };
			}
			return null;
		}

		/// <summary>
		/// Gets the number of bytes a raw picture of the given size and format takes.
		/// </summary>
		public static int GetMinimumBufferLength(int width, int height, string formatName)
		{
			var bpp = GetBytesPerPixel(formatName);
			if (bpp > 0)
			{
				return width * height * bpp;
			}
			var f = new VideoFormat(formatName);
			if (f.IsI420 || f.IsYV12 || f.IsNV12 || f.IsNV21)
			{
				// For example, 640x480 in I420 gives 307200 + 2 * 76800 = 460800 bytes, and 3x3
				// gives 9 + 2 * 4 = 17.
				var chroma = ((width + 1) / 2) * ((height + 1) / 2);
				return width * height + 2 * chroma;
			}
			// Compressed and unknown formats give 0.
			return 0;
		}

		/// <summary>
		/// Fills dataBuffer with one colour in the given raw format and wraps it in a buffer.
		/// </summary>
		public static VideoBuffer CreateCustom(int width, int height, int r, int g, int b, string formatName, DataBuffer dataBuffer)
		{
			var f = new VideoFormat(formatName);
			// Writing starts at dataBuffer.Index, so the buffer must hold at least
			// GetMinimumBufferLength bytes from there.
			var data = dataBuffer.Data;
			var offset = dataBuffer.Index;
			var bpp = GetBytesPerPixel(formatName);
			if (bpp > 0)
			{
				byte[] pixel;
				if (f.IsRgb) pixel = new[] { (byte)r, (byte)g, (byte)b };
				else if (f.IsBgr) pixel = new[] { (byte)b, (byte)g, (byte)r };
				else if (f.IsRgba) pixel = new[] { (byte)r, (byte)g, (byte)b, (byte)255 };
				else if (f.IsBgra) pixel = new[] { (byte)b, (byte)g, (byte)r, (byte)255 };
				else if (f.IsArgb) pixel = new[] { (byte)255, (byte)r, (byte)g, (byte)b };
				else pixel = new[] { (byte)255, (byte)b, (byte)g, (byte)r };
				// Alpha is written as 255, so every filled pixel is opaque.
				for (int i = 0; i < width * height; i++)
				{
					System.Buffer.BlockCopy(pixel, 0, data, offset + i * bpp, bpp);
				}
			}
			else if (f.IsI420 || f.IsYV12 || f.IsNV12 || f.IsNV21)
			{
				// BT.601 limited range.
				var y = (byte)MathAssistant.Min(MathAssistant.Max(((66 * r + 129 * g + 25 * b + 128) >> 8) + 16, 0), 255);
				// For black (0,0,0) this gives Y=16 and U=V=128. For white (255,255,255),
				// Y=(56100+128)>>8=219, plus 16 gives 235.
				var u = (byte)MathAssistant.Min(MathAssistant.Max(((-38 * r - 74 * g + 112 * b + 128) >> 8) + 128, 0), 255);
				var v = (byte)MathAssistant.Min(MathAssistant.Max(((112 * r - 94 * g - 18 * b + 128) >> 8) + 128, 0), 255);
				var lumaLength = width * height;
				var chromaLength = ((width + 1) / 2) * ((height + 1) / 2);
				for (int i = 0; i < lumaLength; i++) data[offset + i] = y;
				if (f.IsNV12 || f.IsNV21)
				{
					// NV12 interleaves U then V; NV21 stores V then U.
					var first = f.IsNV12 ? u : v;
					var second = f.IsNV12 ? v : u;
					for (int i = 0; i < chromaLength; i++)
					{
						data[offset + lumaLength + 2 * i] = first;
						data[offset + lumaLength + 2 * i + 1] = second;
					}
				}
				else
				{
					// I420 puts the whole U plane before V; YV12 puts V first.
					var first = f.IsI420 ? u : v;
					var second = f.IsI420 ? v : u;
					for (int i = 0; i < chromaLength; i++)
					{
						data[offset + lumaLength + i] = first;
						data[offset + lumaLength + chromaLength + i] = second;
					}
				}
			}
			else
			{
				// Compressed or unknown formats return null, and the data is not written.
				return null;
			}
			return new VideoBuffer(width, height, dataBuffer, f);
		}

		/// <summary>
		/// Converts a raw picture to another raw format (RGB family, I420, YV12, NV12, NV21).
		/// </summary>
		public VideoBuffer Convert(VideoFormat format)
		{
			// A compatible target returns this same buffer, not a copy.
			if (Format != null && Format.IsCompatible(format))
			{
				return this;
			}
			// The target is sized exactly by GetMinimumBufferLength for the new format.
			var target = new VideoBuffer(Width, Height, DataBuffer.Allocate(GetMinimumBufferLength(Width, Height, format.Name)), format);
			// Every pixel round-trips through 8-bit RGB, even when both formats are YUV.
			for (var y = 0; y < Height; y++)
			{
				for (var x = 0; x < Width; x++)
				{
					int r, g, b;
					GetPixel(x, y, out r, out g, out b);
					target.SetPixel(x, y, r, g, b);
				}
			}
			return target;
		}

		private void GetPixel(int x, int y, out int r, out int g, out int b)
		{
			var data = DataBuffer.Data;
			var offset = DataBuffer.Index;
			var bpp = GetBytesPerPixel(Format.Name);
			if (bpp > 0)
			{
				int ri, gi, bi, ai;
				// Alpha is ignored on read; only the three colour channels are taken.
				GetChannelOffsets(out ri, out gi, out bi, out ai);
				var i = offset + (y * Width + x) * bpp;
				r = data[i + ri];
				g = data[i + gi];
				b = data[i + bi];
				return;
			}
			int yi, ui, vi;
			GetPlaneIndexes(x, y, out yi, out ui, out vi);
			// BT.601 limited range.
			var c = 298 * (data[offset + yi] - 16);
			var d = data[offset + ui] - 128;
			var e = data[offset + vi] - 128;
			// Tracing Y=16 and U=V=128: c=d=e=0, so r=g=b=128>>8=0. With Y=235, c=298*219=65262,
			// and (65262+128)>>8 gives 255.
			r = MathAssistant.Min(MathAssistant.Max((c + 409 * e + 128) >> 8, 0), 255);
			g = MathAssistant.Min(MathAssistant.Max((c - 100 * d - 208 * e + 128) >> 8, 0), 255);
			b = MathAssistant.Min(MathAssistant.Max((c + 516 * d + 128) >> 8, 0), 255);
		}

		private void SetPixel(int x, int y, int r, int g, int b)
		{
			var data = DataBuffer.Data;
			var offset = DataBuffer.Index;
			var bpp = GetBytesPerPixel(Format.Name);
			if (bpp > 0)
			{
				int ri, gi, bi, ai;
				GetChannelOffsets(out ri, out gi, out bi, out ai);
				var i = offset + (y * Width + x) * bpp;
				data[i + ri] = (byte)r;
				data[i + gi] = (byte)g;
				data[i + bi] = (byte)b;
				// Formats with alpha always get 255 here, so any source alpha is lost.
				if (ai >= 0)
				{
					data[i + ai] = 255;
				}
				return;
			}
			int yi, ui, vi;
			GetPlaneIndexes(x, y, out yi, out ui, out vi);
			// Luma is written for every pixel, but chroma only at the block corner below.
			data[offset + yi] = (byte)MathAssistant.Min(MathAssistant.Max(((66 * r + 129 * g + 25 * b + 128) >> 8) + 16, 0), 255);
			// Each chroma sample covers 2x2 pixels; the top-left pixel of the block sets it.
			if (x % 2 == 0 && y % 2 == 0)
			{
				data[offset + ui] = (byte)MathAssistant.Min(MathAssistant.Max(((-38 * r - 74 * g + 112 * b + 128) >> 8) + 128, 0), 255);
				data[offset + vi] = (byte)MathAssistant.Min(MathAssistant.Max(((112 * r - 94 * g - 18 * b + 128) >> 8) + 128, 0), 255);
			}
		}

		private void GetChannelOffsets(out int r, out int g, out int b, out int a)
		{
			var f = Format;
			// For example, BGRA gives r=2, g=1, b=0, a=3; an a of -1 means the format has no alpha
			// byte.
			if (f.IsRgb || f.IsRgba) { r = 0; g = 1; b = 2; a = f.IsRgba ? 3 : -1; }
			else if (f.IsBgr || f.IsBgra) { r = 2; g = 1; b = 0; a = f.IsBgra ? 3 : -1; }
			else if (f.IsArgb) { r = 1; g = 2; b = 3; a = 0; }
			else { r = 3; g = 2; b = 1; a = 0; }
		}

		// Same layout as CreateCustom: the luma plane, then the chroma plane(s) at half size.
		private void GetPlaneIndexes(int x, int y, out int yi, out int ui, out int vi)
		{
			var f = Format;
			var lumaLength = Width * Height;
			var chromaLength = ((Width + 1) / 2) * ((Height + 1) / 2);
			// ci indexes the chroma sample of the pixel's 2x2 block. With Width 5, pixel (3,3)
			// gives (3/2)*3 + 3/2 = 4.
			var ci = (y / 2) * ((Width + 1) / 2) + x / 2;
			yi = y * Width + x;
			if (f.IsNV12 || f.IsNV21)
			{
				// In NV12, U sits at the even byte of each pair and V at the odd byte; NV21 swaps
				// them.
				ui = lumaLength + 2 * ci + (f.IsNV12 ? 0 : 1);
				vi = lumaLength + 2 * ci + (f.IsNV12 ? 1 : 0);
			}
			else
			{
				// YV12 finds U after the whole V plane, the reverse of I420.
				ui = lumaLength + (f.IsI420 ? ci : chromaLength + ci);
				vi = lumaLength + (f.IsI420 ? chromaLength + ci : ci);
			}
		}
	}

	/// <summary>
	/// A video frame.
	/// </summary>
	[ComVisible(true)]
	public class VideoFrame : MediaFrame<VideoBuffer, VideoBufferCollection, VideoFormat, VideoFrame>
	{
		public VideoFrame()
		{
		}

		public VideoFrame(VideoBuffer buffer)
			: base(buffer)
		{
		}

		public VideoFrame(VideoBuffer[] buffers)
			: base(buffers)
		{
		}

		public override VideoFrame CreateInstance()
		{
			return new VideoFrame();
		}

		protected override VideoBufferCollection CreateMediaBufferCollection()
		{
			return new VideoBufferCollection();
		}

		public override string ToString()
		{
			var buffer = LastBuffer;
			// The size shown is taken from the last buffer of the frame.
			return buffer == null ? "Video Frame" : "Video Frame (" + buffer.Width + "x" + buffer.Height + ")";
		}

		/// <summary>
		/// Generates a black raw frame of the given size and format.
		/// </summary>
		public static VideoFrame GenerateFrame(int width, int height, string formatName)
		{
			// The buffer is allocated at exactly the minimum raw size and then filled with black
			// (0,0,0).
			var dataBuffer = DataBuffer.Allocate(VideoBuffer.GetMinimumBufferLength(width, height, formatName));
			return new VideoFrame(VideoBuffer.CreateCustom(width, height, 0, 0, 0, formatName, dataBuffer));
		}
	}

	/// <summary>
	/// An element of a video track.
	/// </summary>
	[ComVisible(true)]
	public interface IVideoElement : IMediaElement
	{
	}

	[ComVisible(true)]
	public interface IVideoSource : IElement, IVideoElement, IMediaElement, IMediaSource<IVideoSource, IVideoSink, VideoFrame, VideoBuffer, VideoBufferCollection, VideoFormat>, ISource<IVideoSource, IVideoSink, VideoFrame, VideoBuffer, VideoBufferCollection, VideoFormat>
	{
	}

	[ComVisible(true)]
	public interface IVideoSink : IElement, IVideoElement, IMediaElement, IMediaSink<IVideoSource, IVideoSink, VideoFrame, VideoBuffer, VideoBufferCollection, VideoFormat>, ISink<IVideoSource, IVideoSink, VideoFrame, VideoBuffer, VideoBufferCollection, VideoFormat>
	{
	}

	/// <summary>
	/// The base of video sources.
	/// </summary>
	[ComVisible(true)]
	public abstract class VideoSource : MediaSource<IVideoOutput, IVideoInput, IVideoInputCollection, VideoSource, VideoFrame, VideoBuffer, VideoBufferCollection, VideoFormat>, IVideoOutput
	{
		/// <summary>
		/// These constraints start at -1 until a subclass sets them.
		/// </summary>
		public virtual double MinOutputScale { get; protected set; } = -1;
		public virtual double MaxOutputScale { get; protected set; } = -1;
		public virtual double TargetOutputScale { get; protected set; } = -1;
		public virtual double MinOutputFrameRate { get; protected set; } = -1;
		public virtual double MaxOutputFrameRate { get; protected set; } = -1;
		public virtual double TargetOutputFrameRate { get; protected set; } = -1;
		public virtual Size MinOutputSize { get; protected set; }
		public virtual Size MaxOutputSize { get; protected set; }
		public virtual Size TargetOutputSize { get; protected set; }
		/// <summary>
		/// Width and height constraints are derived from the matching size constraint through
		/// ConstraintUtility.
		/// </summary>
		public virtual int MinOutputWidth { get { return ConstraintUtility.GetWidth(MinOutputSize); } }
		public virtual int MaxOutputWidth { get { return ConstraintUtility.GetWidth(MaxOutputSize); } }
		public virtual int TargetOutputWidth { get { return ConstraintUtility.GetWidth(TargetOutputSize); } }
		public virtual int MinOutputHeight { get { return ConstraintUtility.GetHeight(MinOutputSize); } }
		public virtual int MaxOutputHeight { get { return ConstraintUtility.GetHeight(MaxOutputSize); } }
		public virtual int TargetOutputHeight { get { return ConstraintUtility.GetHeight(TargetOutputSize); } }

		public VideoSource(VideoFormat outputFormat)
			: base(outputFormat)
		{
		}

		protected override IVideoInputCollection CreateInputCollection(IVideoOutput output)
		{
			return new IVideoInputCollection(output);
		}
	}

	/// <summary>
	/// The base of video packetizers: raw (encoded) frames in, RTP payloads out.
	/// </summary>
	[ComVisible(true)]
	public abstract class VideoPacketizer : VideoPipe
	{
		/// <summary>
		/// Each side gets its own clone, so setting IsPacketized changes neither the caller's
		/// format nor the other side's.
		/// </summary>
		private static VideoFormat CloneFormat(VideoFormat format, bool isPacketized)
		{
			if (format == null)
			{
				return null;
			}
			var clone = format.Clone();
			clone.IsPacketized = isPacketized;
			return clone;
		}

		/// <summary>
		/// The input format is marked unpacketized and the output format packetized, with the
		/// format otherwise the same.
		/// </summary>
		public VideoPacketizer(VideoFormat format)
			: base(CloneFormat(format, false), CloneFormat(format, true))
		{
		}

		public VideoPacketizer(IVideoOutput input)
			: this(input.OutputFormat)
		{
			// The input is attached only after the base is built from the input's own output
			// format.
			AddInput(input);
		}
	}

	/// <summary>
	/// A fragment of a video frame, as carried in one RTP packet.
	/// </summary>
	[ComVisible(true)]
	public abstract class VideoFragment
	{
		public bool First { get; set; }

		public bool Last { get; set; }

		public long SequenceNumber { get; set; }

		public DataBuffer Buffer { get; set; }

		public virtual void Destroy()
		{
		}
	}

	/// <summary>
	/// Video encoding settings.
	/// </summary>
	[ComVisible(true)]
	public class VideoEncodingConfig
	{
		/// <summary>
		/// All three settings start at -1 until they are set.
		/// </summary>
		public int Bitrate { get; set; } = -1;
		public double FrameRate { get; set; } = -1;
		public double Scale { get; set; } = -1;
	}

	/// <summary>
	/// Audio encoding settings.
	/// </summary>
	[ComVisible(true)]
	public class AudioEncodingConfig
	{
		public int Bitrate { get; set; } = -1;
	}

	[ComVisible(true)]
	public interface IAudioElement : IMediaElement
	{
	}

	[ComVisible(true)]
	public interface IAudioSink : IElement, IAudioElement, IMediaElement, IMediaSink<IAudioSource, IAudioSink, AudioFrame, AudioBuffer, AudioBufferCollection, AudioFormat>, ISink<IAudioSource, IAudioSink, AudioFrame, AudioBuffer, AudioBufferCollection, AudioFormat>
	{
	}

	/// <summary>
	/// Audio packetizer that passes each raw frame on as one RTP payload.
	/// </summary>
	[ComVisible(true)]
	public abstract class BasicAudioPacketizer : AudioPacketizer
	{
		public override string Label
		{
			get { return OutputFormat.Name + " Packetizer"; }
		}

		public BasicAudioPacketizer(AudioFormat format)
			: base(format)
		{
		}

		public BasicAudioPacketizer(AudioFormat inputFormat, AudioFormat outputFormat)
			: base(inputFormat, outputFormat)
		{
		}

		protected override void DoProcessFrame(AudioFrame frame, AudioBuffer inputBuffer)
		{
			// The payload bytes are not copied. The same DataBuffer is wrapped with the output
			// format, added to the incoming frame and raised with it.
			var outputBuffer = new AudioBuffer(inputBuffer.DataBuffer, OutputFormat);
			frame.AddBuffer(outputBuffer);
			RaiseFrame(frame);
		}

		protected override void DoDestroy()
		{
		}
	}

	/// <summary>
	/// Audio depacketizer that takes each RTP payload as one frame.
	/// </summary>
	[ComVisible(true)]
	public abstract class BasicAudioDepacketizer : AudioDepacketizer
	{
		public override string Label
		{
			get { return OutputFormat.Name + " Depacketizer"; }
		}

		public BasicAudioDepacketizer(AudioFormat format)
			: base(format)
		{
		}

		public BasicAudioDepacketizer(AudioFormat inputFormat, AudioFormat outputFormat)
			: base(inputFormat, outputFormat)
		{
		}

		protected override void DoProcessFrame(AudioFrame frame, AudioBuffer inputBuffer)
		{
			// As in the packetizer, the input DataBuffer is reused under OutputFormat, and the
			// same frame object is passed on.
			var outputBuffer = new AudioBuffer(inputBuffer.DataBuffer, OutputFormat);
			frame.AddBuffer(outputBuffer);
			RaiseFrame(frame);
		}

		protected override void DoDestroy()
		{
		}
	}
}
