namespace Evsator.Commons.SmartCards
{
    using System;
    using System.Collections.Generic;

    /// <summary>
    /// A data model for HID iCLASS cards: the one container is the card's access-control data
    /// block, read through the reader's iCLASS pass-through.
    /// </summary>
    internal class iCLASSDataModel : BaseDataModel
    {
        public iCLASSDataModel(iCLASSCardServices cardServices, CardLayout cardLayout) : base(cardServices, cardLayout)
        {
        }

        public override int Unlock(string key)
        {
            throw new NotSupportedException();
        }

        protected override void SelectContainer(Container container)
        {
            // READ BINARY of block 7, 8 bytes, which iCLASSConverter turns into the card number.
            ApduResponse response = ((iCLASSCardServices)CardServices).CliccTransmit(
                new byte[] { 0x80, 0xb0, 0x00, 0x07, 0x08 }, 10);
            if (!response.IsSuccess)
            {
                throw new Exception("Could not read iCLASS data: " + response.ReturnCode);
            }

            this.SetTlvs(new List<Tlv>(new[] { new Tlv(0, response.ResponseMessage) }));
        }
    }
}
