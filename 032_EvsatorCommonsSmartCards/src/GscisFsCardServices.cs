namespace Evsator.Commons.SmartCards
{
    using System;
    using log4net;

    using ReturnCode = Evsator.Commons.SmartCards.CoreCardServices.ReturnCode;

    /// <summary>
    /// Converse with a smart card that implements the GSC-IS Section 13 Annex F standard
    /// with a file system.
    /// </summary>
    /// <remarks>
    /// Also implements ISO/IEC 7816.
    /// </remarks>
    /// <seealso cref="PivCardServices"/>
    /// <seealso cref="DesFireCardServices"/>
    public class GscisFsCardServices : GscisCoreCardServices
    {
        /// <summary>
        /// Initializes a new instance of the GscisFsCardServices class. 
        /// </summary>
        /// <param name="card">
        /// An <see cref="ICard"/> that provides an interface to the physical
        /// smart card.
        /// </param>
        public GscisFsCardServices(ICard card)
            : base(card)
        {
        }

        /// <summary>
        /// Get and set the instruction class of the APDU.
        /// </summary>
        /// <remarks>
        /// In states of the smart card life cycle where cardholder verification is allowed to complete
        /// in any order, the class parameter byte can be used to indicate that the transmitted command is
        /// SM-protected. The default value is 0x00. The other permitted values are in the range
        /// ‘C0’ to ‘FC’. All other values for the class parameter byte are commands without
        /// SM-protection. This standard shall provide access to data for the range of values (‘C0’ to ‘FC’)
        /// commands.
        /// </remarks>
        /// <see cref="CLA"/>
        /// <see cref="ApduCommand.CLA"/>
        public byte CLA
        {
            get
            {
                return this.cla;
            }

            set
            { 
                this.cla = value;
            }
        }

        /// <summary>
        /// Read the smart card.
        /// </summary>
        /// <param name="offset">The offset from which to read.</param>
        /// <param name="bytesToRead">The number of bytes to read.</param>
        /// <returns>The result of the transmission and read.</returns>
        public TransmitResult ReadBinary(uint offset, byte bytesToRead)
        {
            // BitConverter yields the offset in host byte order, so on a little-endian machine
            // os[0] is the low byte and os[1] the next; only those two bytes are sent, so offsets
            // above 0xFFFF are silently truncated. Example: offset 0x0123 gives P1 0x01 and P2
            // 0x23.
            byte[] os = BitConverter.GetBytes(offset);

            ApduCommand apdu = new ApduCommand();
            apdu.CLA = this.cla;
            // 176 is 0xB0, READ BINARY; P1 and P2 carry the offset high byte first.
            apdu.INS = 176;
            apdu.P1 = os[1];
            apdu.P2 = os[0];
            apdu.Lc = 0;
            apdu.IncludeLc = false;
            apdu.DataField = null;
            // An Le of zero here is passed through as-is and left to the card to interpret.
            apdu.Le = bytesToRead;

            TransmitResult response = this.TransmitDetermineBufferSize(apdu);
            // When the card reports more bytes waiting, one GET RESPONSE fetches them, and its
            // result replaces the first response rather than being appended to it.
            if (response.Response.ReturnCode == ReturnCode.BytesRemaining)
            {
                response = this.GetResponse(response.Response.RemainingBytes);
            }

            logger.DebugFormat("Return code: {0}", response.Response.ReturnCode);

            return response;
        }

        /// <summary>
        /// Select a dedicated file (DF), e.g. PKCS#15.
        /// </summary>
        /// <param name="fid">
        /// The DF identifier.
        /// </param>
        /// <returns>
        /// An ApduResponse instance that contains the results of the command's execution.
        /// </returns>
        public ApduResponse SelectDedicatedFile(byte[] fid)
        {
            // Every select variant requires exactly a two-byte file identifier; shorter or longer
            // arrays throw before anything reaches the card.
            if (fid.Length != 2)
            {
                throw new ArgumentException("The FID must be 2 bytes.");
            }

            ApduCommand apdu = new ApduCommand();
            apdu.CLA = cla;
            apdu.INS = 0xA4;
            // P1 0x01 selects a DF under the current DF; P2 0x0C asks the card to return no file
            // control information, so only the status word comes back.
            apdu.P1 = 0x01;
            apdu.P2 = 0x0C;
            apdu.Lc = (byte)fid.Length;
            apdu.DataField = fid;
            // No response data is expected, so Le is omitted and the transmit buffer only needs
            // room for the two status bytes.
            apdu.Le = 0;
            apdu.IncludeLe = false;

            TransmitResult response = card.Transmit(new TransmitParameters(apdu, 2));

            logger.DebugFormat("Return code: {0}", response.Response.ReturnCode);

            return response.Response;
        }

        /// <summary>
        /// Select an elementary file (EF), e.g. PIV NACI or various PKCS#15 files.
        /// </summary>
        /// <param name="fid">
        /// The EF identifier.
        /// </param>
        /// <returns>
        /// An ApduResponse instance that contains the results of the command's execution.
        /// </returns>
        public ApduResponse SelectElementaryFile(byte[] fid)
        {
            if (fid.Length != 2)
            {
                throw new ArgumentException("The FID must be 2 bytes.");
            }

            ApduCommand apdu = new ApduCommand();
            apdu.CLA = cla;
            apdu.INS = 0xA4;
            // P1 0x02 selects an EF under the current DF; the select works relative to whatever DF
            // is currently selected.
            apdu.P1 = 0x02;
            apdu.P2 = 0x0C;
            apdu.Lc = (byte)fid.Length;
            apdu.DataField = fid;
            apdu.Le = 0;
            apdu.IncludeLe = false;

            TransmitResult response = card.Transmit(new TransmitParameters(apdu, 2));

            logger.DebugFormat("Return code: {0}", response.Response.ReturnCode);

            return response.Response;
        }

        /// <summary>
        /// Select the master file (MF) (i.e. top-level, root).
        /// </summary>
        /// <param name="fid">
        /// The master file identifier.
        /// </param>
        /// <returns>
        /// An ApduResponse instance that contains the results of the command's execution.
        /// </returns>
        public ApduResponse SelectMasterFile(byte[] fid)
        {
            if (fid.Length != 2)
            {
                throw new ArgumentException("The FID must be 2 bytes.");
            }

            ApduCommand apdu = new ApduCommand();
            apdu.CLA = cla;
            apdu.INS = 0xA4;
            // P1 0x00 selects by file identifier, so the fid passed in is sent as data
            // and by itself chooses the file to select.
            apdu.P1 = 0x00;
            apdu.P2 = 0x0C;
            apdu.Lc = (byte)fid.Length;
            apdu.DataField = fid;
            apdu.Le = 0;
            apdu.IncludeLe = false;

            TransmitResult response = card.Transmit(new TransmitParameters(apdu, 2));

            logger.DebugFormat("Return code: {0}", response.Response.ReturnCode);

            return response.Response;
        }

        /// <summary>
        /// Update the smart card.
        /// </summary>
        /// <param name="offset">
        /// The offset to write to.
        /// </param>
        /// <param name="data">
        /// The data to write.
        /// </param>
        /// <returns>
        /// An APDU response indicating the results of the command's execution.
        /// </returns>
        public ApduResponse UpdateBinary(ushort offset, byte[] data)
        {
            // Same byte split as ReadBinary: os[1] is the high offset byte into P1, os[0] the low
            // byte into P2.
            byte[] os = BitConverter.GetBytes(offset);

            ApduCommand apdu = new ApduCommand();
            apdu.CLA = cla;
            apdu.INS = 0xD6;
            apdu.P1 = os[1];
            apdu.P2 = os[0];
            // Lc is one byte, so data longer than 255 bytes wraps, and the length no longer
            // matches the data sent.
            apdu.Lc = (byte)data.Length;
            apdu.DataField = data;
            apdu.Le = 0;
            apdu.IncludeLe = false;

            TransmitResult response = card.Transmit(new TransmitParameters(apdu, 2));

            logger.DebugFormat("Return code: {0}", response.Response.ReturnCode);

            return response.Response;
        }

        /// <summary>
        /// Do a MANAGE SECURITY ENVIRONMENT E DH.
        /// </summary>
        /// <param name="data">
        /// Data to send with the APDU.
        /// </param>
        /// <returns>
        /// An APDU response.
        /// </returns>
        public ApduResponse ManageSecurityEnvironment(byte[] data)
        {
            ApduCommand apdu = new ApduCommand();
            apdu.CLA = cla;
            apdu.INS = 0x22;
            // P1 0x41 and P2 0xB6 are passed to the card unchanged; the data field carries the
            // control reference template supplied by the caller.
            apdu.P1 = 0x41;
            apdu.P2 = 0xB6;
            apdu.Lc = (byte)data.Length;
            apdu.DataField = data;
            apdu.Le = 0;
            apdu.IncludeLe = false;

            TransmitResult response = card.Transmit(new TransmitParameters(apdu, 2));

            logger.DebugFormat("Return code: {0}", response.Response.ReturnCode);

            return response.Response;
        }

        /// <summary>
        /// PERFORM SECURITY OPERATION.
        /// </summary>
        /// <param name="data">
        /// Data to send with the APDU.
        /// </param>
        /// <returns>
        /// An APDU response.
        /// </returns>
        public ApduResponse PerformSecurityOperation(byte[] data)
        {
            ApduCommand apdu = new ApduCommand();
            apdu.CLA = cla;
            apdu.INS = 0x2A;
            // P1 0x9E with P2 0x9A asks the card to compute a digital signature over the data
            // field.
            apdu.P1 = 0x9E;
            apdu.P2 = 0x9A;
            apdu.Lc = (byte)data.Length;
            apdu.DataField = data;
            apdu.Le = 0;
            apdu.IncludeLe = false;

            TransmitResult response = card.Transmit(new TransmitParameters(apdu, 2));

            logger.DebugFormat("Return code: {0}", response.Response.ReturnCode);

            return response.Response;
        }

        private static readonly ILog logger = LogManager.GetLogger(typeof(GscisFsCardServices));
    }
}
