/*
 * Wraps a single object identifier and encodes it as a one-element DER sequence.
 */
using Org.BouncyCastle.Asn1;

namespace Evsator.PivCheck.Blacklists.Plugins.scvp
{
    internal class OtherRevInfo : Asn1Encodable
    {
        private readonly DerObjectIdentifier _riType;

        public OtherRevInfo(DerObjectIdentifier riType)
        {
            _riType = riType;
        }

        public override Asn1Object ToAsn1Object()
        {
            return new DerSequence(_riType);
        }
    }
}
