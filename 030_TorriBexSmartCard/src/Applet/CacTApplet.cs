/*
 * Applet for a transitional card layout holding CHUID, fingerprint, facial image, security object
 * and one PKI certificate container. Every card entry point first runs SelectApplet, which throws
 * SmartCardException unless the select reply ends in status 0x90 or 0x61. Validate turns that
 * exception into Valid = false. The PIN-taking Read walks the containers itself instead of calling
 * the base class. This lets it select again and present the PIN again after reading the PKI
 * container.
 */
using TorriBex.SmartCard.Container;
using TorriBex.SmartCard.Container.CAC;
using TorriBex.SmartCard.Reader;

namespace TorriBex.SmartCard.Applet
{
    public class CacTApplet : AbstractApplet
    {
        public CacTChuid CHUID { get; private set; }
        public CacTFingerprints Fingerprint { get; private set; }
        public CacTImage FacialImage { get; private set; }
        public CacTSecurityObject SecurityObject { get; private set; }
        public CacTPKISign CertPIVAuth { get; private set; }

        public CacTApplet()
        {
            CHUID = new CacTChuid();
            Fingerprint = new CacTFingerprints();
            FacialImage = new CacTImage();
            SecurityObject = new CacTSecurityObject();
            CertPIVAuth = new CacTPKISign();
            Containers.Add(ContainerName.CHUID.ToString(), CHUID);
            Containers.Add(ContainerName.FacialImage.ToString(), FacialImage);
            Containers.Add(ContainerName.Fingerprint.ToString(), Fingerprint);
            Containers.Add(ContainerName.SecurityObject.ToString(), SecurityObject);
            Containers.Add(ContainerName.X509PIVAuthenticationCert.ToString(), CertPIVAuth);
        }
        public override void PresentPIN(IReader reader, string pin)
        {
            // Same layout as the other CAC PIN commands: five header bytes, then the PIN, cut at
            // eight characters and padded with 0xFF.
            var length = 5 + 8;
            var apdu = new byte[length];
            apdu[0] = 0x80;
            apdu[1] = 0x20;
            apdu[2] = 0x00;
            apdu[3] = 0x00;
            apdu[4] = 0x08;
            for (var c = 0; c < 8; c++)
            {
                if (c < pin.Length)
                {
                    apdu[c + 5] = (byte)pin[c];
                }
                else
                {
                    apdu[c + 5] = 0xFF;
                }
            }
            var reply = reader.ExchangeAPDU(apdu);
            // Here the status is taken from the first two reply bytes. For 0x63 the retry count is
            // the second byte minus 0xC0, so 63 C2 gives 2.
            if (reply[0] == 0x63)
            {
                throw new PinException(reply[1] - 0xC0);
            }
            // Any first byte other than 0x90 or 0x61 is reported as an invalid PIN.
            if (!(reply[0] == 0x90 || reply[0] == 0x61))
            {
                throw new PinException(Properties.Resource.PINInvalidException);
            }
        }

        public override bool Validate(IReader reader)
        {
            // Starts true, so a select that does not throw leaves the applet valid.
            Valid = true;
            try
            {
                // Select the PIV Transitional Card Application
                SelectApplet(reader);
            }
            catch
            {
                Valid = false;
            }
            if (Valid)
            {
                foreach (var c in Containers.Values)
                {
                    if (c.Optional)
                    {
                        c.Validate(reader);
                    }
                }
            }
            return Valid;
        }

        public override void Read(IReader reader)
        {
            // Select the PIV Transitional Card Application
            SelectApplet(reader);
            // The base Read still applies its per-container skip of 0x69 0x82 errors; this
            // override only adds the select in front.
            base.Read(reader);
        }

        public override void Read(IReader reader, string pin)
        {
            // Select the PIV Transitional Card Application
            SelectApplet(reader);
            PresentPIN(reader, pin);
            // Unlike the base overload used by the PIN-less Read, no card error is filtered here;
            // the first failing container ends the read.
            foreach (var c in Containers.Values)
            {
                if (c.Selected && c.Valid)
                {
                    c.Read(reader);
                    // Select applet again because the container type PKISign returns a credential operation
                    // which requires we reselect/verify the PIN
                    if (c is CacTPKISign)
                    {
                        SelectApplet(reader);
                        PresentPIN(reader, pin);
                    }
                }
            }
        }

        private void SelectApplet(IReader reader)
        {
            var commandData = new byte[] { 0x00, 0xA4, 0x04, 0x00, 0x07, 0xA0, 0x00, 0x00, 0x01, 0x16, 0x30, 0x00 };
            var responseData = reader.ExchangeAPDU(commandData);
            // A null reply or one shorter than two bytes counts as a failure, as does a bad
            // status.
            if (responseData == null || responseData.Length < 2 || 
                (responseData[responseData.Length - 2] != 0x90 && responseData[responseData.Length - 2] != 0x61))
            {
                throw new SmartCardException(Properties.Resource.PIVTransitionalAppletSelectException, 
                    responseData[responseData.Length - 2], responseData[responseData.Length - 1]);
            }
        }
    }
}
