/*
 * Models a validation response as an ASN.1 structure that can be parsed from a DER sequence and
 * encoded back into one. Four required values come first, in fixed positions. Up to nine optional
 * values follow, each marked by an implicit context tag from 0 to 8. The parsing constructor reads
 * the same layout that ToAsn1Object writes, so a parsed object can be re-encoded. Optional values
 * can also be set through properties after construction, and reply entries can be appended to the
 * exposed list.
 */
using System.Collections.Generic;

using Org.BouncyCastle.Asn1;
using Org.BouncyCastle.Asn1.X509;

namespace Evsator.PivCheck.Blacklists.Plugins.scvp
{
    internal class CVResponse : Asn1Encodable
    {
        public const string CVResponseOid = "1.2.840.113549.1.9.16.1.11";
        /// <summary>
        /// The parsing constructor fills this from tag 4, and callers can add to it through
        /// ReplyObjects, because only the reference is read-only and not the contents. An empty
        /// list means tag 4 is left out when encoding.
        /// </summary>
        private readonly List<CertReply> _replyObjects = new List<CertReply>();
        /// <summary>
        /// The four required values are fixed once the object is constructed. The optional fields
        /// below them stay null unless they are parsed or set.
        /// </summary>
        private readonly DerInteger _cvResponseVersion;
        private readonly DerInteger _serverConfigurationID;
        private readonly DerGeneralizedTime _producedAt;
        private readonly ResponseStatus _responseStatus;
        private ValidationPolicy _respValidationPolicy;
        private RequestReference _requestRef;
        private GeneralNames _requestorRef;
        private GeneralNames _requestorName;
        private DerOctetString _respNonce;
        private DerOctetString _serverContextInfo;
        private X509Extensions _cvResponseExtensions;
        private DerUtf8String _requestorText;

        public DerInteger CVResponseVersion { get { return _cvResponseVersion; } }
        public DerInteger ServerConfigurationID { get { return _serverConfigurationID; } }
        public DerGeneralizedTime ProducedAt { get { return _producedAt; } }
        public ResponseStatus ResponseStatus { get { return _responseStatus; } }
        public ValidationPolicy RespValidationPolicy { get { return _respValidationPolicy; } set { _respValidationPolicy = value; } }
        public RequestReference RequestRef { get { return _requestRef; } set { _requestRef = value; } }
        public GeneralNames RequestorRef { get { return _requestorRef; } set { _requestorRef = value; } }
        public GeneralNames RequestorName { get { return _requestorName; } set { _requestorName = value; } }
        public List<CertReply> ReplyObjects { get { return _replyObjects; } }
        public DerOctetString RespNonce { get { return _respNonce; } set { _respNonce = value; } }
        public DerOctetString ServerContextInfo { get { return _serverContextInfo; } set { _serverContextInfo = value; } }
        public X509Extensions CVResponseExtensions { get { return _cvResponseExtensions; } set { _cvResponseExtensions = value; } }
        public DerUtf8String RequestorText { get { return _requestorText; } set { _requestorText = value; } }

        public CVResponse(DerInteger cvResponseVersion, DerInteger serverConfigurationID, DerGeneralizedTime producedAt, ResponseStatus responseStatus)
        {
            _cvResponseVersion = cvResponseVersion;
            _serverConfigurationID = serverConfigurationID;
            _producedAt = producedAt;
            _responseStatus = responseStatus;
        }

        /// <summary>
        /// Expects the first four elements in the order version, server configuration ID, produced
        /// time, status. The direct casts mean an element of any other type throws
        /// InvalidCastException rather than yielding a partly filled object.
        /// </summary>
        public CVResponse(Asn1Sequence sequence)
        {
            _cvResponseVersion = (DerInteger)sequence[0];
            _serverConfigurationID = (DerInteger)sequence[1];
            _producedAt = (DerGeneralizedTime)sequence[2];
            _responseStatus = new ResponseStatus((DerSequence)sequence[3]);
            // Every element after the fourth must be a tagged object, or the cast throws. Tags may
            // arrive in any order. A repeated tag overwrites the earlier value, except tag 4,
            // whose replies accumulate.
            for (var i = 4; i < sequence.Count; i++)
            {
                var taggedObject = (DerTaggedObject)sequence[i];
                // Tag numbers outside 0 to 8 match no case and are skipped without error.
                switch (taggedObject.TagNo)
                {
                    case 0:
                        _respValidationPolicy = new ValidationPolicy(Asn1Sequence.GetInstance(taggedObject, false));
                        break;
                    case 1:
                        // The content under tag 1 is itself a tagged choice, so the inner tagged
                        // object is taken out and passed along whole, which lets RequestReference
                        // keep that choice's own tag number.
                        _requestRef = new RequestReference((DerTaggedObject)taggedObject.GetObject());
                        break;
                    case 2:
                        _requestorRef = GeneralNames.GetInstance(taggedObject, false);
                        break;
                    case 3:
                        _requestorName = GeneralNames.GetInstance(taggedObject, false);
                        break;
                    case 4:
                        var replyObject = Asn1Sequence.GetInstance(taggedObject, false);
                        // Each element of the tag-4 sequence must itself be a sequence, or the
                        // foreach cast throws.
                        foreach (Asn1Sequence r in replyObject)
                        {
                            _replyObjects.Add(new CertReply(r));
                        }
                        break;
                    case 5:
                        _respNonce = (DerOctetString)Asn1OctetString.GetInstance(taggedObject, false);
                        break;
                    case 6:
                        _serverContextInfo = (DerOctetString)Asn1OctetString.GetInstance(taggedObject, false);
                        break;
                    case 7:
                        _cvResponseExtensions = X509Extensions.GetInstance(taggedObject, false);
                        break;
                    case 8:
                        _requestorText = DerUtf8String.GetInstance(taggedObject, false);
                        break;
                }
            }
        }

        /// <summary>
        /// Writes the four required values in their fixed positions, then each optional value that
        /// is set, in ascending tag order from 0 to 8. All optional values are implicitly tagged,
        /// matching how the parsing constructor reads them.
        /// </summary>
        public override Asn1Object ToAsn1Object()
        {
            var asn1Encodables = new Asn1EncodableVector
                {
                    _cvResponseVersion,
                    _serverConfigurationID,
                    _producedAt,
                    _responseStatus
                };
            if (_respValidationPolicy != null)
            {
                asn1Encodables.Add(new DerTaggedObject(false, 0, _respValidationPolicy));
            }
            if (_requestRef != null)
            {
                asn1Encodables.Add(new DerTaggedObject(false, 1, _requestRef));
            }
            if (_requestorRef != null)
            {
                asn1Encodables.Add(new DerTaggedObject(false, 2, _requestorRef));
            }
            if (_requestorName != null)
            {
                asn1Encodables.Add(new DerTaggedObject(false, 3, _requestorName));
            }
            // The list always exists, so the test is on its count rather than on null. With two
            // replies, for example, the output holds tag 4 around a two-element sequence.
            if (_replyObjects.Count > 0)
            {
                asn1Encodables.Add(new DerTaggedObject(false, 4, new DerSequence(_replyObjects.ToArray())));
            }
            if (_respNonce != null)
            {
                asn1Encodables.Add(new DerTaggedObject(false, 5, _respNonce));
            }
            if (_serverContextInfo != null)
            {
                asn1Encodables.Add(new DerTaggedObject(false, 6, _serverContextInfo));
            }
            if (_cvResponseExtensions != null)
            {
                asn1Encodables.Add(new DerTaggedObject(false, 7, _cvResponseExtensions));
            }
            if (_requestorText != null)
            {
                asn1Encodables.Add(new DerTaggedObject(false, 8, _requestorText));
            }

            return new DerSequence(asn1Encodables);
        }
    }
}
