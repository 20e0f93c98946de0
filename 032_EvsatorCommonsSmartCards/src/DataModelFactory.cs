namespace Evsator.Commons.SmartCards
{
    using System;
    using Evsator.Application.Framework;
    using log4net;

    using ReturnCode = Evsator.Commons.SmartCards.CoreCardServices.ReturnCode;

    /// <summary>
    /// Factory to create instances that implement the <see cref="IDataModel"/> interface.
    /// </summary>
    public static class DataModelFactory
    {
        /// <summary>
        /// Get the appropriate data model for the card that is being communicated with.
        /// </summary>
        /// <param name="card">
        /// An <see cref="ICard"/> instance that represents a physical smart card.
        /// </param>
        /// <param name="cardOptions">
        /// The card options that decide which card types are tried and in which order.
        /// </param>
        /// <returns>
        /// An appropriate <see cref="IDataModel"/> instance for the physical
        /// card, or null if no appropriate data model could be created.
        /// </returns>
        public static IDataModel GetDataModel(ICard card, ICardOptions cardOptions)
        {
            IDataModel dataModel = null;
            // A null options object falls back to defaults, so the loop below always has an
            // element list.
            cardOptions = cardOptions ?? new DefaultCardOptions();

            // iCLASS is detected from the ATR up front so that, on an iCLASS card, only the ICLASS
            // entry is tried, and on any other card it is skipped.
            var isICLASS = GetiCLASSDataModel(card) is iCLASSDataModel;

            // Entries are tried in configuration order and the first non-null model wins, so order
            // decides which card type is chosen when more than one select would succeed.
            foreach (var element in cardOptions.Elements)
            {
                if (element.IsDisabled)
                {
                    continue;
                }

                if (isICLASS && element.CardType != "ICLASS")
                {
                    continue;
                }

                if (!isICLASS && element.CardType == "ICLASS")
                {
                    continue;
                }

                // An unknown card type string matches no case and leaves dataModel null, so the
                // loop moves on.
                switch (element.CardType)
                {
                    case "CAC": dataModel = GetCacDataModel(card); break;
                    case "DESFIRE.AMAG.HSE": dataModel = GetAmagHSEDESFireDataModel(card); break;
                    case "DESFIRE.AMAG.PRO": dataModel = GetAmagProDESFireDataModel(card); break;
                    case "DESFIRE.LENEL": dataModel = GetLenelDESFireDataModel(card); break;
                    case "GSCIS.FILESYSTEM": dataModel = GetGSCISFileSystemDataModel(card); break;
                    case "GSCIS.VM": dataModel = GetGSCISVirtualMachineDataModel(card); break;
                    case "PIV": dataModel = GetPIVDataModel(card); break;
                    case "TWIC": dataModel = GetTwicDataModel(card); break;
                    case "ICLASS": dataModel = GetiCLASSDataModel(card); break;
                    case "CONTACTLESS-CSN": dataModel = GetContactlessDataModel(card); break;
                }

                if (dataModel != null)
                {
                    break;
                }
            }

            if (dataModel != null)
            {
                dataModel.CardOptions = cardOptions;
            }
            else if (Logger.IsWarnEnabled)
            {
                Logger.Warn("Failed to detect type of smart card.");
            }

            return dataModel;
        }

        /// <summary>
        /// Get a DESFire card data model.
        /// </summary>
        /// <param name="card">The smart card to communicate with.</param>
        /// <returns>An <see cref="IDataModel"/> instance that implements the data model for the smart card.</returns>
        public static IDataModel GetAmagHSEDESFireDataModel(ICard card)
        {
            if (card == null)
            {
                throw new ArgumentNullException("card");
            }

            if (Logger.IsDebugEnabled)
            {
                Logger.Debug("Checking for AMAG HSE DESFire card.");
            }

            DesFireCardServices cardServices = new DesFireCardServices(card);
            // Success is judged only on the DESFire return code of selecting the application ID;
            // the HSE and Pro variants differ only by this ID and share one layout.
            if (cardServices.SelectApplication(new byte[] { 0x05, 0x04, 0x04 }).DESFireRetcode == DesFireReturnCode.Success)
            {
                if (Logger.IsDebugEnabled)
                {
                    Logger.Debug("Detected AMAG HSE DESFire card.");
                }

                return new DesFireDataModel(cardServices, CardLayouts.GetAMAGFlavorDESFireCardLayout());
            }
            return null;
        }

        /// <summary>
        /// Get a DESFire card data model for card-reader communication that uses the AMAG-Pro
        /// application ID.
        /// </summary>
        /// <param name="card">The smart card to communicate with.</param>
        /// <returns>
        /// An <see cref="IDataModel"/> instance that implements the data model for the smart card.
        /// </returns>
        /// <remarks>
        /// This method was implemented for the purpose of supporting alternate smart cards (i.e. cards
        /// not issued by the likes of the federal government). AMAG-Pro cards use a different application
        /// ID from AMAG-HSE cards i.e. AMAG-Pro AID is 0x040404 and AMAG-HSE AID is 0x050404.
        /// </remarks>
        public static IDataModel GetAmagProDESFireDataModel(ICard card)
        {
            if (card == null)
            {
                throw new ArgumentNullException("card");
            }

            if (Logger.IsDebugEnabled)
            {
                Logger.Debug("Checking for AMAG Pro DESFire card.");
            }

            DesFireCardServices cardServices = new DesFireCardServices(card);
            if (cardServices.SelectApplication(new byte[] { 0x04, 0x04, 0x04 }).DESFireRetcode == DesFireReturnCode.Success)
            {
                if (Logger.IsDebugEnabled)
                {
                    Logger.Debug("Detected AMAG Pro DESFire card.");
                }

                return new DesFireDataModel(cardServices, CardLayouts.GetAMAGFlavorDESFireCardLayout());
            }

            return null;
        }

        /// <summary>
        /// Tries AMAG HSE, then AMAG Pro, then Lenel, stopping at the first application that
        /// selects.
        /// </summary>
        public static IDataModel GetDesFireDataModel(ICard card)
        {
            if (card == null)
            {
                throw new ArgumentNullException("card");
            }

            IDataModel dataModel = null;

            if (Logger.IsDebugEnabled)
            {
                Logger.Debug("Checking for DESFire card (AMAG-HSE).");
            }

            DesFireCardServices cardServices = new DesFireCardServices(card);
            DesFireSelectApplicationResponse desFireSelectApplicationResponse
                = cardServices.SelectApplication(new byte[] { 0x05, 0x04, 0x04 });

            if (desFireSelectApplicationResponse.DESFireRetcode == DesFireReturnCode.Success)
            {
                if (Logger.IsDebugEnabled)
                {
                    Logger.Debug("Detected AMAG HSE DESFire card.");
                }

                dataModel = new DesFireDataModel(cardServices, CardLayouts.GetAMAGFlavorDESFireCardLayout());
            }
            else
            {
                desFireSelectApplicationResponse = cardServices.SelectApplication(new byte[] { 0x04, 0x04, 0x04 });
                if (desFireSelectApplicationResponse.DESFireRetcode == DesFireReturnCode.Success)
                {
                    if (Logger.IsDebugEnabled)
                    {
                        Logger.Debug("Detected AMAG Pro DESFire card.");
                    }

                    dataModel = new DesFireDataModel(cardServices, CardLayouts.GetAMAGFlavorDESFireCardLayout());
                }
            }

            if (dataModel == null)
            {
                if (Logger.IsDebugEnabled)
                {
                    Logger.Debug("Checking for DESFire card (Lenel).");
                }

                // A fresh services object is created before the Lenel attempt, so no state is
                // carried over from the failed AMAG selects.
                cardServices = new DesFireCardServices(card);
                desFireSelectApplicationResponse = cardServices.SelectApplication(new byte[] { 0x16, 0xE1, 0xEE });
                if (desFireSelectApplicationResponse.DESFireRetcode == DesFireReturnCode.Success)
                {
                    if (Logger.IsDebugEnabled)
                    {
                        Logger.Debug("Detected Lenel DESFire card.");
                    }

                    dataModel = new DesFireDataModel(cardServices, CardLayouts.GetLenelFlavorDESFireCardLayout());
                }
            }

            return dataModel;
        }

        private static IDataModel GetiCLASSDataModel(ICard card)
        {
            if (card == null)
            {
                throw new ArgumentNullException("card");
            }

            byte[] ATR = card.AnswerToReset;

            // An iCLASS ATR is exactly 20 bytes; only the first 14 are compared against the fixed
            // prefix, so the last six may vary.
            if (ATR.Length != 20)
            {
                Logger.Debug("ATR doesn't match iCLASS");
                return null;
            }

            byte[] iCLATR = new byte[] { 0x3b, 0x8f, 0x80, 0x01, 0x80, 0x4f, 0x0c, 0xa0, 0x00, 0x00, 0x03, 0x06, 0x0a, 0x00 };

            for (int i = 0; i < iCLATR.Length; i++)
            {
                if (iCLATR[i] != ATR[i])
                {
                    Logger.Debug("ATR doesn't match iCLASS");
                    return null;
                }
            }

            return new iCLASSDataModel(new iCLASSCardServices(card), CardLayouts.GetiCLASSCardLayout());
        }

        private static IDataModel GetContactlessDataModel(ICard card)
        {
            // Any card reached over the contactless interface matches, so this entry acts as a
            // catch-all and should come last in the options.
            if (!card.UsingContactInterface)
            {
                return new ContactlessDataModel(new PivCardServices(card), CardLayouts.GetContactlessCardLayout());
            }
            return null;
        }

        /// <summary>
        /// Get a GSC-IS file system model.
        /// </summary>
        /// <param name="card">The smart card to communicate with.</param>
        /// <returns>An <see cref="IDataModel"/> instance that implements the data model for the smart card.</returns>
        public static IDataModel GetGSCISFileSystemDataModel(ICard card)
        {
            if (card == null)
            {
                throw new ArgumentNullException("card");
            }

            if (Logger.IsDebugEnabled)
            {
                Logger.Debug("Checking for file system based GSC-IS card.");
            }

            GscisFsCardServices cardServices = new GscisFsCardServices(card);
            // Each class byte is tried in turn until the master file select succeeds; the CLA that
            // worked stays set on the services object for all later commands.
            byte[] classes = new byte[] {
                0x00, 0xc0, 0xf0, 0x80, 0xbc, 0x01, 0x90, 0xa0,
                0xb0, 0xb1, 0xb2, 0xb3, 0xb4, 0xb5, 0xb6, 0xb7, 
                0xb8, 0xb9, 0xba, 0xbb, 0xbc, 0xbd, 0xbe, 0xbf, 
                0xc0, 0xc1, 0xc2, 0xc3, 0xc4, 0xc5, 0xc6, 0xc7, 
                0xc8, 0xc9, 0xca, 0xcb, 0xcc, 0xcd, 0xce, 0xcf 
            };

            ApduResponse response = null;
            foreach (byte cla in classes)
            {
                cardServices.CLA = cla;
                response = cardServices.SelectMasterFile(new byte[] { 0x3f, 0x00 });
                if (response.IsSuccess)
                {
                    break;
                }
            }

            // A successful master file select alone is not enough; the EF 0xDB00 must also be
            // selectable before the card counts as file-system GSC-IS.
            if (response != null && response.IsSuccess)
            {
                response = cardServices.SelectElementaryFile(new byte[] { 0xdb, 0x00 });
                if (response.IsSuccess)
                {
                    if (Logger.IsDebugEnabled)
                    {
                        Logger.Debug("Detected GSC-IS file system card.");
                    }

                    return new GscisFsDataModel(cardServices, CardLayouts.GetGscisCardLayout());
                }
            }

            return null;
        }

        /// <summary>
        /// Get a GSC-IS virtual machine card data model.
        /// </summary>
        /// <param name="card">The smart card to communicate with.</param>
        /// <returns>An <see cref="IDataModel"/> instance that implements the data model for the smart card.</returns>
        public static IDataModel GetGSCISVirtualMachineDataModel(ICard card)
        {
            if (card == null)
            {
                throw new ArgumentNullException("card");
            }

            if (Logger.IsDebugEnabled)
            {
                Logger.Debug("Checking for GSC-IS VM applet.");
            }

            PivCardServices cardServices = new PivCardServices(card);
            if (cardServices.SelectApplet(GscisVmDataModel.GscisRid).IsSuccess)
            {
                if (Logger.IsDebugEnabled)
                {
                    Logger.Debug("Virtual machine GSC-IS card detected.");
                }

                return new GscisVmDataModel(cardServices, CardLayouts.GetGscisCardLayout());
            }

            return null;
        }

        /// <summary>
        /// Get a DESFire card data model.
        /// </summary>
        /// <param name="card">The smart card to communicate with.</param>
        /// <returns>An <see cref="IDataModel"/> instance that implements the data model for the smart card.</returns>
        public static IDataModel GetLenelDESFireDataModel(ICard card)
        {
            if (card == null)
            {
                throw new ArgumentNullException("card");
            }

            if (Logger.IsDebugEnabled)
            {
                Logger.Debug("Checking for DESFire card (Lenel-flavor).");
            }

            DesFireCardServices cardServices = new DesFireCardServices(card);
            if (cardServices.SelectApplication(new byte[] { 0x16, 0xE1, 0xEE }).DESFireRetcode == DesFireReturnCode.Success)
            {
                if (Logger.IsDebugEnabled)
                {
                    Logger.Debug("Detected Lenel DESFire card.");
                }

                return new DesFireDataModel(cardServices, CardLayouts.GetLenelFlavorDESFireCardLayout());
            }

            return null;
        }

        /// <summary>
        /// Get a NIST 800-73 data model.
        /// </summary>
        /// <param name="card">
        /// An <see cref="ICard"/> that provides an interface to the physical smart card.
        /// </param>
        /// <returns>
        /// An <see cref="IDataModel"/> instance that implements the data model for the smart card.
        /// </returns>
        /// <exception cref="System.ArgumentNullException">Thrown if the card parameter is null.</exception>
        public static IDataModel GetPIVDataModel(ICard card)
        {
            if (card == null)
            {
                throw new ArgumentNullException("card");
            }

            PivCardServices cardServices = new PivCardServices(card);

            if (Logger.IsDebugEnabled)
            {
                Logger.Debug("Checking for PIV applet.");
            }

            ApduResponse selectResponse;
            try
            {
                selectResponse = cardServices.SelectApplet(PivDataModel.PivAid);
                // A select that reports bytes remaining is followed by GET RESPONSE so the full
                // application property template reaches the PIV model.
                if (selectResponse.ReturnCode == ReturnCode.BytesRemaining)
                {
                    selectResponse = cardServices.GetResponse(selectResponse.RemainingBytes).Response;
                }
            }
            catch (CardException)
            {
                return null;
            }

            if (selectResponse.IsSuccess)
            {
                if (Logger.IsDebugEnabled)
                {
                    Logger.Debug("Successfully selected PIV applet.");
                }

                return new PivDataModel(cardServices, CardLayouts.GetPivCardLayout(), selectResponse.ResponseMessage);
            }

            return null;
        }

        /// <summary>
        /// Get a TWIC data model.
        /// </summary>
        /// <param name="card">
        /// An <see cref="ICard"/> that provides an interface to the physical smart card.
        /// </param>
        /// <returns>
        /// An <see cref="IDataModel"/> instance that implements the data model for the smart card.
        /// </returns>
        /// <exception cref="System.ArgumentNullException">Thrown if the card parameter is null.</exception>
        /// <exception cref="System.Exception">Thrown when there is an invalid response from the TWIC applet.</exception>
        public static IDataModel GetTwicDataModel(ICard card)
        {
            if (card == null)
            {
                throw new ArgumentNullException("card");
            }

            PivCardServices cardServices = new PivCardServices(card);

            if (Logger.IsDebugEnabled)
            {
                Logger.Debug("Checking for TWIC applet.");
            }

            ApduResponse selectResponse = cardServices.SelectApplet(TwicDataModel.TwicAid);

            // The select is first checked for success, and the response is then checked for bytes
            // remaining.
            if (selectResponse.IsSuccess)
            {
                if (selectResponse.ReturnCode == ReturnCode.BytesRemaining)
                {
                    TransmitResult result = cardServices.GetResponse(selectResponse.RemainingBytes);
                    if (!result.Response.IsSuccess)
                    {
                        throw new Exception("Invalid response from TWIC applet (1)");
                    }

                    selectResponse = result.Response;
                }

                byte[] responseMessage = selectResponse.ResponseMessage;
                // At least 15 bytes are required so that indexes 13 and 14 can be read.
                if (responseMessage.Length < 15)
                {
                    throw new Exception("Invalid response from TWIC applet");
                }

                // 0xFF at either index 13 or 14 is rejected, which throws rather than returning
                // null, so it stops the whole detection loop.
                if (responseMessage[13] == 0xFF || responseMessage[14] == 0xFF)
                {
                    throw new Exception("Invalid TWIC card version");
                }

                if (Logger.IsDebugEnabled)
                {
                    Logger.Debug("Successfully selected TWIC applet.");
                }

                return new TwicDataModel(cardServices, CardLayouts.GetTwicCardLayout());
            }

            return null;
        }

        /// <summary>
        /// Get a CAC data model.
        /// </summary>
        /// <param name="card">The smart card to communicate with.</param>
        /// <returns>An <see cref="IDataModel"/> instance that implements the data model for the smart card.</returns>
        public static IDataModel GetCacDataModel(ICard card)
        {
            if (card == null)
            {
                throw new ArgumentNullException("card");
            }

            PivCardServices cardServices = new PivCardServices(card);
            ApduResponse selectResponse = cardServices.SelectApplet(
                new byte[] { 0xa0, 0x00, 0x00, 0x00, 0x79 });

            IDataModel dataModel = null;

            if (selectResponse.IsSuccess)
            {
                if (Logger.IsDebugEnabled)
                {
                    Logger.Debug("Selected CAC registered identifier.");
                }

                // CAC uses the GSC-IS VM model with its own layout.
                dataModel = new GscisVmDataModel(cardServices, CardLayouts.GetCacCardLayout());
            }

            return dataModel;
        }

        private static ILog Logger
        {
            get { return LogManager.GetLogger(typeof(DataModelFactory)); }
        }
    }
}
