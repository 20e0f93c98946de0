/*
 * Builds and reads ASN.1 structures used in certificate validation requests and responses, each as
 * a BouncyCastle Asn1Encodable whose ToAsn1Object yields its DER form. ValidationPolicy is the
 * composite: it wraps a ValidationPolicyRef, an optional ValidationAlg, three boolean policy flags
 * and five lists, reading them from implicitly tagged elements and writing them back in ascending
 * tag order. ValidationPolicyRef, ValidationAlg and ResponseStatus can both parse a sequence and
 * encode one, while ScvpCertID and RevocationInfo only encode. No state is shared between types;
 * each instance holds its own fields.
 */
using System.Collections.Generic;
using System.Linq;
using Org.BouncyCastle.Asn1;
using Org.BouncyCastle.Asn1.X509;
using Org.BouncyCastle.Asn1.Ocsp;

namespace Evsator.PivCheck.Blacklists.Plugins.scvp
{
    class ValidationPolicy : Asn1Encodable
    {
        /// <summary>
        /// The list fields are readonly references but mutable contents: callers fill them through
        /// the getters, and any list left empty is omitted when encoding.
        /// </summary>
        readonly List<DerObjectIdentifier> _userPolicySet = new List<DerObjectIdentifier>();
        readonly List<PkcReference> _trustAncors = new List<PkcReference>();
        readonly List<KeyUsage> _keyUsages = new List<KeyUsage>();
        readonly List<DerObjectIdentifier> _extendedKeyUsages = new List<DerObjectIdentifier>();
        readonly List<DerObjectIdentifier> _specificKeyUsages = new List<DerObjectIdentifier>();
        readonly private ValidationPolicyRef _policyRef;
        public ValidationPolicyRef PolicyRef { get { return _policyRef; } }
        private ValidationAlg _validationAlg;
        public ValidationAlg ValidationAlg { get { return _validationAlg; } set { _validationAlg = value; } }
        public List<DerObjectIdentifier> UserPolicySet { get { return _userPolicySet; } }
        private DerBoolean _inhibitPolicyMapping;
        public DerBoolean InhibitPolicyMapping { get { return _inhibitPolicyMapping; } set { _inhibitPolicyMapping = value; } }
        private DerBoolean _requireExplicitPolicy;
        public DerBoolean RequireExplicitPolicy { get { return _requireExplicitPolicy; } set { _requireExplicitPolicy = value; } }
        private DerBoolean _inhibitAnyPolicy;
        public DerBoolean InhibitAnyPolicy { get { return _inhibitAnyPolicy; } set { _inhibitAnyPolicy = value; } }
        public List<PkcReference> TrustAncors { get { return _trustAncors; } }
        public List<KeyUsage> KeyUsages { get { return _keyUsages; } }
        public List<DerObjectIdentifier> ExtendedKeyUsages { get { return _extendedKeyUsages; } }
        public List<DerObjectIdentifier> SpecificKeyUsages { get { return _specificKeyUsages; } }

        /// <summary>
        /// All optional parts start null or empty, so encoding right after this constructor yields
        /// a sequence holding only the policy reference.
        /// </summary>
        public ValidationPolicy(ValidationPolicyRef policyRef)
        {
            _policyRef = policyRef;
        }

        /// <summary>
        /// Element 0 must be the policy reference sequence; every later element must be a context
        /// tag, or the cast throws InvalidCastException.
        /// </summary>
        public ValidationPolicy(Asn1Sequence sequence)
        {
            _policyRef = new ValidationPolicyRef((Asn1Sequence)sequence[0]);
            for (int i = 1; i < sequence.Count; i++)
            {
                var item = (DerTaggedObject)sequence[i];
                // A repeated list tag appends to the same list, while a repeated flag or algorithm
                // tag overwrites, so the last one wins.
                switch (item.TagNo)
                {
                    case 0:
                        // The false argument reads the tag as implicit, taking the tagged content
                        // itself as the inner sequence rather than unwrapping a nested object.
                        this._validationAlg = new ValidationAlg(Asn1Sequence.GetInstance(item, false));
                        break;
                    case 1:
                        foreach (var x in Asn1Sequence.GetInstance(item, false))
                            _userPolicySet.Add((DerObjectIdentifier)x);
                        break;
                    case 2:
                        _inhibitPolicyMapping = DerBoolean.GetInstance(item, false);
                        break;
                    case 3:
                        _requireExplicitPolicy = DerBoolean.GetInstance(item, false);
                        break;
                    case 4:
                        _inhibitAnyPolicy = DerBoolean.GetInstance(item, false);
                        break;
                    case 5:
                        foreach (var i2 in Asn1Sequence.GetInstance(item, false))
                            _trustAncors.Add(new PkcReference((DerTaggedObject)i2));
                        break;
                    case 6:
                        foreach (var x in Asn1Sequence.GetInstance(item, false))
                            _keyUsages.Add(KeyUsage.GetInstance(x));
                        break;
                    case 7:
                        foreach (var x in Asn1Sequence.GetInstance(item, false))
                            _extendedKeyUsages.Add((DerObjectIdentifier)x);
                        break;
                    case 8:
                        foreach (var x in Asn1Sequence.GetInstance(item, false))
                            _specificKeyUsages.Add((DerObjectIdentifier)x);
                        break;
                    // Unknown tags are skipped and are not kept, so they disappear if this policy
                    // is encoded again.
                    default:
                        break;
                }
            }
        }

        /// <summary>
        /// Emits the reference first, then only the parts that are set, always in tag order 0 to 8.
        /// For example, a policy holding only a reference, InhibitAnyPolicy and two key usages
        /// encodes as SEQUENCE { ref, [4] bool, [6] SEQUENCE { ku1, ku2 } }, whatever order they
        /// were set in.
        /// </summary>
        public override Asn1Object ToAsn1Object()
        {
            var listee = new Asn1EncodableVector(_policyRef);
            if (_validationAlg != null)
                listee.Add(new DerTaggedObject(false, 0, _validationAlg));
            // Checking Count rather than null means an input that carried an empty list for a tag
            // loses that tag on re-encoding.
            if (_userPolicySet.Count > 0)
                listee.Add(new DerTaggedObject(false, 1, new DerSequence(_userPolicySet.ToArray())));
            if (_inhibitPolicyMapping != null)
                listee.Add(new DerTaggedObject(false, 2, _inhibitPolicyMapping));
            if (_requireExplicitPolicy != null)
                listee.Add(new DerTaggedObject(false, 3, _requireExplicitPolicy));
            if (_inhibitAnyPolicy != null)
                listee.Add(new DerTaggedObject(false, 4, _inhibitAnyPolicy));
            if (_trustAncors.Count > 0)
                listee.Add(new DerTaggedObject(false, 5, new DerSequence(_trustAncors.ToArray())));
            if (_keyUsages.Count > 0)
                listee.Add(new DerTaggedObject(false, 6, new DerSequence(_keyUsages.ToArray())));
            if (_extendedKeyUsages.Count > 0)
                listee.Add(new DerTaggedObject(false, 7, new DerSequence(_extendedKeyUsages.ToArray())));
            if (_specificKeyUsages.Count > 0)
                listee.Add(new DerTaggedObject(false, 8, new DerSequence(_specificKeyUsages.ToArray())));
            return new DerSequence(listee);
        }
    }

    class ValidationPolicyRef : Asn1Encodable
    {
        readonly private DerObjectIdentifier _valPolId;
        public DerObjectIdentifier ValPolId { get { return _valPolId; } }
        public ValidationPolicyRef(DerObjectIdentifier valPolId)
        {
            _valPolId = valPolId;
        }

        /// <summary>
        /// Only the first element is read; any further elements are ignored and dropped on
        /// encoding.
        /// </summary>
        public ValidationPolicyRef(Asn1Sequence sequence)
        {
            _valPolId = (DerObjectIdentifier)sequence[0];
        }

        public override Asn1Object ToAsn1Object()
        {
            return new DerSequence(_valPolId);
        }
    }

    class ValidationAlg : Asn1Encodable
    {
        /// <summary>
        /// Held without any parse-time check beyond the cast in the sequence constructor, which
        /// throws if element 0 is not an object identifier.
        /// </summary>
        readonly private DerObjectIdentifier _valAlgId;
        public ValidationAlg(DerObjectIdentifier valAlgId)
        {
            _valAlgId = valAlgId;
        }

        public ValidationAlg(Asn1Sequence sequence)
        {
            _valAlgId = (DerObjectIdentifier)sequence[0];
        }

        public override Asn1Object ToAsn1Object()
        {
            return new DerSequence(_valAlgId);
        }
    }

    class ScvpCertID : Asn1Encodable
    {
        readonly private DerOctetString _certHash;
        readonly private IssuerSerial _scvpIssuerSerial;
        readonly private AlgorithmIdentifier _hashAlgorithm;

        /// <summary>
        /// Uses a fixed default hash algorithm identifier with no parameters when the caller does
        /// not pass one.
        /// </summary>
        public ScvpCertID(DerOctetString certHash, IssuerSerial scvpIssuerSerial)
            : this(certHash, scvpIssuerSerial, new AlgorithmIdentifier(new DerObjectIdentifier("1.3.14.3.2.26")))
        {
        }

        public ScvpCertID(DerOctetString certHash, IssuerSerial scvpIssuerSerial, AlgorithmIdentifier hashAlgorithm)
        {
            _certHash = certHash;
            _scvpIssuerSerial = scvpIssuerSerial;
            _hashAlgorithm = hashAlgorithm;
        }

        /// <summary>
        /// Always three elements in this fixed order, including the algorithm even when it is the
        /// default.
        /// </summary>
        public override Asn1Object ToAsn1Object()
        {
            return new DerSequence(_certHash, _scvpIssuerSerial, _hashAlgorithm);
        }
    }

    /// <summary>
    /// Holds one revocation source and encodes it as an implicitly tagged choice, the tag telling
    /// which kind it is.
    /// </summary>
    class RevocationInfo : Asn1Encodable
    {
        readonly private int _tag;

        readonly private Asn1Encodable _data;

        public RevocationInfo(CertificateList crl, bool deltaCrl)
        {
            // A full CRL gets tag 0 and a delta CRL tag 1, so the same CertificateList type is
            // told apart only by this tag.
            _tag = deltaCrl ? 1 : 0;
            _data = crl;
        }

        public RevocationInfo(OcspResponse ocsp)
        {
            _tag = 2;
            _data = ocsp;
        }

        public RevocationInfo(OtherRevInfo other)
        {
            _tag = 3;
            _data = other;
        }

        public override Asn1Object ToAsn1Object()
        {
            // Implicit tagging replaces the inner object's own tag; for example an OCSP response
            // is written as [2] carrying its sequence contents.
            return new DerTaggedObject(false, _tag, _data);
        }
    }

    class ResponseStatus : Asn1Encodable
    {
        /// <summary>
        /// The initializer gives code 0 (Okay) for the parameterless constructor and for an empty
        /// parsed sequence; constructors that pass a code overwrite it.
        /// </summary>
        readonly private DerEnumerated _statusCode = new DerEnumerated(0);
        readonly private DerUtf8String _errorMessage;

        public enum StatusCodes
        {
            Okay = 0,
            SkipUnrecognizedItems = 1,
            TooBusy = 10,
            InvalidRequest = 11,
            InternalError = 12,
            BadStructure = 20,
            UnsupportedVersion = 21,
            AbortUnrecognizedItems = 22,
            UnrecognizedSigKey = 23,
            BadSignatureOrMAC = 24,
            UnableToDecode = 25,
            NotAuthorized = 26,
            UnsupportedChecks = 27,
            UnsupportedWantBacks = 28,
            UnsupportedSignatureOrMAC = 29,
            InvalidSignatureOrMAC = 30,
            ProtectedResponseUnsupported = 31,
            UnrecognizedResponderName = 32,
            RelayingLoop = 40,
            UnrecognizedValPol = 50,
            UnrecognizedValAlg = 51,
            FullRequestInResponseUnsupported = 52,
            FullPolResponseUnsupported = 53,
            InhibitPolicyMappingUnsupported = 54,
            RequireExplicitPolicyUnsupported = 55,
            InhibitAnyPolicyUnsupported = 56,
            ValidationTimeUnsupported = 57,
            UnrecognizedCritQueryExt = 63,
            UnrecognizedCritRequestExt = 64
        }

        /// <summary>
        /// An integer with no enum member, such as 99, casts without error to an unnamed
        /// StatusCodes value, so callers comparing against names should expect that.
        /// </summary>
        public StatusCodes StatusCode { get { return (StatusCodes)_statusCode.Value.IntValue; } }

        public DerUtf8String ErrorMessage { get { return _errorMessage; } }

        public ResponseStatus()
        {
        }

        public ResponseStatus(DerEnumerated statusCode)
        {
            _statusCode = statusCode;
        }

        public ResponseStatus(DerEnumerated statusCode, DerUtf8String errorMessage)
        {
            _statusCode = statusCode;
            _errorMessage = errorMessage;
        }

        /// <summary>
        /// An empty sequence keeps the default code 0 and no message, one element sets the code,
        /// and a second element sets the message; anything past two is ignored.
        /// </summary>
        public ResponseStatus(Asn1Sequence sequence)
        {
            if(sequence.Count > 0)
            {
                // Element 0 must be an ENUMERATED and element 1 a UTF8String, or the casts throw.
                _statusCode = (DerEnumerated)sequence[0];
                if(sequence.Count > 1)
                {
                    _errorMessage = (DerUtf8String)sequence[1];
                }
            }
        }

        /// <summary>
        /// The code is always written; the message follows only when one is held, so a parsed
        /// one-element status re-encodes as one element.
        /// </summary>
        public override Asn1Object ToAsn1Object()
        {
            var v = new Asn1EncodableVector(_statusCode);
            if(_errorMessage != null)
            {
                v.Add(_errorMessage);
            }
            return new DerSequence(v);
        }
    }
}
