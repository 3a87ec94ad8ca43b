/*
 * Records one VP8, VP9 or H.264 video track into a Matroska file. DoWriteHeader writes the EBML
 * header and a segment with a single track, and remembers where the segment size is stored.
 * DoWrite skips frames until the first key frame; WriteFrame then converts timestamps to
 * milliseconds and buffers blocks in the current cluster. FlushCluster writes a cluster and adds
 * its length to the running segment size. DoUpdateHeader flushes the last cluster and patches the
 * final size into the header.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;

namespace VALMEBEX.IceLink.Matroska
{
    /// <summary>
    /// Represents a Matroska video recorder.
    /// </summary>
    [ComVisible(true)]
    public class VideoRecorder : VALMEBEX.IceLink.VideoRecorder
    {
        private int FrameCount;
        private volatile bool KeyFrameWritten; 
        private const int TicksPerMillisecond = 10000;
        /// <summary>
        /// The longest span, in milliseconds from a cluster's timecode, that a cluster may cover
        /// before a new one starts.
        /// </summary>
        private int ClusterInterval = 30000;

        /// <summary>
        /// SegmentSize grows as clusters are written. SegmentSizeOffset is the file position of the
        /// segment's size field.
        /// </summary>
        private int SegmentSize;
        private int SegmentSizeOffset;
        private Cluster CurrentCluster;
        private List<SimpleBlock> CurrentClusterBlocks;

        private bool _IsVp8;
        private bool _IsVp9;
        private bool _IsH264;
        private VideoFormat _InputFormat;

        /// <summary>
        /// Creates a Matroska video recorder.
        /// </summary>
        public VideoRecorder(string path, VideoFormat inputFormat) : base(path)
        {
            // Exactly one codec flag is set, and any other format throws. Later branches can
            // therefore assume one of the three codecs.
            if (inputFormat.IsVp8)
            {
                _IsVp8 = true;
            }
            else if (inputFormat.IsVp9)
            {
                _IsVp9 = true;
            }
            else if (inputFormat.IsH264)
            {
                _IsH264 = true;
            }
            else
            {
                throw new Exception("Matroska video recorder does not currently support the '" + inputFormat.Name + "' codec.");
            }
            _InputFormat = inputFormat;
        }

        protected override bool DoWrite(VideoBuffer buffer, long presentationTimestamp)
        {
            var bufferDataBuffer = buffer.DataBuffer;

            // Frames are refused with false until a key frame of the chosen codec arrives, and the
            // Matroska sink answers a refusal by raising a PLI control frame. After the first key
            // frame, every frame is written.
            if (!KeyFrameWritten)
            {
                if (_IsVp8)
                {
                    if (Vp8.Utility.IsKeyFrame(bufferDataBuffer))
                    {
                        KeyFrameWritten = true;
                    }
                    else
                    {
                        return false;
                    }
                }
                else if (_IsVp9)
                {
                    if (Vp9.Utility.IsKeyFrame(bufferDataBuffer))
                    {
                        KeyFrameWritten = true;
                    }
                    else
                    {
                        return false;
                    }
                }
                else if (_IsH264)
                {
                    if (H264.Utility.IsKeyFrame(bufferDataBuffer))
                    {
                        KeyFrameWritten = true;
                    }
                    else
                    {
                        return false;
                    }
                }
            }

            WriteFrame(bufferDataBuffer, presentationTimestamp);
            FrameCount += 1;
            return true;
        }

        protected override void DoWriteHeader()
        {
            var ebml = new Ebml
            {
                WriteDefaultValues = true,
                DocTypeVersion = 4,
                DocTypeReadVersion = 2
            };
            var ebmlBytes = ebml.GetBytes();
            FileStream.Write(ebmlBytes, 0, ebmlBytes.Length);

            var codecId = "";
            if (_IsVp8)
            {
                codecId = TrackEntry.Vp8CodecId;
            }
            else if (_IsVp9)
            {
                codecId = TrackEntry.Vp9CodecId;
            }
            else if (_IsH264)
            {
                codecId = TrackEntry.H264CodecId;
            }

            var trackEntry = new TrackEntry
            {
                TrackNumber = 1,
                TrackType = TrackType.Video,
                CodecId = codecId,
                FlagLacing = false
            };

            var track = new Track
            {
                TrackEntries = new TrackEntry[]
                {
                    trackEntry
                }
            };

            // An 8-byte size length reserves room so that DoUpdateHeader can rewrite the final
            // size in place without shifting later bytes.
            var segment = new Segment
            {
                SizeLength = 8,
                SegmentInfo = new SegmentInfo(),
                Tracks = new Track[]
                {
                    track
                }
            };
            var segmentBytes = segment.GetBytes();
            FileStream.Write(segmentBytes, 0, segmentBytes.Length);
            SegmentSize = segment.Size;
            // The size field comes right after the EBML header and the segment ID bytes.
            SegmentSizeOffset = ebmlBytes.Length + segment.Id.Length;

            // This starting cluster at timecode 0 is written only if it gets blocks. If the first
            // frame is more than 30000 ms in, WriteFrame replaces it before any block is added.
            CurrentCluster = new Cluster
            {
                Timecode = 0
            };
            CurrentClusterBlocks = new List<SimpleBlock>();
        }

        protected override void DoUpdateHeader()
        {
            // Pending blocks must be flushed first so their bytes are counted in SegmentSize
            // before the size is written.
            FlushCluster();

            var fullSize = Element.SerializeVariableInteger(SegmentSize, 8);                
            File.WriteTo(SegmentSizeOffset, fullSize, 0, fullSize.Length);
        }

        private void FlushCluster()
        {
            // Empty clusters are skipped, so a second call in a row writes nothing.
            if (CurrentClusterBlocks.Count > 0)
            {
                CurrentCluster.SimpleBlocks = CurrentClusterBlocks.ToArray();
                CurrentClusterBlocks.Clear();
                var clusterBytes = CurrentCluster.GetBytes();
                File.Write(clusterBytes, 0, clusterBytes.Length);
                SegmentSize += clusterBytes.Length;
            }
        }

        private void WriteFrame(DataBuffer encodedFrame, long presentationTimestamp)
        {
            // Converts clock units to milliseconds. Example: at ClockRate 90000, a
            // presentationTimestamp of 2,700,000 gives 30000 ms.
            var timestamp = (presentationTimestamp * 1000) / _InputFormat.ClockRate;
            // A new cluster starts once a frame is more than ClusterInterval past the current
            // cluster's timecode. Example: with the cluster at 0, a frame at 30001 ms starts a new
            // cluster, and 30001 becomes its timecode.
            if (timestamp - CurrentCluster.Timecode > ClusterInterval)
            {
                FlushCluster();
                CurrentCluster = new Cluster
                {
                    Timecode = timestamp
                };
            }

            byte flags = 0;
            if ((_IsVp8 && Vp8.Utility.IsKeyFrame(encodedFrame))
                || (_IsH264 && H264.Utility.IsKeyFrame(encodedFrame))
                || (_IsVp9 && Vp9.Utility.IsKeyFrame(encodedFrame)))
            {
                flags = SimpleBlockFlags.Keyframe;
            }

            // The block timecode is stored as an offset from the current cluster's timecode. The
            // block is flagged as a key frame when the codec's check says so.
            var simpleBlock = new SimpleBlock
            {
                Flags = flags,
                Timecode = (int)(timestamp - CurrentCluster.Timecode),
                TrackNumber = 1,
                Data = encodedFrame.ToArray()
            };
            CurrentClusterBlocks.Add(simpleBlock);
        }
    }
}
