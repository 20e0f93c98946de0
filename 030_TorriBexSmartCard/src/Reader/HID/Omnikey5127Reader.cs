/*
 * Adds prox-card reading to the 5x21 contactless reader. ReadProxData sends a fixed vendor APDU,
 * checks the status and the response layout, and turns the returned bytes into a decimal
 * identifier string.
 */
using System;
using TorriBex.SmartCard.Properties;

namespace TorriBex.SmartCard.Reader.HID
{
    /// <summary>
    /// OMNIKEY 5127 SmartCard Reader
    /// </summary>
    public class Omnikey5127Reader : Omnikey5x21Reader, IProxCardReader
    {
        /// <summary>
        /// OMNIKEY 5127 SmartCard Reader constructor
        /// </summary>
        public Omnikey5127Reader()
        {
        }

        /// <summary>
        /// OMNIKEY 5127 SmartCard Reader constructor
        /// </summary>
        public Omnikey5127Reader(string readerName)
            : base(readerName)
        {
        }

        string IProxCardReader.ReadProxData()
        {
            byte[] command =
                {
                    0xFF, 0x70, 0x07, 0x6B, 0x07, 0xA0, 0x05, 0xA1, 0x03,
                     0x80, 0x01, 0x04, 0x00
                },
                   response = ExchangeAPDU(command);

            if (response.Length < 2 || (response[response.Length - 2] != 0x90 && response[response.Length - 2] != 0x00))
            {
                throw new Exception(Resource.CardReadingException);
            }

            // The response must start with 0x9D, hold 0x03 at index 2, and have response[1] exceed
            // response[3] by exactly 2.
            if (response.Length < 5 || (response[0] != 0x9D || response[2] != 0x03 || (response[1] - 2) != response[3]))
            {
                throw new Exception(Resource.CardReadingException);
            }

            byte bitLength = response[3], discardBits = response[4];

            long id = 0;

            // response[3] counts the discard-bit byte plus the data bytes. For example, 9D 05 03
            // 03 02 AB CD 90 00 packs AB CD into 0xABCD = 43981, and shifting out 2 bits gives
            // "10995". With more than eight data bytes, only the last eight stay in the long.
            for (int i = 0; i < bitLength - 1; i++)
            {
                id <<= 8;
                id |= response[i + 5];
            }

            id >>= discardBits;

            return id.ToString();
        }
    }
}
