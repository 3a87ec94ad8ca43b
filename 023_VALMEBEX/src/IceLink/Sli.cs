using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// A slice loss indication.
    /// </summary>
    [ComVisible(true)]
    public class Sli
    {
        /// <summary>
        /// Gets the data buffer.
        /// </summary>
        /// <value>The data buffer.</value>
        public DataBuffer DataBuffer { get; private set; }

        /// <summary>
        /// Gets or sets the first bit.
        /// </summary>
        /// <value>The first bit.</value>
        public int First { get { return DataBuffer.Read13(0, 0); } set { DataBuffer.Write13(value, 0, 0); } }

        /// <summary>
        /// Gets or sets the number of lost pictures.
        /// </summary>
        /// <value>The number of lost pictures.</value>
        public int Number { get { return DataBuffer.Read13(1, 5); } set { DataBuffer.Write13(value, 1, 5); } }

        /// <summary>
        /// Gets or sets the latest lost picture ID.
        /// </summary>
        /// <value>The latest lost picture ID.</value>
        public int PictureId { get { return DataBuffer.Read6(3, 2); } set { DataBuffer.Write6(value, 3, 2); } }

        /// <summary>
        /// Initializes a new instance of the <see cref="Sli" /> class.
        /// </summary>
        public Sli()
            : this(DataBuffer.Allocate(4))
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="Sli" /> class using the specified buffer.
        /// </summary>
        /// <param name="buffer">The buffer.</param>
        public Sli(DataBuffer buffer)
        {
            // The buffer is wrapped, not copied. Each accessor reads or writes the bit fields
            // inside it directly.
            DataBuffer = buffer;
        }
    }
}
