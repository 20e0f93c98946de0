/*
 * Holds either a whole certificate under tag 0 or a ScvpCertID under tag 1, and encodes it
 * implicitly tagged with that number.
 */
using Org.BouncyCastle.Asn1;
using Org.BouncyCastle.X509;

namespace Evsator.PivCheck.Blacklists.Plugins.scvp
{
    internal class PkcReference : Asn1Encodable
    {
        private readonly int _tag;
        private readonly Asn1Encodable _data;

        public PkcReference(X509Certificate cert)
        {
            _tag = 0;
            // The certificate is re-parsed from its encoded bytes into an ASN.1 object so that it
            // can be wrapped.
            _data = Asn1Object.FromByteArray(cert.GetEncoded());
        }

        public PkcReference(ScvpCertID certID)
        {
            _tag = 1;
            _data = certID;
        }

        public PkcReference(DerTaggedObject taggedObject)
        {
            // Tag and content are copied as they are, so any tag number passes through unchanged.
            _tag = taggedObject.TagNo;
            _data = taggedObject.GetObject();
        }

        public override Asn1Object ToAsn1Object()
        {
            return new DerTaggedObject(false, _tag, _data);
        }
    }
}
