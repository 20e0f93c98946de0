/*
 * Applet for a CAC layout with person, personnel and PKI certificate containers. Validate selects
 * the applet and then sends a data-container select twice. Only when all three exchanges succeed
 * does it let the optional containers check themselves. Both Read overloads first run
 * SelectContainer, which repeats the applet select and throws SmartCardException on a bad status,
 * then defer to the base class; the PIN overload therefore presents the PIN after that select.
 */
using TorriBex.SmartCard.Container.CAC;
using TorriBex.SmartCard.Reader;
using TorriBex.SmartCard.Properties;

namespace TorriBex.SmartCard.Applet
{
    public class CacV262Applet : AbstractApplet
    {
        public CacV262Person Person { get; private set; }
        public CacV262Personnel Personnel { get; private set; }
        public CacV262PKISign CertPIVAuth { get; private set; }

        public CacV262Applet()
            : base()
        {
            Person = new CacV262Person();
            Personnel = new CacV262Personnel();
            CertPIVAuth = new CacV262PKISign();
            // These keys are literal strings, whereas the other applets key their containers by
            // ContainerName names.
            Containers.Add("PERSON", Person);
            Containers.Add("PERSONNEL", Personnel);
            Containers.Add("PKICERT", CertPIVAuth);
        }
        public override void PresentPIN(IReader reader, string pin)
        {
            // Same 13-byte PIN command as the other CAC applets: five header bytes, then the PIN,
            // padded with 0xFF or cut to eight bytes.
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
            // The first reply byte is treated as the status here; for a reply 63 C2 the exception
            // gets 0xC2 & 0x0F = 2.
            if (reply[0] == 0x63)
            {
                // The retries left are taken from the low nibble of SW2.
                throw new PinException(reply[1] & 0x0F);
            }
            // 0x90 and 0x61 both pass, and every other status is reported as an invalid PIN.
            if (!(reply[0] == 0x90 || reply[0] == 0x61))
            {
                throw new PinException(Resource.PINInvalidException);
            }
        }

        public override bool Validate(IReader reader)
        {
            // Select CAC Data Applet
            var selectAppletCommand = new byte[] { 0x00, 0xA4, 0x04, 0x00, 0x07, 0xA0, 0x00, 0x00, 0x00, 0x79, 0x01, 0x00 };
            try
            {
                var responseData = reader.ExchangeAPDU(selectAppletCommand);
                // A null reply, fewer than two bytes or a bad status marks the applet invalid, and
                // the container select is then not tried.
                if (responseData == null || responseData.Length < 2 || 
                    (responseData[responseData.Length - 2] != 0x90 && responseData[responseData.Length - 2] != 0x61))
                {
                    Valid = false;
                }
                else
                {
                    // Select CAC Data Container
                    selectAppletCommand = new byte[] { 0x00, 0xA4, 0x02, 0x00, 0x02, 0x02, 0x00 };
                    responseData = reader.ExchangeAPDU(selectAppletCommand);
                    // The container select alone decides Valid on this path, using the same
                    // two-byte and status test.
                    Valid = (responseData != null && responseData.Length > 1) &&
                            (responseData[responseData.Length - 2] == 0x90 || responseData[responseData.Length - 2] == 0x61);
                }
            }
            catch
            {
                // An exception from either exchange lands here and leaves Valid false.
                Valid = false;
            }
            if (Valid)
            {
                // The container select is sent once more here, and its status is read from the
                // status word at the end of the reply.
                selectAppletCommand = new byte[] { 0x00, 0xA4, 0x02, 0x00, 0x02, 0x02, 0x00 };
                // A failure on this repeat select also clears Valid, which skips the
                // optional-container checks below.
                try
                {
                    var responseData = reader.ExchangeAPDU(selectAppletCommand);
                    if (responseData == null || responseData.Length < 2 ||
                        (responseData[responseData.Length - 2] != 0x90 && responseData[responseData.Length - 2] != 0x61))
                    {
                        Valid = false;
                    }
                }
                catch
                {
                    Valid = false;
                }
            }
            if (Valid)
            {
                // Only Optional containers are validated, and their outcomes do not change Valid.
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
            SelectContainer(reader);
            base.Read(reader);
        }

        public override void Read(IReader reader, string pin)
        {
            SelectContainer(reader);
            base.Read(reader, pin);
        }
        /// <summary>
        /// Sends the same command as Validate's first exchange; the container select that Validate
        /// issues is not repeated here.
        /// </summary>
        private void SelectContainer(IReader reader)
        {
            var commandData = new byte[] { 0x00, 0xA4, 0x04, 0x00, 0x07, 0xA0, 0x00, 0x00, 0x00, 0x79, 0x01, 0x00 };
            var responseData = reader.ExchangeAPDU(commandData);
            if (responseData == null || responseData.Length < 2 || (responseData[responseData.Length - 2] != 0x90 &&
                  responseData[responseData.Length - 2] != 0x61))
            {
                throw new SmartCardException(Resource.ContainerSelectException, responseData[responseData.Length - 2],
                    responseData[responseData.Length - 1]);
            }
        }
    }
}
