namespace Org.BouncyCastle.Crypto
{
    using Stream = System.IO.Stream;

    public interface IStreamCalculator
    {
        /// <summary>
        /// Data is written to Stream; GetResult then returns the outcome.
        /// </summary>
        Stream Stream { get; }

        /// <summary>
        /// Returns a result of calculation. Caller shouldn't invoke this method after Dispose
        ///  is called.
        /// </summary>
        object GetResult();
    }
}
