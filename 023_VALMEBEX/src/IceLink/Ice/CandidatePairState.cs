/*
 * ICE candidate pair states; values start at 1, so default zero names none.
 */
namespace VALMEBEX.IceLink.Ice
{
    internal enum CandidatePairState
    {
        New = 1,
        Waiting = 2,
        InProgress = 3,
        Succeeded = 4,
        Failed = 5,
        Closed = 6,
        ConnectivityLost = 7
    }
}
