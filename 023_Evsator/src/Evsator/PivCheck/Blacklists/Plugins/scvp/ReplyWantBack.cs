/*
 * Pairs a want-back object identifier with an octet-string value and encodes the pair, identifier
 * first, as a DER sequence. Both are set once in the constructor and exposed read-only.
 */
using Org.BouncyCastle.Asn1;

namespace Evsator.PivCheck.Blacklists.Plugins.scvp
{
    internal class ReplyWantBack : Asn1Encodable
    {
        private readonly DerObjectIdentifier _wb;
        private readonly DerOctetString _value;

        public DerObjectIdentifier WB { get { return _wb; } }
        public DerOctetString Value { get { return _value; } }

        public ReplyWantBack(DerObjectIdentifier wb, DerOctetString value)
        {
            _wb = wb;
            _value = value;
        }

        public override Asn1Object ToAsn1Object()
        {
            return new DerSequence(_wb, _value);
        }
    }
}
