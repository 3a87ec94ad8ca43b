/*
 * Records an Opus, PCMU, PCMA or G.722 audio stream into a Matroska file. The constructor picks
 * the codec from the input format and throws for any other. DoWriteHeader writes the EBML header
 * and a Segment with one audio track, then starts an empty cluster in memory. Each DoWrite that
 * counts at least one sample adds a SimpleBlock to that cluster, and WriteFrame writes the cluster
 * out once a frame lands more than 30000 ms after the cluster start. DoUpdateHeader flushes the
 * last cluster and rewrites the segment size, which grows with every flush.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using VALMEBEX.IceLink;

namespace VALMEBEX.IceLink.Matroska
{
	[ComVisible(true)]
	public class AudioRecorder : VALMEBEX.IceLink.AudioRecorder
	{
		/// <summary>
		/// The constructor sets exactly one of these flags or throws, so DoWriteHeader always
		/// builds codec private data.
		/// </summary>
		private bool _IsPcmu;
		private bool _IsPcma;
		private bool _IsOpus;
		private bool _IsG722;

		private int SegmentSize;
		private int SegmentSizeOffset;

		private Cluster CurrentCluster;
		private List<SimpleBlock> CurrentClusterBlocks;

		/// <summary>
		/// In milliseconds, the unit of the timecodes WriteFrame derives; a relative block timecode
		/// of at most 30000 fits in the 16 bits a Block timecode is written in.
		/// </summary>
		private int ClusterInterval = 30000;

		/// <summary>
		/// Frame length in milliseconds for each of the 32 Opus TOC configuration numbers, indexed
		/// by the top five bits of the packet's first byte.
		/// </summary>
		private double[] OpusFrameSizes = new double[] {
			10,  20,  40,  60,
			10,  20,  40,  60,
			10,  20,  40,  60,
			10,  20,
			10,  20,
			2.5, 5, 10, 20,
			2.5, 5, 10, 20,
			2.5, 5, 10, 20,
			2.5, 5, 10, 20};

		private AudioFormat _InputFormat;

		public AudioRecorder(string path, AudioFormat inputFormat)
			: base(path)
		{
			_InputFormat = inputFormat;
			if (inputFormat.IsOpus)
			{
				_IsOpus = true;
			}
			else if (inputFormat.IsPcmu)
			{
				_IsPcmu = true;
			}
			else if (inputFormat.IsPcma)
			{
				_IsPcma = true;
			}
			else if (inputFormat.IsG722)
			{
				_IsG722 = true;
			}
			else
			{
				throw new Exception("Matroska audio recorder does not support the '" + inputFormat.Name + "' codec.");
			}
		}

		protected override bool DoWrite(AudioBuffer buffer, long presentationTimestamp)
		{
			var dataBuffer = buffer.DataBuffer;

			var samples = 0;
			if (_IsOpus)
			{
				if (dataBuffer.Length > 0)
				{
					var type = dataBuffer.Read8(0);
					// Example: a first byte of 0x78 gives index 15, a 20 ms frame, and count code
					// 0, one frame; at a 48000 clock rate that is 48000 * 20 * 1 / 1000 = 960
					// samples.
					var frameSizeLookupIndex = (type & 0xF8) >> 3;
					var frameCountCode = type & 0x03;
					var frameSize = OpusFrameSizes[frameSizeLookupIndex];
					var frameCount = 0;
					if (frameCountCode == 0)
					{
						frameCount = 1;
					}
					else if (frameCountCode == 1)
					{
						frameCount = 2;
					}
					else if (frameCountCode == 2)
					{
						frameCount = 2;
					}
					else if (frameCountCode == 3 && dataBuffer.Length > 1)
					{
						// Code 3 takes the frame count from the low six bits of the second byte; a
						// one-byte packet leaves the count at 0, so the frame is not written.
						frameCount = dataBuffer.Read8(1) & 0x3F;
					}

					samples = (int)((_InputFormat.ClockRate * frameSize * frameCount) / 1000);
				}
			}
			else if (_IsG722)
			{
				// G.722 counts four samples per byte and PCMU/PCMA two, each divided by twice the
				// channel count; 160 mono PCMU bytes give 160. The count only decides whether the
				// frame is written.
				samples = dataBuffer.Length * 4 / (_InputFormat.ChannelCount * 2);
			}
			else
			{
				samples = dataBuffer.Length * 2 / (_InputFormat.ChannelCount * 2);
			}

			// Empty buffers and packets that count to zero samples are skipped and reported as not
			// written.
			if (samples > 0)
			{
				WriteFrame(buffer.DataBuffer, presentationTimestamp);
				return true;
			}

			return false;
		}

		protected override void DoWriteHeader()
		{
			var ebml = new Ebml();
			ebml.WriteDefaultValues = true;
			ebml.DocTypeVersion = 4;
			ebml.DocTypeReadVersion = 2;
			var ebmlBytes = ebml.GetBytes();
			FileStream.Write(ebmlBytes, 0, ebmlBytes.Length);

			var codecId = "";
			Audio audio = null;
			DataBufferStream codecPrivate = null;
			if (_IsOpus)
			{
				codecId = TrackEntry.OpusCodecId;

				// The capacity of 19 matches the bytes written below: 8 for the OpusHead magic,
				// then 1 + 1 + 2 + 4 + 2 + 1.
				codecPrivate = new DataBufferStream(19, true);
				codecPrivate.WriteBytes(Encoding.UTF8.GetBytes("OpusHead"));
				codecPrivate.Write8(1);
				codecPrivate.Write8(_InputFormat.ChannelCount);
				codecPrivate.Write16(0);// remaining samples to the beginning of playback
				codecPrivate.Write32(_InputFormat.ClockRate);// sample rate of original audio
				codecPrivate.Write16(0);// output gain
				codecPrivate.Write8(0);// channel map 0
			}
			else if (_IsPcmu || _IsPcma || _IsG722)
			{
				codecId = TrackEntry.PcmCodecId;

				audio = new Audio();

				// Eighteen bytes in WAVEFORMATEX order: format tag, channels, sample rate, average
				// byte rate and block align left at 0, bits per sample (8 for G.711, 4 for G.722),
				// and an extra size of 0.
				codecPrivate = new DataBufferStream(18, true);
				if (_IsPcmu)
				{
					codecPrivate.Write16(TrackEntry.PcmuFormatTag);
				}
				else if (_IsPcma)
				{
					codecPrivate.Write16(TrackEntry.PcmaFormatTag);
				}
				else if (_IsG722)
				{
					codecPrivate.Write16(TrackEntry.G722FormatTag);
				}
				else
				{
					throw new Exception("Unrecognized codec.");
				}

				audio.Channels = _InputFormat.ChannelCount;
				codecPrivate.Write16(_InputFormat.ChannelCount);

				audio.SamplingFrequency = _InputFormat.ClockRate;
				codecPrivate.Write32(_InputFormat.ClockRate);

				codecPrivate.Write32(0);

				codecPrivate.Write16(0);

				if (_IsPcmu || _IsPcma)
				{
					codecPrivate.Write16(8);
				}
				else if (_IsG722)
				{
					codecPrivate.Write16(4);
				}
				else
				{
					throw new Exception("Unrecognized codec.");
				}

				codecPrivate.Write16(0);
			}

			// https://matroska.org/technical/specs/index.html#Track_Entries_Elements
			var trackEntry = new TrackEntry()
			{
				TrackNumber = 1,
				TrackType = TrackType.Audio,
				CodecId = codecId,
				FlagLacing = false,
				Audio = audio,
				CodecPrivate = codecPrivate.Buffer.ToArray()
			};

			// https://matroska.org/technical/specs/index.html#Tracks
			var track = new Track()
			{
				TrackEntries = new TrackEntry[] { trackEntry }
			};

			// https://matroska.org/technical/specs/index.html#Segment
			var segment = new Segment()
			{
				SizeLength = 8,
				SegmentInfo = new SegmentInfo(),
				Tracks = new Track[] { track }
			};
			var segmentBytes = segment.GetBytes();
			FileStream.Write(segmentBytes, 0, segmentBytes.Length);
			// The 8-byte size field lets DoUpdateHeader overwrite the size in place. The field
			// sits right after the EBML header and the segment ID, which gives SegmentSizeOffset.
			SegmentSize = segment.Size;
			SegmentSizeOffset = ebmlBytes.Length + segment.Id.Length;

			// The first cluster starts at timecode 0; WriteFrame replaces it once a frame falls
			// more than 30000 ms later.
			CurrentCluster = new Cluster()
			{
				Timecode = 0
			};

			CurrentClusterBlocks = new List<SimpleBlock>();
		}

		protected override void DoUpdateHeader()
		{
			// Flushing first adds the pending blocks to SegmentSize before the 8-byte size is
			// rewritten.
			FlushCluster();

			var segmentSizeBytes = Element.SerializeVariableInteger(SegmentSize, 8);
			File.WriteTo(SegmentSizeOffset, segmentSizeBytes, 0, segmentSizeBytes.Length);
		}

		private void FlushCluster()
		{
			// An empty list writes nothing, so flushing twice, or before any frame, leaves the
			// file unchanged.
			if (CurrentClusterBlocks.Count > 0)
			{
				CurrentCluster.SimpleBlocks = CurrentClusterBlocks.ToArray();
				CurrentClusterBlocks.Clear();
				var bytes = CurrentCluster.GetBytes();
				File.Write(bytes, 0, bytes.Length);
				SegmentSize += bytes.Length;
			}
		}

		private void WriteFrame(DataBuffer encodedFrame, long presentationTimestamp)
		{
			// Converts clock-rate ticks to milliseconds; 480000 ticks at 48000 Hz is 10000 ms.
			var timecode = (presentationTimestamp * 1000) / _InputFormat.ClockRate;

			// A frame more than 30000 ms past the cluster start closes the cluster and opens one
			// at this frame's timecode, which keeps each relative block timecode at 30000 or
			// below.
			if (timecode - CurrentCluster.Timecode > ClusterInterval)
			{
				FlushCluster();

				CurrentCluster = new Cluster()
				{
					Timecode = timecode
				};
			}

			var block = new SimpleBlock()
			{
				Timecode = (int)(timecode - CurrentCluster.Timecode),
				TrackNumber = 1,
				Data = encodedFrame.ToArray()
			};
			CurrentClusterBlocks.Add(block);
		}
	}
}
