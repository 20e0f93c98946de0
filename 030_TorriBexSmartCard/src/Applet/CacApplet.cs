/*
 * Applet for a CAC card with personnel, person and benefits containers, registered under
 * ContainerName keys. PresentPIN first sends a select command. Only if that succeeds does it send
 * an eight-byte PIN command, turning the card's status words into PinException cases. Validate
 * sends a different select, sets Valid from the reply's status, and on success lets each optional
 * container check itself.
 */
using System;
using TorriBex.SmartCard.Container;
using TorriBex.SmartCard.Container.CAC;
using TorriBex.SmartCard.Reader;
using TorriBex.SmartCard.Properties;

namespace TorriBex.SmartCard.Applet
{
    public class CacApplet : AbstractApplet
    {
        public CacPersonnel Personnel { get; private set; }
        public CacPerson Person { get; private set; }
        public CacBcAdmin Benefits { get; private set; }
        public CacApplet()
            : base()
        {
            Personnel = new CacPersonnel();
            Person = new CacPerson();
            Benefits = new CacBcAdmin();
            Containers.Add(ContainerName.Personnel.ToString(), Personnel);
            Containers.Add(ContainerName.Person.ToString(), Person);
            Containers.Add(ContainerName.Benefits.ToString(), Benefits);
        }
        public override void PresentPIN(IReader reader, string pin)
        {
            if (pin == null)
            {
                throw new ArgumentNullException("pin");
            }
            // Only the second-to-last reply byte, the first status byte, is tested; 0x61 and 0x90
            // both let the PIN be sent.
            var responseData = reader.ExchangeAPDU(new byte[] { 0x00, 0xA4, 0x04, 0x00, 0x07, 0xA0, 0x00, 0x00, 0x00, 0x79, 0x03, 0x00 });
            switch (responseData[responseData.Length - 2])
            {
                case 0x61:
                case 0x90:
                    {
                        // Five header bytes followed by an eight-byte PIN field.
                        var length = 5 + 8;
                        var apdu = new byte[length];
                        apdu[0] = 0x80;
                        apdu[1] = 0x20;
                        apdu[2] = 0x00;
                        apdu[3] = 0x00;
                        apdu[4] = 0x08;
                        // Each PIN character is cast to one byte. PINs shorter than eight are
                        // padded with 0xFF and characters past the eighth are dropped, so "1234"
                        // gives 31 32 33 34 FF FF FF FF.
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
                        responseData = reader.ExchangeAPDU(apdu);
                        switch (responseData[responseData.Length - 2])
                        {
                            case 0x63:
                                // The retry count is the low four bits of the last byte: a reply
                                // ending 63 C3 gives 0xC3 % 16 = 195 % 16 = 3.
                                var retryCount = responseData[responseData.Length - 1] % 16;
                                throw new PinException(retryCount);
                            // 0x69 0x83 is reported as a locked PIN; any other 0x69 pair becomes a
                            // verify failure that carries the raw status bytes.
                            case 0x69:
                                if (responseData[responseData.Length - 1] == 0x83)
                                {
                                    throw new PinException(Resource.PINLockedException);
                                }
                                throw new PinException(Resource.PINVerifyFailedException,
                                    new SmartCardException(Resource.PINVerifyFailedException, responseData[responseData.Length - 2], responseData[responseData.Length - 1]));
                            default:
                                throw new PinException(Resource.PINVerifyFailedException,
                                    new SmartCardException(Resource.PINVerifyFailedException, responseData[responseData.Length - 2], responseData[responseData.Length - 1]));

                            // Only 0x90 leaves normally; 0x61 after the PIN command is not listed,
                            // so it falls into default and throws.
                            case 0x90:
                                break;
                        }
                    }
                    break;

                // Any first status byte other than 0x61 or 0x90 from the select aborts before the
                // PIN is ever sent.
                default:
                    responseData[responseData.Length - 2].ToString();
                    responseData[responseData.Length - 1].ToString();
                    throw new PinException(Resource.PINAppletSelectFailedException);
            }
        }
        public override bool Validate(IReader reader)
        {
            var commandData = new byte[] {0x00,0xA4,0x04,0x00,0x07,0xA0,0x00,0x00,0x00,0x79,0x02,0x01};
            try
            {
                var responseData = reader.ExchangeAPDU(commandData);
                // Valid needs at least two reply bytes and a first status byte of 0x90 or 0x61; an
                // exception from the exchange also yields false.
                Valid = (responseData != null && responseData.Length > 1) &&
                        (responseData[responseData.Length - 2] == 0x90 || responseData[responseData.Length - 2] == 0x61);
            }
            catch
            {
                Valid = false;
            }
            if (Valid)
            {
                // Only containers marked Optional are validated, and their results are not folded
                // into Valid.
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
    }
}
