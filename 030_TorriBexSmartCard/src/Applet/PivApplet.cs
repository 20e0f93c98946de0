/*
 * Applet for a PIV card that registers CHUID, facial image, fingerprint, four X.509 certificates,
 * card capability, printed information, security object and discovery object containers. Every
 * card entry point starts with SelectApplet, which hands a select command to
 * SCUtility.GetResponseData. Validate treats any exception from that call as an invalid applet.
 * PresentPIN sends a 13-byte PIN command and maps specific status pairs to PinException messages.
 * Both Read overloads select first and then reuse the base class, so the PIN is presented after
 * the select and before any container is read.
 */
using TorriBex.SmartCard.Container.PIV;
using TorriBex.SmartCard.Reader;
using TorriBex.SmartCard.Properties;

namespace TorriBex.SmartCard.Applet
{
    public class PivApplet : AbstractApplet
    {
        public PivChuid CHUID { get; private set; }
        public PivImage FacialImage { get; private set; }
        public PivFingerprints Fingerprint { get; private set; }
        public PivIris Iris { get; private set; }
        public X509PIVAuthenticationCertificate CertPIVAuth { get; private set; }
        public X509DigitalSignatureCertificate CertDigitalSignature { get; private set; }
        public X509KeyManagementCertificate CertKeyMgmt { get; private set; }
        public X509CardAuthenticationCertificate CertCardAuth { get; private set; }
        public PivCardCapability CardCapability { get; private set; }
        public PivPrintedInfo PrintedInfo { get; private set; }
        public PivSecurityObject SecurityObject { get; private set; }
        public PivDiscoveryObject DiscoveryObject { get; private set; }

        public PivApplet()
        {
            CHUID = new PivChuid();
            FacialImage = new PivImage();
            Fingerprint = new PivFingerprints();
            CertPIVAuth = new X509PIVAuthenticationCertificate();
            CertDigitalSignature = new X509DigitalSignatureCertificate();
            CertKeyMgmt = new X509KeyManagementCertificate();
            CertCardAuth = new X509CardAuthenticationCertificate();
            CardCapability = new PivCardCapability();
            PrintedInfo = new PivPrintedInfo();
            SecurityObject = new PivSecurityObject();
            DiscoveryObject = new PivDiscoveryObject();
            Iris = new PivIris();

            Containers.Add(ContainerName.CHUID.ToString(), CHUID);
            Containers.Add(ContainerName.FacialImage.ToString(), FacialImage);
            Containers.Add(ContainerName.Fingerprint.ToString(), Fingerprint);
            Containers.Add(ContainerName.X509PIVAuthenticationCert.ToString(), CertPIVAuth);
            Containers.Add(ContainerName.X509DigitalSignatureCert.ToString(), CertDigitalSignature);
            Containers.Add(ContainerName.X509KeyManagementCert.ToString(), CertKeyMgmt);
            Containers.Add(ContainerName.X509CardAuthenticationCert.ToString(), CertCardAuth);
            Containers.Add(ContainerName.CardCapability.ToString(), CardCapability);
            Containers.Add(ContainerName.PrintedInformation.ToString(), PrintedInfo);
            Containers.Add(ContainerName.SecurityObject.ToString(), SecurityObject);
            Containers.Add(ContainerName.DiscoveryObject.ToString(), DiscoveryObject);
        }
        public override void PresentPIN(IReader reader, string pin)
        {
            // The PIN field starts zeroed and is overwritten below: PIN characters first, then
            // 0xFF for the rest, so "123456" ends as 31 32 33 34 35 36 FF FF. Unlike the CAC
            // headers, the first byte is 0x00 and the fourth is 0x80.
            var commandData = new byte[] { 0x00, 0x20, 0x00, 0x80, 0x08, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00 };
            for (var c = 0; c < 8; c++)
            {
                if (c < pin.Length)
                {
                    commandData[c + 5] = (byte)pin[c];
                }
                else
                {
                    commandData[c + 5] = 0xFF;
                }
            }
            var responseData = reader.ExchangeAPDU(commandData);
            // Status is read from the first two reply bytes. For 0x63 the retry count is the
            // second byte minus 0xC0, so 63 C1 gives 1.
            if (responseData[0] == 0x63)
            {
                throw new PinException(responseData[1] - 0xC0);
            }
            // Each listed pair gets its own message built from the PINCardSendException format.
            // The checks run in order, so a pair matched here never reaches the generic test at
            // the end.
            if (responseData[0] == 0x69 && responseData[1] == 0x83)
            {
                throw new PinException(string.Format(Resource.PINCardSendException,
                    Resource.PINCardSendAuthenticationMethodBlocked));
            }
            if (responseData[0] == 0x6A && responseData[1] == 0x80)
            {
                throw new PinException(string.Format(Resource.PINCardSendException,
                    Resource.PINCardSendCommandParametersIncorrect));
            }
            if (responseData[0] == 0x6A && responseData[1] == 0x88)
            {
                throw new PinException(string.Format(Resource.PINCardSendException,
                    Resource.PINCardSendKeyReferenceNotFound));
            }
            // Any remaining first byte other than 0x90 or 0x61 is reported as an invalid PIN.
            if (!(responseData[0] == 0x90 || responseData[0] == 0x61))
            {
                throw new PinException(Resource.PINInvalidException);
            }
        }
        public override bool Validate(IReader reader)
        {
            // Starts true; only an exception from SelectApplet clears it.
            Valid = true;
            try
            {
                SelectApplet(reader);
            }
            catch
            {
                Valid = false;
            }
            if (Valid)
            {
                // Only Optional containers are validated, and their results are not folded into
                // Valid.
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
            SelectApplet(reader);
            // The base Read then reads each selected, valid container and skips those failing with
            // 0x69 0x82.
            base.Read(reader);
        }

        public override void Read(IReader reader, string pin)
        {
            SelectApplet(reader);
            // The base overload presents the PIN and then reads the selected, valid containers
            // without filtering any errors.
            base.Read(reader, pin);
        }

        private void SelectApplet(IReader reader)
        {
            var commandData = new byte[]
                                  {
                                      0x00, 0xA4, 0x04, 0x00, 0x0B, 0xA0, 0x00, 0x00, 0x03, 0x08, 0x00, 0x00, 0x10, 0x00, 0x01,
                                      0x00
                                  };
            // The reply is not examined here, so this method reports a failed select only through
            // an exception from GetResponseData.
            SCUtility.GetResponseData(reader, commandData);
        }
    }
}
