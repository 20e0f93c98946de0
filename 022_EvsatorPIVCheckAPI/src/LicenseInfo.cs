/*
 * Immutable result of a license download: the API license plus a customer ID and license for the
 * matcher, set once by the internal constructor and exposed read-only.
 */
namespace Evsator.PIVCheckAPI
{
	public class LicenseInfo
	{
		private readonly string _license;
		private readonly string _matcherCustomerID;
		private readonly string _matcherLicense;

		public string License
		{
			get { return _license; }
		}

		public string MatcherCustomerID
		{
			get { return _matcherCustomerID; }
		}

		public string MatcherLicense
		{
			get { return _matcherLicense; }
		}

		internal LicenseInfo(string license, string matcherCustomerId, string matcherLicense)
		{
			_license = license;
			_matcherCustomerID = matcherCustomerId;
			_matcherLicense = matcherLicense;
		}
	}
}
