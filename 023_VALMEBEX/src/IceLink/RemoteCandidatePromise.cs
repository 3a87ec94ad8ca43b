namespace VALMEBEX.IceLink
{
  /// <summary>
  /// A promise that also carries the candidate it was made for, so a handler can tell which
  /// candidate a result belongs to.
  /// </summary>
  internal class RemoteCandidatePromise : Promise<Candidate>
  {
	  public Candidate RemoteCandidate
	  {
	    get;
	    private set;
	  }

	  /// <summary>
	  /// Creates a new instance of the class.
	  /// </summary>
	  public RemoteCandidatePromise(Candidate remoteCandidate)
	  {
	    RemoteCandidate = remoteCandidate;
	  }
  }
}
