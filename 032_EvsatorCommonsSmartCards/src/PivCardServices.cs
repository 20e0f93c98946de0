namespace Evsator.Commons.SmartCards
{
    using System;
    using System.IO;
    using log4net;

    using ReturnCode = Evsator.Commons.SmartCards.CoreCardServices.ReturnCode;

    /// <summary>
    /// Converse with NIST SP800-73 cards.
    /// </summary>
    /// <remarks>
    /// Can also implement ISO/IEC 7816.
    /// </remarks>
    /// <seealso cref="GscisFsCardServices"/>
    /// <seealso cref="DesFireCardServices"/>
    public class PivCardServices : GscisVmCardServices
    {
        /// <summary>
        /// Initializes a new instance of the PivCardServices class. 
        /// </summary>
        /// <param name="card">
        /// An <see cref="ICard"/> that provides an interface to the physical
        /// smart card.
        /// </param>
        public PivCardServices(ICard card)
            : base(card)
        {
        }

        /// <summary>
        /// Verify user PIN to card.
        /// </summary>
        /// <param name="pin">An 8-byte padded PIN.</param>
        /// <returns>An APDU response indicating the results of the command's execution.</returns>
        public ApduResponse VerifyUserPIN(byte[] pin)
        {
            // The PIN must already be padded to 8 bytes by the caller; no padding happens here.
            if (pin.Length != 8)
            {
                throw new ArgumentException("PIN must be 8 bytes.");
            }

            ApduCommand apdu = new ApduCommand();
            // CLA is fixed at 0x00 for PIV commands and ignores the CLA property inherited from
            // GSC-IS services.
            apdu.CLA = 0x00;
            apdu.INS = 0x20;
            apdu.P1 = 0x00;
            // P2 0x80 is the PIV application PIN reference.
            apdu.P2 = 0x80;
            apdu.Lc = (byte)pin.Length;
            apdu.DataField = pin;
            apdu.Le = 0;
            apdu.IncludeLe = false;

            TransmitResult response = this.Card.Transmit(new TransmitParameters(apdu, 2));

            logger.DebugFormat("Return code: {0}", response.Response.ReturnCode);

            return response.Response;
        }

        /// <summary>
        /// Retrieve the data of a private card PIV data object.
        /// </summary>
        /// <param name="tag">
        /// The one- or three-byte tag of the PIV data object to get.
        /// </param>
        /// <returns>
        /// The retrieved data.
        /// </returns>
        public TransmitResult GetData(byte[] tag)
        {
            // The data field is a tag list: 0x5C, the tag length, then the tag. Example: tag 5F C1
            // 02 gives 5C 03 5F C1 02.
            byte[] data = new byte[2 + tag.Length];
            data[0] = 0x5C;
            data[1] = (byte)tag.Length;
            Array.Copy(tag, 0, data, 2, tag.Length);

            ApduCommand apdu = new ApduCommand();
            apdu.CLA = 0x00;
            apdu.INS = 0xCB;
            // P1 0x3F, P2 0xFF address the current application's data objects.
            apdu.P1 = 0x3F;
            apdu.P2 = 0xFF;
            apdu.Lc = (byte)data.Length;
            apdu.DataField = data;
            apdu.Le = 0;

            TransmitResult response = this.TransmitDetermineBufferSize(apdu);

            logger.DebugFormat("Return code: {0}", response.Response.ReturnCode);

            return response;
        }

        /// <summary>
        /// Construct and send a general authenticate command for internal authenticate.
        /// </summary>
        /// <param name="algorithm">Algorithm selection.</param>
        /// <param name="keyReference">Key reference.</param>
        /// <param name="data">Data to send.</param>
        /// <returns>The result of the transmission.</returns>
        public TransmitResult InternalAuthenticate(Algorithms algorithm, byte keyReference, byte[] data)
        {
            // The challenge is built as BER-TLV: an empty 0x82 response request, then 0x81 holding
            // the data, then the whole thing wrapped in 0x7C.
            MemoryStream challenge = new MemoryStream();
            challenge.WriteByte(0x82);
            challenge.WriteByte(0x00);
            challenge.WriteByte(0x81);
            // Lengths below 0x80 use one byte; 0x80 to 0xFF use 0x81 plus one byte; larger use
            // 0x82 plus two bytes. Example: 200 bytes encode as 81 C8.
            if (data.Length >= 0x80)
            {
                if (data.Length <= 0xFF)
                {
                    challenge.WriteByte(0x81);
                    challenge.WriteByte((byte)data.Length);
                }
                else
                {
                    challenge.WriteByte(0x82);
                    challenge.WriteByte((byte)(data.Length >> 8));
                    challenge.WriteByte((byte)(data.Length & 0xFF));
                }
            }
            else
            {
                challenge.WriteByte((byte)data.Length);
            }

            challenge.Write(data, 0, data.Length);

            MemoryStream authenticatePrimitive = new MemoryStream();
            authenticatePrimitive.WriteByte(0x7c);
            if (challenge.Length >= 0x80)
            {
                if (challenge.Length <= 0xFF)
                {
                    authenticatePrimitive.WriteByte(0x81);
                    authenticatePrimitive.WriteByte((byte)challenge.Length);
                }
                else
                {
                    authenticatePrimitive.WriteByte(0x82);
                    authenticatePrimitive.WriteByte((byte)(challenge.Length >> 8));
                    authenticatePrimitive.WriteByte((byte)(challenge.Length & 0xFF));
                }
            }
            else
            {
                authenticatePrimitive.WriteByte((byte)challenge.Length);
            }

            challenge.WriteTo(authenticatePrimitive);

            ApduCommand apdu = new ApduCommand();
            // A template over 240 bytes is split into two commands; CLA 0x10 marks the first as
            // chained so the card waits for the rest.
            apdu.CLA = (byte)(authenticatePrimitive.Length > 240 ? 0x10 : 0x00);
            apdu.INS = 0x87;
            apdu.P1 = (byte)algorithm;
            apdu.P2 = keyReference;
            // At most 240 bytes go in the first command. Example: a 300-byte template sends 240
            // bytes, then 60.
            apdu.Lc = (byte)(authenticatePrimitive.Length > 240 ? 240 : authenticatePrimitive.Length);
            var buf = authenticatePrimitive.ToArray();
            var datastream = new MemoryStream();
            datastream.Write(buf, 0, authenticatePrimitive.Length > 240 ? 240 : (int)authenticatePrimitive.Length);
            apdu.DataField = datastream.ToArray();
            apdu.Le = 0;

            TransmitResult response = this.TransmitDetermineBufferSize(apdu);

            logger.DebugFormat("Return code: {0}", response.Response.ReturnCode);

            // The second command carries the remaining bytes; only its response is returned, and
            // the first response is discarded.
            if (authenticatePrimitive.Length > 240)
            {
                var datastream2 = new MemoryStream();
                datastream2.Write(buf, 240, (int)authenticatePrimitive.Length - 240);
                // The continuation uses the inherited CLA in place of 0x10, which ends the chain.
                apdu.CLA = this.cla;
                apdu.Lc = (byte)(datastream2.Length);
                apdu.DataField = datastream2.ToArray();

                response = this.TransmitDetermineBufferSize(apdu);

                logger.DebugFormat("Return code: {0}", response.Response.ReturnCode);
            }

            return response;
        }

        /// <summary>
        /// Change the value of a PIN.
        /// </summary>
        /// <param name="keyReference">Key reference.</param>
        /// <param name="oldValue">The old value.</param>
        /// <param name="newValue">The new value.</param>
        /// <returns>The result of the transmission.</returns>
        public TransmitResult ChangeReferenceData(byte keyReference, byte[] oldValue, byte[] newValue)
        {
            if (oldValue.Length != 8 || newValue.Length != 8)
            {
                throw new ArgumentException("Old and new values must be 8 bytes.");
            }

            // The card expects the old and new values concatenated, old first, 16 bytes in all.
            byte[] data = new byte[16];
            Array.Copy(oldValue, data, 8);
            Array.Copy(newValue, 0, data, 8, 8);

            ApduCommand apdu = new ApduCommand();
            apdu.CLA = 0x00;
            apdu.INS = 0x24;
            apdu.P1 = 0x00;
            apdu.P2 = keyReference;
            apdu.Lc = 16;
            apdu.DataField = data;
            apdu.Le = 0;
            apdu.IncludeLe = false;

            TransmitResult response = TransmitDetermineBufferSize(apdu);

            logger.DebugFormat("Return code: {0}", response.Response.ReturnCode);

            return response;
        }

        private static readonly ILog logger = LogManager.GetLogger(typeof(PivCardServices));
    }
}
