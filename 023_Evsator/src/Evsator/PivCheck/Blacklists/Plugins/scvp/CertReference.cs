/*
 * Wraps one certificate reference and encodes it as exactly the wrapped object, adding no tag of
 * its own, so any needed tag must already be on the wrapped item.
 */
using Org.BouncyCastle.Asn1;

namespace Evsator.PivCheck.Blacklists.Plugins.scvp
{
    class CertReference : Asn1Encodable {
        private readonly Asn1Encodable _data;

        public CertReference(PkcReference pkc) {
            _data = pkc;
        }

        public CertReference(ACReference ac) {
            _data = ac;
        }

        public CertReference(Asn1Encodable data) {
            _data = data;
        }

        public override Asn1Object ToAsn1Object() {
            return _data.ToAsn1Object();
        }
    }
}
