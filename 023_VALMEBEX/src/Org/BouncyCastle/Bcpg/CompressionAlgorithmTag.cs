namespace Org.BouncyCastle.Bcpg
{
    /// <remarks>Basic tags for compression algorithms.</remarks>
    public enum CompressionAlgorithmTag
    {
        /// <summary>
        /// Values are OpenPGP algorithm ids written to the wire; do not renumber.
        /// </summary>
        Uncompressed  = 0,      // RFC 4880, section 9.3
        Zip           = 1,      // RFC 1951
        ZLib          = 2,      // RFC 1950
        BZip2         = 3
    }
}
