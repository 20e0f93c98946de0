/*
 * Exposes the card's UID as its only TLV, reading it from the card each time a container is
 * selected; unlocking is not supported.
 */
namespace Evsator.Commons.SmartCards
{
    using System;
    using System.Collections.Generic;

    public class ContactlessDataModel : BaseDataModel
    {
        public ContactlessDataModel(ICardServices cardServices, CardLayout cardLayout) : base(cardServices, cardLayout)
        {

        }

        public override int Unlock(string key)
        {
            throw new NotSupportedException();
        }

        protected override void SelectContainer(Container container)
        {
            ApduResponse response = ((PivCardServices)CardServices).GetUid();
            if (!response.IsSuccess)
            {
                throw new Exception("Could not get UID from card: " + response.ReturnCode);
            }

            // Tag 0 holds the UID, so GetValue returns it for any layout element whose ID is 0.
            this.SetTlvs(new List<Tlv>(new[] { new Tlv(0, response.ResponseMessage) }));
        }
    }
}
