/*
 * Carries the tie-breaker and the trickle ICE, multiplex and bundle policies that
 * CreateOfferAnswer reads when building a session description.
 */
namespace VALMEBEX.IceLink
{
	internal class SessionDescriptionRequirements
	{
		public string TieBreaker
		{
			get;
			set;
		}

		public TrickleIcePolicy TrickleIcePolicy
		{
			get;
			set;
		}

		public MultiplexPolicy MultiplexPolicy
		{
			get;
			set;
		}

		public BundlePolicy BundlePolicy
		{
			get;
			set;
		}

		public SessionDescriptionRequirements(string tieBreaker, TrickleIcePolicy trickleIcePolicy, MultiplexPolicy multiplexPolicy, BundlePolicy bundlePolicy)
		{
			TieBreaker = tieBreaker;
			TrickleIcePolicy = trickleIcePolicy;
			MultiplexPolicy = multiplexPolicy;
			BundlePolicy = bundlePolicy;
		}
	}
}
