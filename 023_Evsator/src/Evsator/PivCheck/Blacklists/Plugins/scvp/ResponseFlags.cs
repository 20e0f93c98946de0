/*
 * Holds four boolean response options, each a settable property with a default. ToAsn1Object
 * encodes them as a DER sequence of four implicitly tagged booleans.
 */
using Org.BouncyCastle.Asn1;

namespace Evsator.PivCheck.Blacklists.Plugins.scvp
{
    internal class ResponseFlags : Asn1Encodable
    {
        /// <summary>
        /// Only FullRequestInResponse starts false. The other three start true.
        /// </summary>
        private DerBoolean _fullRequestInResponse = DerBoolean.False;
        private DerBoolean _responseValidationPolByRef = DerBoolean.True;
        private DerBoolean _protectResponse = DerBoolean.True;
        private DerBoolean _cachedResponse = DerBoolean.True;

        public DerBoolean FullRequestInResponse { get { return _fullRequestInResponse; } set { _fullRequestInResponse = value; } }
        public DerBoolean ResponseValidationPolByRef { get { return _responseValidationPolByRef; } set { _responseValidationPolByRef = value; } }
        public DerBoolean ProtectResponse { get { return _protectResponse; } set { _protectResponse = value; } }
        public DerBoolean CachedResponse { get { return _cachedResponse; } set { _cachedResponse = value; } }

        public override Asn1Object ToAsn1Object()
        {
            // All four flags are written every time, even when they equal their defaults, so the
            // sequence always holds exactly four elements, tagged 0 to 3 in order.
            return new DerSequence(
                new DerTaggedObject(false, 0, _fullRequestInResponse),
                new DerTaggedObject(false, 1, _responseValidationPolByRef),
                new DerTaggedObject(false, 2, _protectResponse),
                new DerTaggedObject(false, 3, _cachedResponse)
            );
        }
    }
}
