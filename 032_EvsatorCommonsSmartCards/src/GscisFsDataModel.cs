namespace Evsator.Commons.SmartCards
{
    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.Text;
    using log4net;

    /// <summary>
    /// A data model for GSC-IS file system cards: each container is an elementary file under
    /// the master file, named by its two-byte ID and holding simple TLV data.
    /// </summary>
    public class GscisFsDataModel : BaseDataModel
    {
        private static readonly ILog logger = LogManager.GetLogger(typeof(GscisFsDataModel));

        public GscisFsDataModel(GscisFsCardServices cardServices, CardLayout cardLayout) : base(cardServices, cardLayout)
        {
        }

        private GscisFsCardServices GetCardServices()
        {
            return (GscisFsCardServices)CardServices;
        }

        public override int Unlock(string key)
        {
            if (key.Length > 8)
            {
                throw new ArgumentException("PIN can only be 8 characters.");
            }

            byte[] pin = new byte[8];
            for (int i = 0; i < pin.Length; i++)
            {
                pin[i] = 0xff;
            }
            Encoding.ASCII.GetBytes(key, 0, key.Length, pin, 0);

            ApduResponse response = GetCardServices().VerifyPIN(pin);
            return response.IsSuccess ? -1 : (int)response.RemainingTries;
        }

        protected override void SelectContainer(Container container)
        {
            ApduResponse response = GetCardServices().SelectElementaryFile(container.ID);
            if (!response.IsSuccess)
            {
                logger.DebugFormat("Could not select {0} file: {1}.", container.Name, response.ReturnCode);
                SetTlvs(new List<Tlv>());
                return;
            }

            // The file is read in chunks until the card returns a short chunk or an error
            // status (end of file).
            MemoryStream stream = new MemoryStream();
            const byte chunk = 0xf0;
            while (true)
            {
                TransmitResult result = GetCardServices().ReadBinary((uint)stream.Length, chunk);
                byte[] data = result.Response.ResponseMessage;
                if (!result.Response.IsSuccess)
                {
                    break;
                }
                stream.Write(data, 0, data.Length);
                if (data.Length < chunk)
                {
                    break;
                }
            }

            SetTlvs(TlvParser.Parse(stream.ToArray()));
        }
    }
}
