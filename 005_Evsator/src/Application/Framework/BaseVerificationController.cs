using System;
using System.Collections.Generic;
using log4net;

namespace Evsator.Application.Framework
{
    /// <summary>
    /// Matches a captured fingerprint against the card's minutiae records. Authenticate throws
    /// when the best score stays under the threshold: the configured FingerprintMatchThreshold, or
    /// the matcher's DefaultThreshold when none is set.
    /// </summary>
    internal abstract class BaseVerificationController : IVerificationController
    {
        protected static readonly ILog L = LogManager.GetLogger(typeof(BaseVerificationController));

        protected readonly IApplicationFramework Framework;

        protected BaseVerificationController(IApplicationFramework framework)
        {
            Framework = framework;
        }

        public abstract string Matcher { get; }

        public abstract int DefaultThreshold { get; }

        protected abstract float PerformAuthentication(ICollection<byte[]> cbeffs, byte[] fingerprint);

        public void Authenticate(ICardholderCredentials credentials, byte[] fingerprint, IAuditSession session)
        {
            float score = PerformAuthentication(credentials.FingerprintTemplates, fingerprint);
            float threshold = Framework.Configuration.FingerprintMatchThreshold > 0 ? Framework.Configuration.FingerprintMatchThreshold : DefaultThreshold;
            L.DebugFormat("{0} match score {1}, threshold {2}", Matcher, score, threshold);
            if (session != null)
            {
                session.MatchScore = (int)score;
                MatchTypes matchType;
                if (Enum.TryParse(Matcher, out matchType))
                    session.MatchType = matchType;
            }
            if (score < threshold)
                throw new NonMatchVerificationException("The fingerprint did not match the card.");
        }

        protected IList<byte[]> GetFmrs(ICollection<byte[]> cbeffs, bool truncateMinutae, bool split)
        {
            return new FmrExtractor().GetFmrs(cbeffs, truncateMinutae, split);
        }

        /// <summary>
        /// As GetFmrs, but a card block that holds no minutiae record gives an empty list.
        /// </summary>
        protected IList<byte[]> TryGetFmrs(ICollection<byte[]> cbeffs, bool truncateMinutae, bool split)
        {
            try
            {
                return GetFmrs(cbeffs, truncateMinutae, split);
            }
            catch (ArgumentException ex)
            {
                L.Warn("No minutiae records: " + ex.Message);
                return new List<byte[]>();
            }
        }

        /// <summary>The product's system ID; the Identix matcher gives the engine's own computer ID.</summary>
        public virtual string ComputerID
        {
            get { return Framework.LicenseController.SystemID; }
        }

        /// <summary>
        /// The matcher's customer ID and licence string are kept in the settings file, so every
        /// controller the platform builds has those that the licence form set.
        /// </summary>
        public string CustomerID
        {
            get { return Settings.Default.GetString("verification.customerid"); }
            set { Settings.Default["verification.customerid"] = value; }
        }

        public string LicenseString
        {
            get { return Settings.Default.GetString("verification.licensestring"); }
            set { Settings.Default["verification.licensestring"] = value; }
        }

        public virtual bool ValidLicense
        {
            get { return true; }
        }

        public virtual bool NeedsLicense
        {
            get { return false; }
        }
    }
}
