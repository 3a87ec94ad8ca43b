/*
 * Trickle ICE support choice; values start at 1, leaving zero unnamed.
 */
namespace VALMEBEX.IceLink
{
    [System.Runtime.InteropServices.ComVisible(true)]
    public enum TrickleIceSupportPolicy
    {
        NotSupported = 1,
        FullTrickle = 2
    }
}
