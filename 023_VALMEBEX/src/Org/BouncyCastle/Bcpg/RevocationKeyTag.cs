namespace Org.BouncyCastle.Bcpg
{
    /// <summary>OpenPGP Revocation Key class tags</summary>
    public enum RevocationKeyTag
        : byte
    {
        /// <summary>Default for a revocation key.</summary>
        ClassDefault    = (byte)0x80,

        /// <summary>Tag in use for revocation key.</summary>
        ClassSensitive  = (byte)0x40,
    }
}
