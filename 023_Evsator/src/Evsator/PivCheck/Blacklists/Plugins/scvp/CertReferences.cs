/*
 * Groups references into an implicitly tagged SEQUENCE. Tag 0 holds PkcReference items and tag 1
 * holds ACReference items, so one instance never mixes the two kinds.
 */
using System.Collections.Generic;
using Org.BouncyCastle.Asn1;

namespace Evsator.PivCheck.Blacklists.Plugins.scvp
{
    class CertReferences : Asn1Encodable {
        private readonly int _tag;
        private readonly Asn1EncodableVector _vector;

        public CertReferences(List<PkcReference> pkcReferences) {
            _tag = 0;
            // The list is copied to an array here, so later changes to the caller's list do not
            // reach the encoding; a null list throws.
            _vector = new Asn1EncodableVector(pkcReferences.ToArray());
        }

        public CertReferences(PkcReference pkcReference) {
            _tag = 0;
            _vector = new Asn1EncodableVector(new[] { pkcReference });
        }

        public CertReferences(List<ACReference> acReferences) {
            _tag = 1;
            _vector = new Asn1EncodableVector(acReferences.ToArray());
        }

        public CertReferences(ACReference acReference) {
            _tag = 1;
            _vector = new Asn1EncodableVector(new[] {acReference});
        }

        public override Asn1Object ToAsn1Object() {
            return new DerTaggedObject(false, _tag, new DerSequence(_vector));
        }
    }
}
