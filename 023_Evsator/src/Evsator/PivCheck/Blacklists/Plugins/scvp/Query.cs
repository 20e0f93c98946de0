/*
 * Builds the query part of a validation request and encodes it as a DER sequence. The constructor
 * fixes the queried certificates, the initial checks and the validation policy. Everything else is
 * set through properties or added to the exposed lists before ToAsn1Object is called, which
 * encodes whatever the object holds at that moment. Unset or empty optional values are skipped.
 */
using System.Collections.Generic;

using Org.BouncyCastle.Asn1;
using Org.BouncyCastle.Asn1.X509;
using Org.BouncyCastle.X509;

namespace Evsator.PivCheck.Blacklists.Plugins.scvp
{
    internal class Query : Asn1Encodable
    {
        // System Checks
        private const string StateCheckBaseOid = "1.3.6.1.5.5.7.17";
        public const string BuildPkcPathOid = StateCheckBaseOid + ".1";
        public const string BuildValidPkcPathOid = StateCheckBaseOid + ".2";
        public const string BuildStatusCheckedPkcPathOid = StateCheckBaseOid + ".3";
        public const string BuildAaPathOid = StateCheckBaseOid + ".4";
        public const string BuildValidAaPathOid = StateCheckBaseOid + ".5";
        public const string BuildStatusCheckedAaPathOid = StateCheckBaseOid + ".6";
        public const string StatusCheckAcAndBuildStatusCheckedAaPathOid = StateCheckBaseOid + ".7";

        // System Want Back Information
        private const string WantBackBaseOid = "1.3.6.1.5.5.7.18";
        public const string WantBackPkcBestCertPath = WantBackBaseOid + ".1";
        public const string WantBackPkcRevocationInfo = WantBackBaseOid + ".2";
        public const string WantBackPkcPublicKeyInfo = WantBackBaseOid + ".4";
        public const string WantBackAaCertPath = WantBackBaseOid + ".5";
        public const string WantBackAaRevocationInfo = WantBackBaseOid + ".6";
        public const string WantBackAcRevocationIfno = WantBackBaseOid + ".7";
        public const string WantBackRelayedResponses = WantBackBaseOid + ".9";
        public const string WantBackPkcCert = WantBackBaseOid + ".10";
        public const string WantBackAcCert = WantBackBaseOid + ".11";
        public const string WantBackPkcAllCertPaths = WantBackBaseOid + ".12";
        public const string WantBackPkcEeRevocationInfo = WantBackBaseOid + ".13";
        public const string WantBackPkcCAsRevocationInfo = WantBackBaseOid + ".14";

        // System Validation Policies
        public const string DefaultValidationPolicy = "1.3.6.1.5.5.7.19.1";

        /// <summary>
        /// The required parts are set by the constructor. _checks is a list, so callers can still
        /// add checks after construction.
        /// </summary>
        private readonly CertReferences _queriedCerts;
        private readonly List<DerObjectIdentifier> _checks = new List<DerObjectIdentifier>();
        private readonly List<DerObjectIdentifier> _wantBack = new List<DerObjectIdentifier>();
        private readonly ValidationPolicy _validationPolicy;
        private ResponseFlags _responseFlags;
        private DerOctetString _serverContextInfo;
        private DerGeneralizedTime _validationTime;
        private readonly List<X509Certificate> _intermediateCerts = new List<X509Certificate>();
        private readonly List<RevocationInfo> _revInfos = new List<RevocationInfo>();
        private DerGeneralizedTime _producedAt;
        private X509Extensions _queryExtensions;

        public CertReferences QueriedCerts { get { return _queriedCerts; } }
        public List<DerObjectIdentifier> Checks { get { return _checks; } }
        public List<DerObjectIdentifier> WantBack { get { return _wantBack; } }
        public ValidationPolicy ValidationPolicy { get { return _validationPolicy; } }
        public ResponseFlags ResponseFlags { get { return _responseFlags; } set { _responseFlags = value; } }
        public DerOctetString ServerContextInfo { get { return _serverContextInfo; } set { _serverContextInfo = value; } }
        public DerGeneralizedTime ValidationTime { get { return _validationTime; } set { _validationTime = value; } }
        public List<X509Certificate> IntermediateCerts { get { return _intermediateCerts; } }
        public List<RevocationInfo> RevInfos { get { return _revInfos; } }
        public DerGeneralizedTime ProducedAt { get { return _producedAt; } set { _producedAt = value; } }
        public X509Extensions QueryExtensions { get { return _queryExtensions; } set { _queryExtensions = value; } }

        /// <summary>
        /// The given checks are copied into the internal list, so later changes to the caller's
        /// collection are not seen. A null collection makes AddRange throw.
        /// </summary>
        public Query(CertReferences queriedCerts, IEnumerable<DerObjectIdentifier> checks, ValidationPolicy validationPolicy)
        {
            _queriedCerts = queriedCerts;
            _checks.AddRange(checks);
            _validationPolicy = validationPolicy;
        }

        public override Asn1Object ToAsn1Object()
        {
            // The element order here fixes the encoded layout: queried certificates, then checks
            // (written even when the list is empty, as a zero-length sequence), then the optional
            // want-back list under tag 1, then the policy.
            var asn1Encodables = new Asn1EncodableVector { _queriedCerts, new DerSequence(_checks.ToArray()) };
            if (_wantBack.Count > 0) asn1Encodables.Add(new DerTaggedObject(false, 1, new DerSequence(_wantBack.ToArray())));
            asn1Encodables.Add(_validationPolicy);
            // Response flags are the only optional value added without a context tag. Its
            // position, between the policy and tag 2, is what identifies it.
            if (_responseFlags != null) asn1Encodables.Add(_responseFlags);
            if (_serverContextInfo != null) asn1Encodables.Add(new DerTaggedObject(false, 2, _serverContextInfo));
            if (_validationTime != null) asn1Encodables.Add(new DerTaggedObject(false, 3, _validationTime));
            // The list holds certificate objects rather than encodable values, so each one is
            // re-parsed from its encoded bytes before being wrapped under tag 4, keeping list
            // order.
            if (_intermediateCerts.Count > 0)
            {
                var icSequence = new Asn1EncodableVector();
                _intermediateCerts.ForEach(i => icSequence.Add(Asn1Object.FromByteArray(i.GetEncoded())));
                asn1Encodables.Add(new DerTaggedObject(false, 4, new DerSequence(icSequence)));
            }
            // With every option unset and no want-backs, the result has just three elements:
            // certificates, checks and policy.
            if (_revInfos.Count > 0) asn1Encodables.Add(new DerTaggedObject(false, 5, new DerSequence(_revInfos.ToArray())));
            if (_producedAt != null) asn1Encodables.Add(new DerTaggedObject(false, 6, _producedAt));
            if (_queryExtensions != null) asn1Encodables.Add(new DerTaggedObject(false, 7, _queryExtensions));
            return new DerSequence(asn1Encodables);
        }
    }
}
