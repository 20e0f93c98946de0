/*
 * Helpers for ISO 7816 status words and for collecting a complete response. GetResponseData
 * accepts an SW1 of 0x90 or 0x61. While the card answers 0x61, it sends GET RESPONSE with SW2 as
 * the expected length and appends each chunk to the data so far.
 */
using System;
using TorriBex.SmartCard;
using TorriBex.SmartCard.Reader;
using TorriBex.SmartCard.Reader.PCSC;
using TorriBex.SmartCard.Properties;

namespace TorriBex.SmartCard
{
    public enum AppletName
    {
        Cac,
        CacT,
        Cacv262,
        Piv,
        Twic
    }

    public class SCUtility
    {
        /// <summary>
        /// Checks only the first byte, so the caller should pass just the two status bytes. For
        /// example, {0x61, 0x10} counts as success, while null or a one-byte array does not.
        /// </summary>
        public static bool SWSuccess(byte[] statusWord)
        {
            if ((statusWord == null) || (statusWord.Length < 2))
                return false;

            if ((statusWord[0] != 0x61) && (statusWord[0] != 0x90))
                return false;

            return true;
        }

        public static byte[] GetResponseData(IReader reader, byte[] command)
        {
            // Expects at least SW1 and SW2 in the response; a shorter one throws on the indexing
            // below.
            byte[] response = reader.ExchangeAPDU(command);

            byte sw1 = response[response.Length - 2];
            byte sw2 = response[response.Length - 1];

            if ((sw1 != 0x61) && (sw1 != 0x90))
                throw new SmartCardException(Resource.GetResponseDataException, sw1, sw2);

            byte[] data = new byte[response.Length - 2];
            if (response.Length > 2)
                Array.Copy(response, 0, data, 0, response.Length - 2);

            switch(sw1)
            {
                case 0x61:
                    // The previous SW2 becomes Le, so 0x61 0x20 asks for 32 more bytes. The loop
                    // stops at the first 0x90, and any other SW1 throws SmartCardException.
                    byte[] getResponseCommand = new byte[] {0x00, 0xC0, 0x00, 0x00, 0x00};
                    getResponseCommand[4] = sw2;

                    do
                    {
                        response = reader.ExchangeAPDU(getResponseCommand);

                        sw1 = response[response.Length - 2];
                        sw2 = response[response.Length - 1];

                        if ((sw1 != 0x61) && (sw1 != 0x90))
                            throw new SmartCardException(Resource.GetResponseDataException, sw1, sw2);

                        byte[] currentData = data;
                        data = new byte[currentData.Length + response.Length-2];

                        Array.Copy(currentData, 0, data, 0, currentData.Length);
                        Array.Copy(response, 0, data, currentData.Length, response.Length - 2);

                        getResponseCommand[4] = sw2;
                    } while (sw1 == 0x61);
                    break;
                case 0x90:
                    data = new byte[response.Length - 2];
                    Array.Copy(response, 0, data, 0, response.Length - 2);
                    break;
            }

            return data;
        }
    }
}
