namespace TorriBex.SmartCard.ContactlessCard
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using TorriBex.SmartCard.Reader;
    using TorriBex.Utility;

    /// <summary>
    /// Type that wraps a contactless Keyscan card, including read/write operations.
    /// </summary>
    public class KeyscanCard : IContactlessCard
    {
        #region Enumerations

        /// <summary>
        /// Type of Keyscan/Mifare card
        /// </summary>
        public enum CardMake : int
        {
            Unknown = 0,
            MIFARE_Standard_1K = 1,
            MIFARE_Standard_4K = 2
        }

        /// <summary>
        /// Offsets of templates on Mifare card
        /// </summary>
        public enum TemplateOffset : int
        {
            Template1 = 176,
            Template2 = 944
        }

        /// <summary>
        /// Length of template on Mifare card
        /// </summary>
        public enum TemplateLength : int
        {
            Template_1K = 576,
            Template_4K = 752
        }

        /// <summary>
        /// Mifare card key (A or B)
        /// </summary>
        public enum KeyDesignation : int
        {
            keyA = 1,
            keyB = 2
        }

        #endregion

        #region Class data members

        /// <summary>
        /// ATR from card
        /// </summary>
        private byte[] cardATR;

        /// <summary>
        /// Memory type of the card (0 = unsupported, 1 = 1K, 2 = 4K)
        /// </summary>
        private uint cardMemoryType;

        /// <summary>
        /// Default 'A' key digits
        /// </summary>
        private byte[] keyADefault = new byte[] { 0xFF, 0xFF, 0xFF, 0xFF, 0xFF, 0xFF };

        /// <summary>
        /// Default 'B' key digits
        /// </summary>
        private byte[] keyBDefault = new byte[] { 0xFF, 0xFF, 0xFF, 0xFF, 0xFF, 0xFF };

        /// <summary>
        /// Keyscan 'A' key digits
        /// </summary>
        private byte[] keyAKeyscan = new byte[] { 0x00, 0x00, 0x00, 0x00, 0x00, 0x00 };

        /// <summary>
        /// Keyscan 'BBB' key digits
        /// </summary>
        private byte[] keyBBBKeyscan = new byte[] { 0x00, 0x00, 0x00, 0x00, 0x00, 0x00 };

        /// <summary>
        /// Submitted key digits
        /// </summary>
        private byte[] keySubmitted = new byte[6];

        /// <summary>
        /// List of fingerprint template data from card
        /// </summary>
        private List<byte[]> templateData = new List<byte[]>();

        /// <summary>
        /// Serial number from card SN0-SN3 as hex string
        /// </summary>
        private string serialNumber = string.Empty;

        /// <summary>
        /// Data contained within first block of private area
        ///   bytes 0-3:  Reserved (Physical ID)
        ///   bytes 4-7:  Panel user ID
        ///   bytes 8-9:  Reserved (Static Wiegand User ID)
        /// </summary>
        private byte[] wiegandOut = new byte[10];

        /// <summary>
        /// Mifare command wrapper
        /// </summary>
        private MifareCard mifareCommand = new MifareCard();

        #endregion
    

        /// <summary>
        /// Wraps the basic read/write functionality of an inserted Keyscan smart card
        /// </summary>
        /// <param name="atr">ATR from card</param>
        public KeyscanCard(byte[] atr)
            : this(atr, null, null)
        {
            // empty
        }

        /// <summary>
        /// Wraps the basic read/write functionality of an inserted Keyscan smart card
        /// </summary>
        /// <param name="atr">ATR from card</param>
        /// <param name="keyA">6-byte key value for authenticating keyscan 'A' key</param>
        /// <param name="keyBBB">6-byte key value for authenticating keyscan 'B' key</param>
        public KeyscanCard(byte[] atr, byte[] keyA, byte[] keyBBB)
        {
            // Assumed ActiveCard type if default Guid constructor used
            this.CardType = null;

            if (atr == null)
            {
                throw new ArgumentNullException("atr", TorriBex.Properties.Resource.ATRNoDataException);
            }

            // Must have ATR to continue
            if (atr.Length == 0)
            {
                throw new ArgumentException(TorriBex.Properties.Resource.ATRNoDataException, "atr");
            }

            // A null key keeps the built-in default, so either key may be overridden on its own.
            if (keyA != null)
            {
                this.keyAKeyscan = keyA;
            }
            if (keyBBB != null)
            {
                this.keyBBBKeyscan = keyBBB;
            }
            
            this.cardATR = atr;

            // Set appropriate AC/DC flags for the card
            switch (this.cardATR[1] & 0xF0)
            {
                case 0x80:
                    this.mifareCommand.PcscVersion = MifareCard.PCSCVersion.SCM_SCL010;
                    break;

                case 0xF0:
                    this.mifareCommand.PcscVersion = MifareCard.PCSCVersion.SCM_331_DI;
                    break;

                // Card will be at an unknown protocol!--not supported
                default:
                    this.mifareCommand.PcscVersion = MifareCard.PCSCVersion.UNKNOWN;
                    break;
            }

            // Asume non-Keyscan card until we determine otherwise
            this.cardMemoryType = 0;

            // Noninstrumented Mifare 1K/4Ks were assigned the Keyscan-proprietary T0 byte value
            //  of 59 8f 80 01 80 4f 0c a0 00 00 03 06 09 00 00 00 00 00 85.
            if ((atr.Length == 20) && (atr[0] == 0x3B) && (atr[1] == 0x8F) && (atr[7] == 0xA0) && (atr[8] == 0x00)
                && (atr[9] == 0x00) && (atr[10] == 0x03) && (atr[11] == 0x06))
            {
                switch (atr[14])
                {
                    case 0x01:	// Mifare 1K
                        this.cardMemoryType = 1;
                        this.CardType = new Guid("8FD11C66-FB5B-4276-867A-FB9891D9AB1D");
                        break;

                    case 0x02:	// Mifare 4K
                        this.cardMemoryType = 2;
                        this.CardType = new Guid("04DFD1DD-0A1D-4CFC-8382-85A19A3473C9");
                        break;

                    default:
                        this.cardMemoryType = 0;
                        break;
                }
            }
            else
            {
                // Instrumented Mifare (1K/4K) cards and unknown card type
                switch (this.cardATR.Length)
                {
                    // For 17-byte ATRs, the last byte tells the memory size: 0x0D means 1K and
                    // 0x1D means 4K.
                    case 17:
                        // non CL-based card, read data bytes with SCR57 in device polling loop
                        if (this.cardATR[16] == 0x0D)
                        {
                            this.cardMemoryType = 1;
                            this.CardType = new Guid("8FD11C66-FB5B-4276-867A-FB9891D9AB1D");
                        }
                        else if (this.cardATR[16] == 0x1D)
                        {
                            this.cardMemoryType = 2;
                            this.CardType = new Guid("04DFD1DD-0A1D-4CFC-8382-85A19A3473C9");
                        }
                        else
                        {
                            this.cardMemoryType = 0;
                        }
                        break;

                    // Any other 20-byte ATR that fails the pattern above is treated as 4K
                    // regardless of its contents.
                    case 20:
                        // Mifare 4K
                        this.cardMemoryType = 2;
                        this.CardType = new Guid("04DFD1DD-0A1D-4CFC-8382-85A19A3473C9");
                        break;

                    default:
                        this.cardMemoryType = 0;
                        break;
                }
            }

            // Every unrecognized ATR ends here, so a constructed instance always has memory type 1
            // or 2.
            if (this.cardMemoryType == 0)
            {
                throw new InvalidCardException(TorriBex.Properties.Resource.CardNotSupportedException);
            }
        }

        /// <summary>
        /// States whether the card is valid or not after a read operation.
        /// </summary>
        public bool Valid
        {
            get;
            private set;
        }

        /// <summary>
        /// Gets and/or sets the fingerprint template data in card format
        /// [both for read and write operations]
        /// </summary>
        /// <example public="true">
        /// C#:
        ///     // Transform raw fingerprint data into a templates that can be written to a Keyscan smart card.
        ///     KeyscanCard card = new KeyscanCard(Card.ATR);
        ///
        ///     fpTemplate = new List&lt;byte[]&gt;();
        ///     fpTemplate.Add(rawFPTemplateData);
        ///
        ///     card.TemplateData.Clear();
        ///     card.TemplateData = KeyscanCard.TransformFingerprintTemplates(
        ///         Enumerable.Repeat((int)KeyscanCard.TemplateLength.Template_4K, 1).ToList(),
        ///         fpTemplate);
        ///     card.Write(this.Reader);
        /// </example>
        public List<byte[]> TemplateData
        {
            get
            {
                return this.templateData;
            }

            set
            {
                this.templateData = value;
            }
        }

        /// <summary>
        /// Gets access to the user ID data that will be sent to a panel if this card is
        /// used for panel enrollment [WRITE ONLY].
        /// </summary>
        public byte[] PanelUserID
        {
            get
            {
                // This returns the internal buffer itself, so callers can change its bytes
                // directly.
                return this.wiegandOut;
            }
        }

        /// <summary>
        /// Gets the type of Keyscan/Mifare card in use
        /// </summary>
        public KeyscanCard.CardMake Make
        {
            get
            {
                // The memory type values 0, 1 and 2 match the CardMake values one for one, which
                // makes this cast direct.
                return (KeyscanCard.CardMake)this.cardMemoryType;
            }
        }

        /// <summary>
        /// Gets the type of Activecard that this card maps to.  NULL if default Guid constructor
        /// was used.
        /// </summary>
        public Nullable<Guid> CardType
        {
            get;
            private set;
        }

        /// <summary>
        /// Gets the serial number read from the card after a read operation.
        /// </summary>
        public string SerialNumber
        {
            get
            {
                return this.serialNumber;
            }
        }

        /// <summary>
        /// Gets or sets a value indicating whether to read the template
        /// data from the card.
        /// </summary>
        public bool ReadTemplateData
        {
            get;
            set;
        }

        #region Class public methods

        /// <summary>
        /// Creates a dummy fingerprint template signaling that the card contains
        /// no fingerprint data.
        /// </summary>
        /// <returns></returns>
        /// Created for Keyscan
        public static byte[] CreateNoFingerTemplate()
        {
            // A new array is returned on each call, so callers may change it freely.
            return new byte[] 
            {
                0xfa, 0xfa, 0xfa, 0xfa, 0xfa, 0xfa, 0xfa, 0xfa,
                0xfa, 0xfa, 0xfa, 0xfa, 0xfa, 0xfa, 0xfa, 0xfa,
                0xfa, 0xfa, 0xfa, 0xfa, 0xfa, 0xfa, 0xfa, 0xfa,
                0xfa, 0xfa, 0xfa, 0xfa, 0xfa, 0xfa, 0xfa, 0xfa
            };
        }

        /// <summary>
        /// Determines whether the template data indicates that the card contains
        /// no fingerprint template.
        /// </summary>
        /// <param name="template">The template data.</param>
        /// <returns></returns>
        public static bool IsNoFingerTemplate(byte[] template)
        {
            byte[] firstFew = new byte[32];

            // Null or short input returns false instead of throwing. Only the first 32 bytes are
            // checked, so trailing data is ignored.
            if (template == null || template.Length < firstFew.Length)
            {
                return false;
            }

            Array.Copy(template, firstFew, 32);

            if (firstFew.SequenceEqual(CreateNoFingerTemplate()))
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// Transform fingerprint template data sent from the PACS API [DT300 devices] to
        /// fingerprint template arrays that can be written to the card.
        /// </summary>
        /// <param name="lengths">
        ///     List of template lengths that are used to size the fingerprint arrays that are
        ///     written to the card.
        /// </param>
        /// <param name="fingerprints">
        ///     List of fingerprint template data returned on read from device calls and
        ///     ADF file storage
        /// </param>
        /// <returns>List of fingerprint templates suitable for writing to the card.</returns>
        /// <example public="true">
        /// C#:
        ///     // Transform raw fingerprint data into a templates that can be written to a Keyscan smart card.
        ///     KeyscanCard card = new KeyscanCard(Card.ATR);
        ///
        ///     fpTemplate = new List&lt;byte[]&gt;();
        ///     fpTemplate.Add(rawFPTemplateData);
        ///
        ///     card.TemplateData.Clear();
        ///     card.TemplateData = KeyscanCard.TransformFingerprintTemplates(
        ///         Enumerable.Repeat((int)KeyscanCard.TemplateLength.Template_4K, 1).ToList(),
        ///         fpTemplate);
        ///     card.Write(this.Reader);
        /// </example>
        public static List<byte[]> TransformFingerprintTemplates(List<int> lengths, List<byte[]> fingerprints)
        {
            List<byte[]> cfp = new List<byte[]>();  // converted fingerprint image(s)

            // Null lengths give an empty list.
            if (lengths != null)
            {
                // With null fingerprints every slot becomes a zero-length array. Write then skips
                // every slot, because its length check fails.
                if (fingerprints == null)
                {
                    foreach (int ignored in lengths)
                    {
                        cfp.Add(new byte[0]);       // zero fill fingerprint images
                    }
                }
                else
                {
                    for (int i = 0; i < lengths.Count; i++)
                    {
                        byte[] tempFP = new byte[lengths[i]];

                        // A slot with no matching fingerprint stays an all-zero buffer of the slot
                        // length.
                        if (i < fingerprints.Count)
                        {
                            // Oversized templates are shrunk natively into exactly lengths[i]
                            // bytes. Feature data detected as MMF uses one reducer and everything
                            // else uses the MPK reducer. A negative result throws.
                            if (fingerprints[i].Length > lengths[i])
                            {
                                int result = 0;

                                if (Biometric.PACS.PACSBiometricNative.IsFeatureMMF(fingerprints[i],
                                    fingerprints[i].Length) == 1)
                                {
                                    // shrink it using the appropriate size
                                    result = Biometric.PACS.PACSBiometricNative.ReduceFeatureSize(fingerprints[i],
                                        fingerprints[i].Length, tempFP, tempFP.Length);
                                }
                                else
                                {
                                    result = Biometric.PACS.PACSBiometricNative.ReduceMPKFeatureSize(fingerprints[i],
                                        fingerprints[i].Length, tempFP, tempFP.Length);
                                }

                                if (result < 0)
                                {
                                    throw new ApplicationException("Error reducing fingerprint template size: "
                                        + result.ToString());
                                }
                            }
                            else if (fingerprints[i].Length <= lengths[i])
                            {
                                Array.Copy(fingerprints[i], tempFP, fingerprints[i].Length);
                            }
                        }

                        cfp.Add(tempFP);
                    }
                }
            }

            return cfp;
        }

        /// <summary>
        /// Read the tranmsit data from the card.
        /// </summary>
        /// <param name="reader">The reader to use for the opearation</param>
        /// <param name="pin">Multifactor PIN from PACS panel</param>
        public void Read(IReader reader, byte[] pin)
        {
            // The PIN is not used. This overload simply reads.
            this.Read(reader);
        }

        /// <summary>
        /// Read the transmit data from the card.
        /// </summary>
        /// <param name="reader">The reader to use for the operation</param>
        public void Read(IReader reader)
        {
            byte[] firstBlock = new byte[10];
            byte[] serialNumBytes = new byte[4];
            UInt32 hr = 0;

            // Read first Mifare block, save data
            this.mifareCommand.VerifyKey(reader, (byte)KeyDesignation.keyA, this.keyAKeyscan, 8);
            // Block 8 is read with key A before any template reads. It holds the stored serial and
            // panel user ID, and those checks must pass before templates are trusted.
            Array.Copy(this.mifareCommand.ReadMifareBlock(reader, 8, ref hr), firstBlock, firstBlock.Length);

            // get the card serial number.  NOTE that all 'hex' representations of the card
            //  serialnumber from the card need to be reversed to match the native representation
            //  on read expect for the Biometrics file on the card which represents the template ID
            //  as MSB (LSB per Keyscan).  The way to view the actual Mifare serial number on the
            //  card as a whole could be done by using the Keyscan tool called 'PREV'.
            this.serialNumber = this.mifareCommand.ReadSerialNumber(reader);

            // grab the serial number bytes for a later confirmation against the Bio Data file
            serialNumBytes[0] = firstBlock[3];
            serialNumBytes[1] = firstBlock[2];
            serialNumBytes[2] = firstBlock[1];
            serialNumBytes[3] = firstBlock[0];
            
            // set wiegandOut buffer
            this.wiegandOut[0] = firstBlock[0];
            this.wiegandOut[1] = firstBlock[1];
            this.wiegandOut[2] = firstBlock[2];
            this.wiegandOut[3] = firstBlock[3];
            this.wiegandOut[4] = firstBlock[4];
            this.wiegandOut[5] = firstBlock[5];
            this.wiegandOut[6] = firstBlock[6];
            this.wiegandOut[7] = firstBlock[7];
            this.wiegandOut[8] = firstBlock[8];
            this.wiegandOut[9] = firstBlock[9];

            // confirm that the serial number read matches the data written (possibly by
            //  Keyscan NIT)
            if (string.Compare(this.serialNumber, 0, serialNumBytes.ToHexString(), 0, 8) != 0)
            {
                throw new InvalidCardException(TorriBex.Properties.Resource.CardSerialNumberBioCardDataNoMatchException);
            }

            if (this.cardMemoryType == 1)
            {
                // read first and only template on card
                this.templateData.Add(this.mifareCommand.ReadMifare(
                    reader, (uint)TemplateLength.Template_1K,
                    (uint)TemplateOffset.Template1,
                    (byte)KeyDesignation.keyB, this.keyBBBKeyscan));
            }
            else if (this.cardMemoryType == 2)
            {
                // read first of 2 templates
                this.templateData.Add(this.mifareCommand.ReadMifare(reader,
                    (uint)TemplateLength.Template_4K,
                    (uint)TemplateOffset.Template1,
                    (byte)KeyDesignation.keyB, this.keyBBBKeyscan));

                // now read seond and final template
                byte[] ftData = this.mifareCommand.ReadMifare(reader,
                    (uint)TemplateLength.Template_4K + 16,
                    (uint)TemplateOffset.Template2,
                    (byte)KeyDesignation.keyB, this.keyBBBKeyscan);

                // recreate 752 byte buffer and create combined template
                byte[] ft752 = new byte[(int)TemplateLength.Template_4K];

                // The second 4K region is read as 768 bytes (752 + 16) because a 16-byte gap lies
                // between its first 624 bytes and its last 128. Example: bytes 0..623 are copied
                // as is, raw bytes 640..767 become template bytes 624..751, and raw 624..639 are
                // dropped.
                Array.Copy(ftData, ft752, (int)(TemplateLength.Template_4K - 128));
                // Second half of the 4K unpack: the 128 tail bytes sit 16 bytes further on in the
                // raw data, past the skipped gap, and land at offset 624 of the 752-byte template.
                // Write performs the reverse split.
                Array.Copy(ftData, (int)(TemplateLength.Template_4K - 128) + 16, ft752, (int)(TemplateLength.Template_4K - 128), 128);

                this.templateData.Add(ft752);
            }
        }

        /// <summary>
        /// Indicates whether the card is valid for the device at hand. For example,
        /// if a device can read/write 1K but not 4K then this method will return false
        /// if a 4K card is inserted.
        /// </summary>
        /// <param name="reader"></param>
        /// <returns>True if the card is supported by the device, otherwise false.</returns>
        public bool Validate(IReader reader)
        {
            // Every device is accepted here, including a 4K card on a reader that only handles 1K.
            return true;
        }

        /// <summary>
        /// Write the transmit data to the card.
        /// </summary>
        /// <param name="reader">The reader to use for the operation</param>
        public void Write(IReader reader)
        {
            // define template length values - two maximum on 4K Keyscan card
            List<int> lengths = new List<int>();

            // Any type other than 1 gets two 4K slots. The constructor guarantees the type is 1 or
            // 2.
            if (this.cardMemoryType == 1)
            {
                lengths.Add((int)TemplateLength.Template_1K);
            }
            else
            {
                lengths.Add((int)TemplateLength.Template_4K);
                lengths.Add((int)TemplateLength.Template_4K);
            }

            // convert data to 1K or 4K memory templates as required by the card
            List<byte[]> converted = KeyscanCard.TransformFingerprintTemplates(
                lengths, this.TemplateData);

            if (this.cardMemoryType == 1)
            {
                // On 1K at least one template must be present. The length check guards against a
                // zero-length result.
                if (this.templateData.Count > 0)
                {
                    if (converted[0].ToArray().Length == (int)TemplateLength.Template_1K)
                    {
                        // write first and only template on card
                        this.mifareCommand.WriteMifare(
                            reader,
                            converted[0].ToArray(),
                            (uint)TemplateLength.Template_1K,
                            (uint)TemplateOffset.Template1,
                            (byte)KeyDesignation.keyB, this.keyBBBKeyscan);
                    }
                }
            }
            else if (this.cardMemoryType == 2)
            {
                // On 4K both templates are written together, or none are. With fewer than two
                // entries, nothing is written.
                if (this.templateData.Count > 1)
                {
                    if (converted[0].ToArray().Length == (int)TemplateLength.Template_4K &&
                        converted[1].ToArray().Length == (int)TemplateLength.Template_4K)
                    {
                        // write first of 2 templates
                        this.mifareCommand.WriteMifare(
                            reader,
                            converted[0].ToArray(),
                            (uint)TemplateLength.Template_4K,
                            (uint)TemplateOffset.Template1,
                            (byte)KeyDesignation.keyB, this.keyBBBKeyscan);

                        // The second 4K template gets 16 spare bytes so its last 128 bytes can
                        // skip over the gap. That gap is left zero here, so the 768 bytes written
                        // at offset 944 carry zeros in raw 624..639.
                        byte[] temp = new byte[converted[1].Length + 16];

                        // on 4K card we need to preserve key values written into block of the card as they overlap blocks
                        //  that appear to be unused by Keyscan's instrument [they use an offset of 160, not 176].
                        Array.Copy(converted[1], temp, (int)(TemplateLength.Template_4K - 128));

                        // Moves the tail 128 bytes (template 624..751) up to raw 640..767, which
                        // mirrors the unpack in Read.
                        Array.Copy(converted[1],
                            (int)(TemplateLength.Template_4K - 128),
                            temp,
                            (int)(TemplateLength.Template_4K - 128) + 16,
                            128);

                        // write the second and final template
                        this.mifareCommand.WriteMifare(
                            reader,
                            temp,
                            temp.Length,
                            (uint)TemplateOffset.Template2,
                            (byte)KeyDesignation.keyB, this.keyBBBKeyscan);
                    }
                }
            }
        }

        #endregion
    }
}
