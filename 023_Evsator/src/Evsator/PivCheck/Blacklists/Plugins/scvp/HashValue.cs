/*
 * Pairs an algorithm identifier with a hash octet string and encodes them, algorithm first, as a
 * DER sequence. When only the value is given, the field's default algorithm is used.
 */
using Org.BouncyCastle.Asn1;
using Org.BouncyCastle.Asn1.X509;

namespace Evsator.PivCheck.Blacklists.Plugins.scvp
{
    internal class HashValue : Asn1Encodable
    {
        private readonly AlgorithmIdentifier _algorithm = new AlgorithmIdentifier(new DerObjectIdentifier("1.3.14.3.2.26")); // "id-sha1"
        private readonly DerOctetString _value;

        public HashValue(DerOctetString value)
        {
            _value = value;
        }

        public HashValue(AlgorithmIdentifier algorithm, DerOctetString value)
        {
            // This replaces the field initializer's default, so the supplied identifier is the one
            // that gets encoded.
            _algorithm = algorithm;
            _value = value;
        }

        public override Asn1Object ToAsn1Object()
        {
            return new DerSequence(_algorithm, _value);
        }
    }
}
