/*
 * Models one certificate's reply inside a validation response and converts it both ways. The
 * Asn1Sequence constructor decodes a received reply, ToAsn1Object re-encodes it, and the other two
 * constructors build one directly. Decoding walks the fixed leading fields with a running index,
 * then dispatches the trailing, implicitly tagged optional fields by tag number.
 * TranslatedReplyStatus and TranslatedValidationErrors turn the raw status and error identifiers
 * into enum values and readable labels.
 */
using System.Collections.Generic;
using Org.BouncyCastle.Asn1;
using Org.BouncyCastle.Asn1.X509;

namespace Evsator.PivCheck.Blacklists.Plugins.scvp
{
    /// <summary>
    /// CertReply reply in response to a CVRequest
    /// </summary>
    class CertReply : Asn1Encodable {
        /// <summary>
        /// These integer values are what TranslatedReplyStatus casts the enumerated reply status
        /// into, so they must stay numbered as the wire values are.
        /// </summary>
        public enum ReplyStatuses {
            success = 0,
            malformedPKC = 1,
            malformedAC = 2,
            unavailableValidationTime = 3,
            referenceCertHashFail = 4,
            certPathConstructFail = 5,
            certPathNotValid = 6,
            certPathNotValidNow = 7,
            wantBackUnsatisfied = 8
        }

        /// <summary>
        /// Identifiers under the name validation algorithm. The error identifiers are matched in
        /// TranslatedValidationErrors; the algorithm identifier itself has no case there and would
        /// translate as Unknown.
        /// </summary>
        public const string NameValidationAlgorithmOid = "1.3.6.1.5.5.7.19.2";
        public const string NameValidationAlgorithmErrorNameMismatchOid = "1.3.6.1.5.5.7.19.2.1";
        public const string NameValidationAlgorithmErrorNoNameOid = "1.3.6.1.5.5.7.19.2.2";
        public const string NameValidationAlgorithmErrorUnknownAlgOid = "1.3.6.1.5.5.7.19.2.3";
        public const string NameValidationAlgorithmErrorBadNameOid = "1.3.6.1.5.5.7.19.2.4";
        public const string NameValidationAlgorithmErrorBadNameTypeOid = "1.3.6.1.5.5.7.19.2.5";
        public const string NameValidationAlgorithmErrorMixedNamesOid = "1.3.6.1.5.5.7.19.2.6";

        /// <summary>
        /// Error identifiers for the basic validation algorithm, each mapped to a label in
        /// TranslatedValidationErrors; any identifier not listed here translates as Unknown.
        /// </summary>
        public const string BasicValidationAlgorithmOid = "1.3.6.1.5.5.7.19.3";
        public const string BasicValidationAlgorithmErrorExpiredOid = "1.3.6.1.5.5.7.19.3.1";
        public const string BasicValidationAlgorithmErrorNotYetValidOid = "1.3.6.1.5.5.7.19.3.2";
        public const string BasicValidationAlgorithmErrorWrongTrustAnchorOid = "1.3.6.1.5.5.7.19.3.3";
        public const string BasicValidationAlgorithmErrorNoValidCertPathOid = "1.3.6.1.5.5.7.19.3.4";
        public const string BasicValidationAlgorithmErrorRevokedOid = "1.3.6.1.5.5.7.19.3.5";
        public const string BasicValidationAlgorithmErrorInvalidKeyPurposeOid = "1.3.6.1.5.5.7.19.3.9";
        public const string BasicValidationAlgorithmErrorInvalidKeyUsageOid = "1.3.6.1.5.5.7.19.3.10";
        public const string BasicValidationAlgorithmErrorInvalidCertPolicyOid = "1.3.6.1.5.5.7.19.3.11";

        private readonly CertReference _cert;
        /// <summary>
        /// Starts as 0 (success), so a reply built by the four-argument constructor, or decoded
        /// without a status element, reports success.
        /// </summary>
        private readonly DerEnumerated _replyStatus = new DerEnumerated(0);
        private readonly DerGeneralizedTime _replyValTime;
        /// <summary>
        /// These lists are created once and never replaced. The public getters expose the same
        /// instances, so additions made through them show up in the next encoding.
        /// </summary>
        private readonly List<ReplyCheck> _replyChecks = new List<ReplyCheck>();
        private readonly List<ReplyWantBack> _replyWantBacks = new List<ReplyWantBack>();
        private readonly List<DerObjectIdentifier> _validationErrors = new List<DerObjectIdentifier>();
        private DerGeneralizedTime _nextUpdate;
        private X509Extensions _certReplyExtensions;

        public CertReference Cert {
            get { return _cert; }
        }
        public DerEnumerated ReplyStatus {
            get { return _replyStatus; }
        }
        public DerGeneralizedTime ReplyValTime {
            get { return _replyValTime; }
        }
        public List<ReplyCheck> ReplyChecks {
            get { return _replyChecks; }
        }
        public List<ReplyWantBack> ReplyWantBacks {
            get { return _replyWantBacks; }
        }
        public List<DerObjectIdentifier> ValidationErrors {
            get { return _validationErrors; }
        }
        public DerGeneralizedTime NextUpdate {
            get { return _nextUpdate; }
            set { _nextUpdate = value; }
        }
        public X509Extensions CertReplyExtensions {
            get { return _certReplyExtensions; }
            set { _certReplyExtensions = value; }
        }

        /// <summary>
        /// Casts the stored integer straight to ReplyStatuses, so a value outside the defined
        /// members yields an unnamed enum value rather than an error. It throws only when the
        /// status is null, which can happen only if null was passed to the five-argument
        /// constructor.
        /// </summary>
        public ReplyStatuses TranslatedReplyStatus {
            get {
                if (_replyStatus != null) {
                    int status = _replyStatus.Value.IntValue;
                    return ((ReplyStatuses)status);
                }
                throw new System.Exception("Unknown reply status");
            }
        }

        /// <summary>
        /// Builds a fresh list on each call, with one label per stored error in the same order. An
        /// identifier with no matching constant adds Unknown, and an empty error list gives an
        /// empty result.
        /// </summary>
        public List<string> TranslatedValidationErrors {
            get {
                var list = new List<string>();
                foreach (DerObjectIdentifier error in _validationErrors) {
                    switch (error.Id) {
                        case CertReply.NameValidationAlgorithmErrorNameMismatchOid:
                            list.Add("Name Mismatch");
                            break;
                        case CertReply.NameValidationAlgorithmErrorNoNameOid:
                            list.Add("No Name");
                            break;
                        case CertReply.NameValidationAlgorithmErrorUnknownAlgOid:
                            list.Add("Unknown Algorithm");
                            break;
                        case CertReply.NameValidationAlgorithmErrorBadNameOid:
                            list.Add("Bad Name");
                            break;
                        case CertReply.NameValidationAlgorithmErrorBadNameTypeOid:
                            list.Add("Bad Name Type");
                            break;
                        case CertReply.NameValidationAlgorithmErrorMixedNamesOid:
                            list.Add("Mixed Names");
                            break;
                        case CertReply.BasicValidationAlgorithmErrorExpiredOid:
                            list.Add("Expired");
                            break;
                        case CertReply.BasicValidationAlgorithmErrorNotYetValidOid:
                            list.Add("Not Yet Valid");
                            break;
                        case CertReply.BasicValidationAlgorithmErrorWrongTrustAnchorOid:
                            list.Add("Wrong Trust Anchor");
                            break;
                        case CertReply.BasicValidationAlgorithmErrorNoValidCertPathOid:
                            list.Add("No Valid Cert Path");
                            break;
                        case CertReply.BasicValidationAlgorithmErrorRevokedOid:
                            list.Add("Revoked");
                            break;
                        case CertReply.BasicValidationAlgorithmErrorInvalidKeyPurposeOid:
                            list.Add("Invalid Key Purpose");
                            break;
                        case CertReply.BasicValidationAlgorithmErrorInvalidKeyUsageOid:
                            list.Add("Invalid Key Usage");
                            break;
                        case CertReply.BasicValidationAlgorithmErrorInvalidCertPolicyOid:
                            list.Add("Invalid Cert Policy");
                            break;
                        default:
                            list.Add("Unknown");
                            break;
                    }
                }
                return list;
            }
        }

        /// <summary>
        /// Leaves the status at its default of success. The check and want-back sequences are
        /// copied into the owned lists, and a null sequence throws.
        /// </summary>
        public CertReply(CertReference cert, DerGeneralizedTime replyValTime, IEnumerable<ReplyCheck> replyChecks, IEnumerable<ReplyWantBack> replyWantBacks) {
            _cert = cert;
            _replyValTime = replyValTime;

            _replyChecks.AddRange(replyChecks);
            _replyWantBacks.AddRange(replyWantBacks);
        }

        public CertReply(CertReference cert, DerEnumerated replyStatus, DerGeneralizedTime replyValTime, IEnumerable<ReplyCheck> replyChecks, IEnumerable<ReplyWantBack> replyWantBacks) {
            _cert = cert;
            _replyStatus = replyStatus;
            _replyValTime = replyValTime;

            _replyChecks.AddRange(replyChecks);
            _replyWantBacks.AddRange(replyWantBacks);
        }

        /// <summary>
        /// Expects the fields in this order: cert reference, optional enumerated status, validation
        /// time, a checks sequence, a want-backs sequence, then optional tagged fields. A wrong
        /// type at any fixed position fails with an InvalidCastException. Example: for a
        /// six-element sequence with a status and a [0] error list, the index reaches 5 before the
        /// tagged loop.
        /// </summary>
        public CertReply(Asn1Sequence sequence) {
            int ii = 0;

            // The cert reference keeps its tag (pkc [0]/[1], ac [2]/[3]), so it encodes as it was read.
            _cert = new CertReference((DerTaggedObject)sequence[ii++]);
            // The status is consumed only when the element here is enumerated. Otherwise the index
            // does not advance and the default success status remains.
            if (sequence[ii] is DerEnumerated) {
                _replyStatus = (DerEnumerated)sequence[ii++];
            }
            _replyValTime = (DerGeneralizedTime)sequence[ii++];

            var checkSeq = (DerSequence)sequence[ii++];
            foreach (DerSequence check in checkSeq) {
                _replyChecks.Add(new ReplyCheck(
                    (DerObjectIdentifier) check[0],
                    check.Count > 1 ? (DerInteger) check[1] : new DerInteger(0) // if checkStatus is not specified it is assumed satisfied
                    ));
            }

            var wbSeq = (DerSequence)sequence[ii++];
            // Each want-back entry is read as an identifier at index 0 and an octet string at
            // index 1, so both elements must be present.
            foreach (DerSequence wantBack in wbSeq) {
                _replyWantBacks.Add(new ReplyWantBack(
                    (DerObjectIdentifier)wantBack[0],
                    (DerOctetString)wantBack[1]
                    ));
            }

            // Remaining elements are read by tag, not position, so any of them may be absent. Tags
            // other than 0 to 2 are skipped. A repeated tag 1 or 2 keeps the last value, while a
            // repeated tag 0 appends.
            for (int ij = ii; ij < sequence.Count; ij++) {
                var taggedSeq = (DerTaggedObject)sequence[ij];
                switch (taggedSeq.TagNo) {
                    case 0:
                        // Passing false reads the implicitly tagged content as a sequence of error
                        // identifiers.
                        foreach (DerObjectIdentifier error in Asn1Sequence.GetInstance(taggedSeq, false)) {
                            _validationErrors.Add(error);
                        }
                        break;
                    case 1:
                        _nextUpdate = DerGeneralizedTime.GetInstance(taggedSeq, false);
                        break;
                    case 2:
                        _certReplyExtensions = X509Extensions.GetInstance(taggedSeq, false);
                        break;
                }
            }
        }


        /// <summary>
        /// Writes the five leading fields unconditionally, status included, so a decoded reply that
        /// lacked a status gains an explicit success value when re-encoded. Optional fields follow
        /// in tag order 0, 1, 2 and are omitted when empty or null.
        /// </summary>
        public override Asn1Object ToAsn1Object() {
            var v = new Asn1EncodableVector(_cert, _replyStatus, _replyValTime, new DerSequence(_replyChecks.ToArray()), new DerSequence(_replyWantBacks.ToArray()));
            if (this._validationErrors.Count != 0) {
                v.Add(new DerTaggedObject(false, 0, new DerSequence(_validationErrors.ToArray())));
            }
            if (_nextUpdate != null) {
                v.Add(new DerTaggedObject(false, 1, _nextUpdate));
            }
            if (_certReplyExtensions != null) {
                v.Add(new DerTaggedObject(false, 2, _certReplyExtensions));
            }

            return new DerSequence(v);
        }
    }

}
