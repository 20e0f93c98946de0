namespace Evsator.Commons.SmartCards
{
    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.Text;
    using log4net;

    /// <summary>
    /// A data model for GSC-IS virtual machine cards (and CAC): each container is an applet
    /// selected by RID and container ID, holding a tag buffer and a value buffer.
    /// </summary>
    public class GscisVmDataModel : BaseDataModel
    {
        private static readonly ILog logger = LogManager.GetLogger(typeof(GscisVmDataModel));

        /// <summary>
        /// The GSC-IS registered application provider ID; the CCC applet is this RID plus DB 00.
        /// </summary>
        public static readonly byte[] GscisRid = { 0xa0, 0x00, 0x00, 0x01, 0x16 };

        /// <summary>
        /// The CAC registered application provider ID, under which the CAC containers sit.
        /// </summary>
        private static readonly byte[] CacRid = { 0xa0, 0x00, 0x00, 0x00, 0x79 };

        public GscisVmDataModel(PivCardServices cardServices, CardLayout cardLayout) : base(cardServices, cardLayout)
        {
        }

        private PivCardServices GetCardServices()
        {
            return (PivCardServices)CardServices;
        }

        public override int Unlock(string key)
        {
            if (key.Length > 8)
            {
                throw new ArgumentException("PIN can only be 8 characters.");
            }

            // The PIN is padded to 8 bytes with 0xFF, as on PIV cards.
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
            // The CCC lives under the GSC-IS RID on every card; the other CAC containers under
            // the CAC RID.
            bool ccc = container.ID[0] == 0xdb && container.ID[1] == 0x00;
            byte[] rid = CardLayout.Type == "CAC" && !ccc ? CacRid : GscisRid;
            byte[] aid = new byte[rid.Length + container.ID.Length];
            rid.CopyTo(aid, 0);
            container.ID.CopyTo(aid, rid.Length);

            ApduResponse response = GetCardServices().SelectApplet(aid);
            if (!response.IsSuccess)
            {
                logger.DebugFormat("Could not select {0} container: {1}.", container.Name, response.ReturnCode);
                SetTlvs(new List<Tlv>());
                return;
            }

            byte[] tBuffer = ReadBuffer(true);
            byte[] vBuffer = ReadBuffer(false);
            SetTlvs(tBuffer == null || vBuffer == null ? new List<Tlv>() : TlvParser.Parse(tBuffer, vBuffer));
        }

        /// <summary>
        /// Reads a whole tag or value buffer: its first two bytes give its length (little-endian,
        /// header included), and the array handed to the parser has that length.
        /// </summary>
        private byte[] ReadBuffer(bool tbuffer)
        {
            TransmitResult result = GetCardServices().ReadBuffer(0, tbuffer, 2);
            if (!result.Response.IsSuccess || result.Response.ResponseMessage.Length < 2)
            {
                return null;
            }

            int length = BitConverter.ToUInt16(result.Response.ResponseMessage, 0);
            MemoryStream stream = new MemoryStream();
            stream.Write(result.Response.ResponseMessage, 0, 2);

            ushort offset = 2;
            while (offset < length)
            {
                byte chunk = (byte)Math.Min(0xf0, length - offset);
                result = GetCardServices().ReadBuffer(offset, tbuffer, chunk);
                byte[] data = result.Response.ResponseMessage;
                if (!result.Response.IsSuccess || data.Length == 0)
                {
                    break;
                }
                stream.Write(data, 0, data.Length);
                offset += (ushort)data.Length;
            }

            byte[] buffer = new byte[length];
            Array.Copy(stream.ToArray(), buffer, Math.Min(buffer.Length, (int)stream.Length));
            return buffer;
        }
    }
}
