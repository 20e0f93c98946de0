/*
 * Encodes an attribute-certificate reference as a context-tagged choice. Tag 2 wraps a full
 * attribute certificate and tag 3 wraps a ScvpCertID; both are implicitly tagged when encoded.
 */
using Org.BouncyCastle.Asn1;
using Org.BouncyCastle.Asn1.X509;

namespace Evsator.PivCheck.Blacklists.Plugins.scvp
{
    class ACReference : Asn1Encodable {
        private readonly int _tag;
        private readonly Asn1Encodable _data;

        public ACReference(AttributeCertificate attrCert) {
            _tag = 2;
            _data = attrCert;
        }

        public ACReference(ScvpCertID certID) {
            _tag = 3;
            _data = certID;
        }

        public override Asn1Object ToAsn1Object() {
            return new DerTaggedObject(false, _tag, _data);
        }
    }
}
