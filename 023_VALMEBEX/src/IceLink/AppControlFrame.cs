using System.Linq;
using System.Text;

namespace VALMEBEX.IceLink
{
	/// <summary>
	/// A frame used to transport application specific data.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public class AppControlFrame : MediaControlFrame
	{
		/// <summary>
		/// Registered RTCP packet type.
		/// </summary>
		public static int RegisteredPayloadType
		{
			get
			{
				return RegisteredPayloadTypes.APP;
			}
		}

		/// <summary>
		/// Fixed portion of the APP payload header ... i.e. after all of the
		/// normal feedback header stuff (32 bits are sender ssrc) and 32 bits
		/// for the name. 64 bits in total.
		/// </summary>
		public static int FixedPayloadHeaderLength
		{
			get
			{
				// 4 bytes of synchronization source plus 4 bytes of name.
				return 8;
			}
		}

		/// <summary>
		/// Gets or sets the sub-type of the coded data (i.e. app client-specific type).
		/// </summary>
		public int SubType
		{
			get
			{
				return Byte1Last5Bits;
			}
			set
			{
				Byte1Last5Bits = value;
			}
		}

		/// <summary>
		/// Gets or sets the synchronization source of the source of the
		/// associated packet data.
		/// </summary>
		public long SynchronizationSource
		{
			get
			{
				return DataBuffer.Read32(4);
			}
			set
			{
				DataBuffer.Write32(value, 4);
			}
		}

		/// <summary>
		/// Gets or sets the ascii name. All ones indicates that the data encoded
		/// in the similarly named application codec is not important.
		/// </summary>
		public string Name
		{
			get
			{
				return Ascii.Decode(DataBuffer.Subset(8, 4).ToArray());
			}
			set
			{
				// The name field is zeroed first, so a shorter or null name leaves trailing zero
				// bytes rather than old characters.
				DataBuffer.Write32(0U, 8);
				if (value != null)
				{
					byte[] nameBytes = Ascii.Encode(value);
					// Only the first 4 encoded bytes are kept; longer names are truncated.
					var encodedName = DataBuffer.Wrap(nameBytes, 0, MathAssistant.Min(nameBytes.Length, 4));
					DataBuffer.Write(encodedName, 8);
				}
			}
		}

		/// <summary>
		/// Gets the application-dependent data's offset within the frame.
		/// </summary>
		public int DataPayloadOffset
		{
			get
			{
				return MediaControlFrame.FixedHeaderLength + FixedPayloadHeaderLength;
			}
		}

		/// <summary>
		/// Gets the length of the application-dependent data in the frame (multiple of 32 bits).
		/// </summary>
		public int DataLength
		{
			get
			{
				return Data.Length;
			}
		}

		/// <summary>
		/// Gets the application-dependent data in the frame (Multiple of 32 bits).
		/// </summary>
		public DataBuffer Data
		{
			get
			{
				// Data length is the payload length minus the 8-byte fixed part, so it depends on
				// PayloadLengthWithPadding being set.
				return DataBuffer.Subset(DataPayloadOffset, Payload.Length - AppControlFrame.FixedPayloadHeaderLength);
			}
			private set
			{
				DataBuffer.Write(value, DataPayloadOffset);
			}
		}

		/// <summary>
		/// Creates an instance of <c>AppControlFrame</c>.
		/// </summary>
		/// <param name="buffer">The buffer.</param>
		public AppControlFrame(DataBuffer buffer)
			: base(buffer)
		{
			PayloadType = RegisteredPayloadType;
		}

		/// <summary>
		/// Creates an instance of <c>AppControlFrame</c>.
		/// </summary>
		public AppControlFrame()
			: this(DataBuffer.Allocate(FixedHeaderLength + FixedPayloadHeaderLength))
		{
			PayloadLengthWithPadding = FixedPayloadHeaderLength;
		}

		/// <summary>
		/// Creates an instance of <c>AppControlFrame</c>.
		/// </summary>
		/// <param name="subType">The subtype.</param>
		/// <param name="synchronizationSource">The synchronization source.</param>
		/// <param name="name">The name.</param>
		/// <param name="data">The application dependent data (multiple of 32 bits).</param>
		public AppControlFrame(int subType, long synchronizationSource, string name, DataBuffer data)
			: this(DataBuffer.Allocate(FixedHeaderLength + FixedPayloadHeaderLength + data.Length))
		{
			SubType = subType;
			SynchronizationSource = synchronizationSource;
			Name = name;
			// Set after the buffer is sized by the constructor chain, so the write fits.
			Data = data;
			PayloadLengthWithPadding = FixedPayloadHeaderLength + data.Length;
		}
	}
}
