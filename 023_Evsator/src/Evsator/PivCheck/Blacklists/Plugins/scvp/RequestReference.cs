/*
 * Holds either a HashValue under tag 0 or a full CVRequest under tag 1, and encodes it implicitly
 * tagged with that number.
 */
using Org.BouncyCastle.Asn1;

namespace Evsator.PivCheck.Blacklists.Plugins.scvp
{
    internal class RequestReference : Asn1Encodable
    {
        private readonly int _tag;
        private readonly Asn1Encodable _data;

        public RequestReference(HashValue requestHash)
        {
            _tag = 0;
            _data = requestHash;
        }

        public RequestReference(CVRequest fullRequest)
        {
            _tag = 1;
            _data = fullRequest;
        }

        public RequestReference(DerTaggedObject taggedObject)
        {
            // Used when parsing: the tag and content are kept as they are, so any tag number
            // passes through unchanged.
            _tag = taggedObject.TagNo;
            _data = taggedObject.GetObject();
        }

        public override Asn1Object ToAsn1Object()
        {
            return new DerTaggedObject(false, _tag, _data);
        }
    }
}
