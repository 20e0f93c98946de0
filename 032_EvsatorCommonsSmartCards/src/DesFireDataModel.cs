namespace Evsator.Commons.SmartCards
{
    using System;
    using System.Collections.Generic;
    using System.IO;
    using log4net;

    /// <summary>
    /// A data model for DESFire cards whose application DataModelFactory has selected: each
    /// container is a data file numbered by its one-byte ID.
    /// </summary>
    public class DesFireDataModel : BaseDataModel
    {
        private static readonly ILog logger = LogManager.GetLogger(typeof(DesFireDataModel));

        public DesFireDataModel(DesFireCardServices cardServices, CardLayout cardLayout) : base(cardServices, cardLayout)
        {
        }

        public override int Unlock(string key)
        {
            throw new NotSupportedException();
        }

        protected override void SelectContainer(Container container)
        {
            DesFireCardServices cardServices = (DesFireCardServices)CardServices;

            // A length of zero reads the whole file; further frames follow while the card
            // answers ADDITIONAL_FRAME.
            ApduResponse response = cardServices.ReadData(container.ID[0], 0, 0);
            MemoryStream stream = new MemoryStream();
            stream.Write(response.ResponseMessage, 0, response.ResponseMessage.Length);
            while (response.DESFireRetcode == DesFireRetcodes.ADDITIONAL_FRAME)
            {
                response = cardServices.AdditionalFrame();
                stream.Write(response.ResponseMessage, 0, response.ResponseMessage.Length);
            }

            if (response.DESFireRetcode != DesFireRetcodes.OPERATION_OK)
            {
                logger.DebugFormat("Could not read file {0}: {1}.", container.ID[0], response.DESFireRetcode);
                SetTlvs(new List<Tlv>());
                return;
            }

            // A container whose single element has tag 0 takes the whole file as its value
            // (the AMAG layout); the others hold TLV data.
            byte[] data = stream.ToArray();
            if (container.Elements.Count == 1 && container.Elements[0].ID == 0)
            {
                SetTlvs(new List<Tlv> { new Tlv(0, data) });
            }
            else
            {
                SetTlvs(TlvParser.Parse(data));
            }
        }
    }
}
