/*
 * Builds the DER encoding of a validation request: a required version and query, followed by
 * optional fields. Each optional field is added only when set and is implicitly tagged with its
 * own number. Callers fill the settable properties before calling ToAsn1Object, which reads them
 * at encoding time.
 */
using Org.BouncyCastle.Asn1;
using Org.BouncyCastle.Asn1.X509;

namespace Evsator.PivCheck.Blacklists.Plugins.scvp
{
    class CVRequest : Asn1Encodable {
        public const string CVRequestOid = "1.2.840.113549.1.9.16.1.10";

        /// <summary>
        /// Defaults to version 1. Only the two-argument constructor can replace it, including with
        /// null, which later makes encoding throw.
        /// </summary>
        private readonly Org.BouncyCastle.Asn1.DerInteger _cvRequestVersion = new Org.BouncyCastle.Asn1.DerInteger(1);
        private readonly Query _query;
        private GeneralName _requestorRef;
        /// <summary>
        /// Set only when a nonce is wanted; encoded under tag 1 and omitted when null.
        /// </summary>
        private DerOctetString _requestNonce;
        private GeneralName _requestorName;
        private GeneralName _responderName;
        private X509Extensions _requestExtensions;
        private AlgorithmIdentifier _signatureAlg;
        private DerObjectIdentifier _hashAlg;
        private DerUtf8String _requestorText; 

        public DerInteger CVRequestVersion {
            get { return _cvRequestVersion; }
        }
        public Query Query {
            get { return _query; }
        }
        public GeneralName RequestorRef {
            get { return _requestorRef; }
            set { _requestorRef = value; }
        }
        public DerOctetString RequestNonce {
            get { return _requestNonce; }
            set { _requestNonce = value; }
        }
        public GeneralName RequestorName {
            get { return _requestorName; }
            set { _requestorName = value; }
        }
        public GeneralName ResponderName {
            get { return _responderName; }
            set { _responderName = value; }
        }
        public X509Extensions RequestExtensions {
            get { return _requestExtensions; }
            set { _requestExtensions = value; }
        }
        public AlgorithmIdentifier SignatureAlg {
            get { return _signatureAlg; }
            set { _signatureAlg = value; }
        }
        public DerObjectIdentifier HashAlg {
            get { return _hashAlg; }
            set { _hashAlg = value; }
        }
        public DerUtf8String RequestorText {
            get { return _requestorText; }
            set { _requestorText = value; }
        }

        public CVRequest(Query query) {
            _query = query;
        }

        public CVRequest(Org.BouncyCastle.Asn1.DerInteger version, Query query) {
            _cvRequestVersion = version;
            _query = query;
        }
        
        /// <summary>
        /// Both required members are checked before any encoding, so a null one throws
        /// NullReferenceException with a message naming the missing member.
        /// </summary>
        public override Org.BouncyCastle.Asn1.Asn1Object ToAsn1Object() {
            if(_cvRequestVersion == null)
                throw new System.NullReferenceException("cvRequestVersion is required");
            if(_query == null)
                throw new System.NullReferenceException("query is required");

            // The element order is fixed: version, query, then tags 0 through 7 in ascending
            // order. For example, with only a nonce and requestor text set, the sequence is
            // version, query, [1] nonce, [7] text.
            var v = new Asn1EncodableVector(_cvRequestVersion, _query);

            // Fields left null are simply omitted, with no placeholders, so a reader identifies
            // each present optional field only by its tag number.
            if (_requestorRef != null) {
                v.Add(new DerTaggedObject(false, 0, _requestorRef));
            }
            if (_requestNonce != null) {
                v.Add(new DerTaggedObject(false, 1, _requestNonce));
            }
            if (_requestorName != null) {
                v.Add(new DerTaggedObject(false, 2, _requestorName));
            }
            if (_responderName != null) {
                v.Add(new DerTaggedObject(false, 3, _responderName));
            }
            if (_requestExtensions != null) {
                v.Add(new DerTaggedObject(false, 4, _requestExtensions));
            }
            if (_signatureAlg != null) {
                v.Add(new DerTaggedObject(false, 5, _signatureAlg));
            }
            if (_hashAlg != null) {
                v.Add(new DerTaggedObject(false, 6, _hashAlg));
            }
            if (_requestorText != null) {
                v.Add(new DerTaggedObject(false, 7, _requestorText));
            }

            return new DerSequence(v);
        }
    }
}
