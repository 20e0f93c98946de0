using System;
using TorriBex.SmartCard.Properties;

namespace TorriBex.SmartCard.Reader.PCSC
{
    /// <summary>
    /// A PC/SC reader whose commands go to the reader driver through SCardControl (the escape
    /// control code) instead of SCardTransmit.
    /// </summary>
    public class IOCTLReader : PCSCReader
    {
        /// <summary>
        /// SCARD_CTL_CODE(3500), the reader escape command
        /// </summary>
        public const uint IOCTL_CCID_ESCAPE = (0x31 << 16) | (3500 << 2);

        public IOCTLReader()
            : base()
        {
        }

        public IOCTLReader(string readerName)
            : base(readerName)
        {
        }

        /// <summary>
        /// Sends the command through the escape control code and returns the driver's answer
        /// </summary>
        public override byte[] ExchangeAPDU(byte[] command)
        {
            byte[] response = new byte[65538];
            uint length;
            ScardError result = Control(IOCTL_CCID_ESCAPE, command, response, out length);
            if (result != ScardError.SCARD_S_SUCCESS)
                throw new IOCTLException(Resource.SCardTransmitException, result);
            Array.Resize(ref response, (int)length);
            return response;
        }
    }
}
