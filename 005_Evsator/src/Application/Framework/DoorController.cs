using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Ports;
using System.Collections;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Text;
using System.Text.RegularExpressions;
using Evsator.Application.Framework.DoorControl;
using log4net;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Crypto.Engines;
using Org.BouncyCastle.Crypto.Modes;
using Org.BouncyCastle.Crypto.Parameters;

namespace Evsator.Application.Framework
{
    /// <summary>
    /// Builds Wiegand messages from cardholder credentials and sends them to a converter over TCP,
    /// with optional AES encryption of each packet.
    /// </summary>
    public class DoorController : IDoorController
    {
        private readonly IApplicationFramework _framework;
        private static readonly ILog log = LogManager.GetLogger(typeof (DoorController));
        // bitmasks lookup table for CopyUIntToBitArray
        private static readonly uint[] bitmasks = new uint[] {
            0x0000, 0x0001, 0x0003, 0x0007, 0x000f, 0x001f, 0x003f, 0x007f, 0x00ff,
            0x01ff, 0x03ff, 0x07ff, 0x0fff, 0x1fff, 0x3fff, 0x7fff, 0xffff, 0x1ffff,
            0x3ffff, 0x7ffff, 0xfffff, 0x1fffff, 0x3fffff, 0x7fffff, 0xffffff,
            0x1ffffff, 0x3ffffff, 0x7ffffff, 0xfffffff, 0x1fffffff, 0x3fffffff,
            0x7fffffff, 0xffffffff };
        private const int CHAR_BITS = 8;                 // bits per character
        /// <summary>
        /// 248 bits is the largest message a buffer holds; CardIdToWiegand left-pads its output
        /// with zero bytes so the message ends at this boundary.
        /// </summary>
        private const int SIO_BUFBITS = 247 + 1;         // Max bits in a SIO buffer:

        public DoorController(IApplicationFramework framework)
        {
            _framework = framework;
        }

        public void TestConnection(IWiegandConverter wiegandConverter)
        {
            SendIdle(wiegandConverter);
        }

        /// <summary>
        /// Matches by trimmed, upper-cased name, so spacing and letter case in the configured name
        /// don't matter. Returns null when nothing matches, and the caller turns that into an
        /// error.
        /// </summary>
        private IReaderFormat GetReaderFormat(string formatName)
        {
            // uppercase the names for comparison so that we don't have trouble with misspelled formats  
            if (formatName != null)
                formatName = formatName.Trim().ToUpper();

            foreach (IReaderFormat readerFormat in _framework.Configuration.DoorControlFormats)
            {
                if (readerFormat.Name.Trim().ToUpper() == formatName) return readerFormat;
            }
            return null;
        }

        public bool GetLedStatus(IWiegandConverter wiegandConverter)
        {
            // The clear command goes first so that the idle reply that follows reflects the
            // current state.
            SendClear(wiegandConverter);
            byte[] ret = SendIdle(wiegandConverter);
            // Bit 0x04 of the eleventh reply byte is read as the LED state. A reply shorter than
            // 11 bytes throws IndexOutOfRangeException.
            return (ret[10] & 0x04) == 0x04;
        }

        private static void SendClear(IWiegandConverter wiegandConverter)
        {
            const byte command = 9;
            byte[] data = { 0x00, 0x00 };
            SendData(wiegandConverter, command, data);
        }

        private static byte[] SendIdle(IWiegandConverter wiegandConverter)
        {
            const byte command = 21;
            byte[] data = { 0x00, 0x00 };
            return SendData(wiegandConverter, command, data);
        }

        public PassageResult SendCardRead(IWiegandConverter wiegandConverter, ICardholderCredentials credentials)
        {
            if (!_framework.LicenseController.Options[LicenseOptions.DoorControl])
            {
                log.Debug("Door control is not licensed, nothing to do here.");
                return PassageResult.GrantedPublic;
            }
            // check for virtual endpoints
            // these can be found in the AddEndpoint dialog by choosing the COM Port radio bitton
            // whereupon three entries will appear in the Network Address dropdown:
            // (MOBILE SENSOR), (ONE CARD MODE), and (BIOMETRIC RETRIEVE).
            if (wiegandConverter.Address == null || wiegandConverter.Address.Trim().Length == 0 || wiegandConverter.PortNumber == 0 || wiegandConverter.PortNumber == 0x7fff)
            {
                log.Info("Detected virtual end point (no network address or port number.)");
                return PassageResult.GrantedBadBio;
            }

            var cacParser = null as DoDBarcodeParser;
            string cardId = credentials.RawCardId ?? credentials.CardId;
            string formatName;
            // The pattern is not anchored, so any string that contains 32 consecutive digits
            // counts as a FASC-N. That check must come before the GUID check, because 32 digits
            // would also match the hex pattern.
            if (Regex.IsMatch(cardId, @"\d{32}"))
            {
                formatName = wiegandConverter.FascnFormat;
            }
            else if (Regex.IsMatch(cardId.Replace("-", ""), @"[a-fA-F0-9]{32}"))
            {
                formatName = "GUID 128 Bit PIV-I";
            }
            else
            {
                try
                {
                    // The parser's constructor is used as the format test. If it throws, the
                    // converter's default format is used, and the parser stays null.
                    cacParser = new DoDBarcodeParser(cardId);
                    formatName = "DoD ID Barcode 248 Bit";
                }
                catch (Exception)
                {
                    formatName = wiegandConverter.DefaultFormat;
                }
            }
            var format = GetReaderFormat(formatName);
            if (format == null)
                throw new ApplicationException("The reader format \"" + formatName + "\" does not exist.  " +
                                               "Please select a valid reader format.");
            
            log.DebugFormat("Performing Wiegand card read for cardId {0} at {1}:{2}.", cardId, wiegandConverter.Address, wiegandConverter.PortNumber);
            log.DebugFormat("Using format {0}: {1}, {2}", format.Name, string.IsNullOrEmpty(format.BitFormat) ? "none" : format.BitFormat, string.IsNullOrEmpty(format.ParityMask) ? "none" : format.ParityMask);
            log.DebugFormat("Sleeping for {0} seconds.", wiegandConverter.Delay);
            // Delay is in seconds. This call blocks the calling thread for that long.
            System.Threading.Thread.Sleep(wiegandConverter.Delay * 1000);

            if (wiegandConverter.LookupPacsCardId)
            {
                log.DebugFormat("Looking up {0} in PACS", cardId);
                // From here on, cardId holds the PACS identifier, so every encoder below works on
                // that value and not on the raw card ID.
                cardId = _framework.RemoteCommunications.GetPacsCardId(cardId);
                if (cardId == null)
                {
                    log.InfoFormat("No PACS Card Identifier was found on the server for this card ID: {0}", credentials.RawCardId ?? credentials.CardId);
                    return PassageResult.DeniedNoPacsId;
                }
                log.DebugFormat("Found PACS card identifier {0}", cardId);
            }

            // The date is encoded as a decimal number. For example, 2030-12-31 becomes 20301231,
            // which fits in the 25 bits that Fascn75Bit gives it.
            string expirationDate = credentials.ExpirationDate.ToString("yyyyMMdd");

            byte[] wiegandData;
            var bitCount = format.BitCount;
            if (format.Name.StartsWith("FASC-N") || format.Name.StartsWith("GUID") || format.Name.StartsWith("DoD"))
            {
                if (!format.Modifiable)
                {
                    log.DebugFormat("Immutable format {0}", format.Name);
                    // Fixed formats are chosen by bit count. For 75, 64 and 48, a name substring
                    // (GSA or LSB) picks the variant.
                    switch (format.BitCount)
                    {
                        case 248:
                            if (cacParser == null)
                                throw new Exception("Could not build DoD barcode parser.");
                            // The DoD length comes from the parser itself, not from the configured
                            // format.
                            bitCount = cacParser.BitLength;
                            wiegandData = cacParser.Get248Bit();
                            break;
                        case 200:
                            wiegandData = Fascn200Bit(cardId);
                            break;
                        case 128:
                            wiegandData = Guid128Bit(cardId);
                            break;
                        case 75:
                            wiegandData = format.Name.IndexOf("GSA") < 0 ? Fascn75BitTsa(cardId, expirationDate) : Fascn75BitGsa(cardId, expirationDate);
                            break;
                        case 64:
                            bool lsb = format.Name.IndexOf("LSB") >= 0;
                            wiegandData = Fascn64Bit(cardId, lsb);
                            break;
                        case 48:
                            wiegandData = format.Name.IndexOf("GSA") < 0 ? Fascn48BitTsa(cardId) : Fascn48BitGsa(cardId);
                            break;
                        default:
                            throw new Exception("Unknown Wiegand format: " + format);
                    }
                }
                else
                {
                    log.DebugFormat("Mutable format {0}", format.Name);
                    wiegandData = CardIdToWiegand(cardId, format.BitFormat, format.ParityMask);
                }
            }
            else // mutable
            {
                log.DebugFormat("Mutable format {0}", format.Name);
                wiegandData = CardIdToWiegand(cardId, format.BitFormat, format.ParityMask);
            }
            using (var stream = new MemoryStream())
            {
                // The first byte of the payload is the message length in bits, which is why no
                // length above 255 can be sent.
                stream.WriteByte((byte)bitCount);
                stream.Write(wiegandData, 0, wiegandData.Length);
                // 0x19 is the command byte for sending a Wiegand message, the same value
                // SendWiegandData uses.
                SendData(wiegandConverter, 0x19, stream.ToArray());
            }
            return PassageResult.GrantedBadBio;
        }

        public static byte[] SendWiegandData(IWiegandConverter converter, int bitLength, byte[] wiegandData)
        {
            log.DebugFormat("Sleeping for {0} seconds.", converter.Delay);
            System.Threading.Thread.Sleep(converter.Delay * 1000);
            if (log.IsDebugEnabled)
            {
                log.DebugFormat("Sending Wiegand data to {0}: {1}", converter.Address, ToHexString(wiegandData));
            }
            using (var stream = new MemoryStream())
            {
                stream.WriteByte((byte)bitLength);
                stream.Write(wiegandData, 0, wiegandData.Length);
                return SendData(converter, 0x19, stream.ToArray());
            }
        }

        /// <summary>
        /// Opens a new TCP connection for every command. It sends one framed packet and returns the
        /// raw reply, decrypted when Encrypt is set. Errors are logged and rethrown.
        /// </summary>
        private static byte[] SendData(IWiegandConverter converter, byte command, byte[] data)
        {
            try
            {
                log.Debug("Connecting");
                using (var client = new TcpClient(converter.Address, converter.PortNumber))
                using (var stream = client.GetStream())
                {
                    log.Debug("Connected.");

                    var aes = new RijndaelManaged();
                    byte[] sendDataBytes;
                    using (var sendData = new MemoryStream())
                    {
                        sendData.WriteByte(0x00); // reserved
                        sendData.WriteByte(0x00); // reserved
                        sendData.WriteByte(0x00); // "length of packet"
                        sendData.WriteByte(0x00); // "length of packet"
                        sendData.WriteByte(0xF1); // sync
                        sendData.WriteByte(0x01); // protocol version
                        sendData.WriteByte(0xF1); // protocol version
                        sendData.WriteByte(0x06); // requesting an answer
                        sendData.WriteByte(0x00); // reserved
                        sendData.WriteByte(command);
                        sendData.Write(data, 0, data.Length);
                        sendData.WriteByte(0x00);
                        sendDataBytes = sendData.ToArray();
                        // Byte 3 holds the total length minus 3. Only the low byte is stored, so a
                        // packet over 258 bytes wraps around.
                        sendDataBytes[3] = (byte)(sendDataBytes.Length - 3);
                        int sum = 0;
                        foreach (byte b in sendDataBytes)
                            sum += b;
                        // The checksum is the low byte of the sum of every byte, with its own slot
                        // still zero when summed. For example, bytes summing to 0x1A3 store 0xA3.
                        sendDataBytes[sendDataBytes.Length - 1] = (byte)(sum % 256);
                        if (log.IsDebugEnabled)
                        {
                            log.DebugFormat("Sending: " + ToHexString(sendDataBytes));
                        }

                        if (converter.Encrypt)
                        {
// ReSharper disable once AssignNullToNotNullAttribute
                            byte[] key = new byte[converter.EncryptionKey.Length / 2];
                            for (int i = 0; i < converter.EncryptionKey.Length; i += 2)
                            {
                                key[i / 2] = byte.Parse(converter.EncryptionKey.Substring(i, 2),
                                    System.Globalization.NumberStyles.HexNumber);
                            }
                            aes.Key = key;
                            aes.Mode = CipherMode.CFB;
                            // The IV is freshly generated and is written in clear ahead of the
                            // ciphertext, so the receiver can decrypt. TransformFinalBlock with
                            // CFB and the default padding pads the data up to the block size.
                            var encrypted = aes.CreateEncryptor().TransformFinalBlock(sendDataBytes, 0, sendDataBytes.Length);
                            using (var encryptedStream = new MemoryStream())
                            {
                                encryptedStream.Write(aes.IV, 0, aes.IV.Length);
                                encryptedStream.Write(encrypted, 0, encrypted.Length);
                                sendDataBytes = encryptedStream.ToArray();
                            }
                            if (log.IsDebugEnabled)
                            {
                                log.DebugFormat("Encrypted: {0}", ToHexString(sendDataBytes));
                            }
                        }

                        // Use a dedicated thread to do network communication so that if
                        // the device is disconnected we can timeout properly rather
                        // than hanging
                        var waiter = new System.Threading.ManualResetEvent(false);
                        Exception commErr = null;
                        new System.Threading.Thread(() =>
                        {
                            try
                            {
                                stream.Write(sendDataBytes, 0, sendDataBytes.Length);
                            }
                            catch (Exception e)
                            {
                                log.ErrorFormat("Error during send: {0}", e.Message);
                                commErr = e;
                            }
                            finally
                            {
                                waiter.Set();
                            }
                        }).Start();

                        // The 5 second limit applies to each step. On timeout the worker thread
                        // keeps running until the stream is closed by the using block.
                        if (!waiter.WaitOne(5000, false))
                            throw new TimeoutException("Timeout during send");

                        if (commErr != null)
                            throw commErr;

                    }

                    using (var recvData = new MemoryStream())
                    {
                        // Use a dedicated thread to do network communication so that if
                        // the device is disconnected we can timeout properly rather
                        // than hanging.  We use a ManagedResetEvent to break early
                        // when the thread is done.
                        var waiter = new System.Threading.ManualResetEvent(false);
                        Exception commErr = null;
                        new System.Threading.Thread(() =>
                           {
                               // use the aes cryptographic container from the send operation
                               try
                               {
                                   if (converter.Encrypt)
                                   {
                                       // Reads the first 10 reply bytes, then adds one byte at a
                                       // time. Each attempt pads to a full block and decrypts it,
                                       // stopping once the plaintext starts with three zero bytes,
                                       // which are the reserved header bytes. The reply uses the
                                       // key and IV from this request.
                                       var iv = StreamRead(stream, 10);
                                       var ivStream = new MemoryStream();
                                       ivStream.Write(iv, 0, iv.Length);
                                       byte[] decrypted;
                                       while (true)
                                       {
                                           var decryptionAttempt = new MemoryStream();
                                           decryptionAttempt.Write(ivStream.ToArray(), 0, (int)ivStream.Length);
                                           var padding = (aes.BlockSize / CHAR_BITS) - ivStream.Length;
                                           for (int i = 0; i < padding; i++)
                                               decryptionAttempt.WriteByte((byte)padding);

                                           var decryptor = new CfbBlockCipher(new AesEngine(), aes.BlockSize);
                                           decryptor.Init
                                               (
                                                   false,
                                                   new ParametersWithIV(new KeyParameter(aes.Key), aes.IV)
                                               );
                                           decrypted = new byte[decryptionAttempt.Length];
                                           // Only one block is decrypted. The result holds the
                                           // padded block, so padding bytes reach the caller.
                                           decryptor.ProcessBlock(decryptionAttempt.ToArray(), 0, decrypted, 0);
                                           if (decrypted[0] == 0x00 && decrypted[1] == 0x00 && decrypted[2] == 0x00)
                                               break;
                                           ivStream.WriteByte(StreamRead(stream, 1)[0]);
                                       }
                                       recvData.Write(decrypted, 0, decrypted.Length);
                                   }
                                   else
                                   {
                                       var header = StreamRead(stream, 4);
                                       recvData.Write(header, 0, header.Length);
                                       // read the remaining packet (minus one since we already read the first byte above)
                                       var payload = StreamRead(stream, header[3] - 1);
                                       recvData.Write(payload, 0, payload.Length);
                                   }
                               }
                               catch (Exception e)
                               {
                                   log.ErrorFormat("Error during receive: {0}", e.Message);
                                   commErr = e;
                               }
                               finally
                               {
                                   waiter.Set();
                               }
                           }).Start();

                        // the thread completes when the data is received or the 
                        // thread timed out trying to receive
                        if (!waiter.WaitOne(5000, false))
                            throw new TimeoutException("Timeout during receive");

                        if (commErr != null)
                            throw commErr;

                        var ret = recvData.ToArray();
                        if (log.IsDebugEnabled)
                        {
                            log.DebugFormat("Received: " + ToHexString(ret));
                        }
                        return ret;
                    }
                }
            }
            catch (Exception e)
            {
                log.ErrorFormat("Error during door control communication: {0}", e.Message);
                throw;
            }
        }

        /// <summary>
        /// Stops early if the stream ends, and the unfilled tail of the buffer then stays zero, so
        /// callers can't tell a short read from zero data.
        /// </summary>
        private static byte[] StreamRead(Stream stream, int length)
        {
            var buffer = new byte[length];
            var totalBytesRead = 0;
            var remaining = buffer.Length;
            do
            {
                var bytesRead = stream.Read(buffer, totalBytesRead, remaining);
                if (bytesRead == 0) break;
                totalBytesRead += bytesRead;
                remaining -= bytesRead;
            } while (remaining > 0);
            return buffer;
        }

        private static string ToHexString(ICollection<byte> data)
        {
            var sb = new StringBuilder(data.Count * 3);
            foreach (var b in data)
            {
                sb.Append(string.Format("{0:X2}:", b));
            }
            // Drops the trailing colon. Empty input gives an empty string.
            return sb.Length <= 0 ? "" : sb.ToString(0, sb.Length - 1);
        }

	    //
        //    Round up a number of bits to the nearest power-of-2 boundary
        //    (assumes that `multiple' is a power of 2)
        //
        private static int RoundUp(int val, int multiple)
        {
            // The value is cast to Int16 first. For example, RoundUp(26, 8) gives 32.
            return (multiple - 1 + (Int16)val) & ~(multiple - 1);
        }

        //
        // Copy (at most 32) bits of an unsigned int to a BitArray;
        // most-significant bit is first, down to least-significant bit,
        // so that (for example) 0xA can fit into 4 bits ("1010"), not 32+.
        //
        private static void CopyUIntToBitArray(uint source, int count, BitArray target, int pos)
        {
            /* clip count at maximum size of unsigned int (in bits): */
            if (count > 32) count = 32;

            // Bits are written from pos to pos+count-1, with the last bit as the least
            // significant.
            if (pos < 0 || pos + count - 1 > target.Length)
                throw new Exception(String.Format("Can't copy {0} bits into bit array target at position {1}", count, pos));

            /* clip off unwanted high bits in source: */
            source = source & bitmasks[count];

            int end = pos + count - 1;
            // k counts from the LSB, which goes into the highest index. 1 << k is an int, so k =
            // 31 still tests the top bit through the conversion to uint.
            for (int i = end, j = pos, k = 0; i >= j; --i, ++k)
            {
                target[i] = (source & (1 << k)) != 0;
            }
        }

        //
        //    Copy the bits of a BitArray into a byte array

        private static byte[] SerializeBits(BitArray bitArray)
        {
            // all the SIO commands require full bytes
            byte[] bytes = new byte[RoundUp(bitArray.Length, CHAR_BITS) / CHAR_BITS];

            //
            // These padding bits are irrelevant as long as they don't trip the
            // SIO hardware's format checking.
            //

            for (int i = 0, j = 0; i < bitArray.Length; i += 8)
            {
                bytes[j] = (byte)0x00;
                for (int k = 0; i + k < bitArray.Length && k < 8; k++)
                    bytes[j] |= (byte)(bitArray[i + k] ? 1 << (7 - k) : 0x00);
                j++;
            }
            return bytes;
        }
        
        private static string ShowBits(IEnumerable bitArray)
        {
            var s = new StringBuilder();
            foreach (bool b in bitArray)
                s.Append(b ? '1' : '0');
            return s.ToString();
        }

        /* Convert an array of ASCII digits to an array of packed BCD      */
        /* digits. If lsb is true then the bits within the nibble will be  */
        /* reversed since the low nibble is sometimes transmitted first.   */
        static byte[] ToBcdBytes(byte[] digits, bool lsb)
        {
            var n = digits.Length;

            // An odd digit count loses its last digit's nibble, because that nibble would go past
            // the end of the array.
            byte[] dig = new byte[n / 2];

            for (int i = 0, bytes = 0; i < n; i++)
            {

                /* High and low nibbles produced */
                byte bcd;

                if (lsb)
                {
                    bcd = (byte)(
                      ((digits[i] & 1) << 3) | // 1000  
                      ((digits[i] & 2) << 1) | // 0100
                      ((digits[i] & 4) >> 1) | // 0010
                      ((digits[i] & 8) >> 3)); // 0001
				}
                else
                    bcd = digits[i];

                switch (i & 1)
                {
                    case 0:
                        // even
                        dig[bytes] |= (byte)(bcd << 4);
                        break;
                    case 1:
                        // odd
                        dig[bytes] |= (byte)(bcd & 0x0F);
                        bytes++;
                        break;
                }
            }

            return dig;
        }

        //
        //    Convert a string of digits to a packed-BCD hex array.
        //
        private static byte[] ToBcdBytes(string digitString, bool lsb)
        {
            return ToBcdBytes(new ASCIIEncoding().GetBytes(digitString), lsb);
        }

        /* Create a new bit array that is newLength in width. Copy the       */
        /* original bit array into the new bit array. If newLength is larger */
        /* than the original, pad the remaining "blank" msb bits with zeros. */
        private static BitArray CopyBits(BitArray source, int newLength)
        {
            /* Ensure the new bit array is larger to accommodate the copy: */
            if (source.Count > newLength)
                // Note:  If the original is bigger than the target, this is a bug in the calling client.
                throw new Exception(String.Format("Source length ({0}) is greater than target length ({1})", source.Length, newLength));

            BitArray target = new BitArray(newLength);

            /* Pad with zeros, filling "blank" msb bits: */
            int i;
            // The zero padding goes at the low indices, the front, so the original bits end up
            // right-aligned.
            int pad = target.Length - source.Length;
            for (i = 0; i < pad; ++i)
                target[i] = false; /* pad with zeros "0" */

            /* Copy the original msb's which were overwritten by the pad bits: */
            for (int j = 0; i < target.Length; ++i, ++j)
                target[i] = source[j];

            return target;
        }
        //
        //    Set the parity bit at targetpos for the given region of the data.
        //
        private static void SetParity(Parity parity, BitArray data, int sourcepos, int count, int targetpos)
        {
            int sumbits = 0;   /* number of 1 bits in the data */
            int endPos = sourcepos + count - 1;        /* end of parity region */
            int startPos = sourcepos;                  /* start of parity region  */
            if (endPos < 0 || endPos > data.Length)
                throw new Exception(String.Format("Can't copy {0} bits into bit array target at position {1}", count, endPos));
            // Counts the set bits from sourcepos through sourcepos+count-1. A count of 0 counts
            // nothing, so the parity bit then gets its value from the parity kind alone.
            for (int i = endPos; i >= startPos; i--)
                sumbits += data[i] ? 1 : 0;
            
            if ((sumbits % 2) != 0) /* odd */
            {
                // With an odd number of ones, an odd-parity bit is 0 and an even-parity bit is 1.
                // The reverse holds when the count is even.
                data[targetpos] = (parity == Parity.Odd) ? false : true;
            }
            else /* even */
            {
                data[targetpos] = parity == Parity.Odd;
            }
        }

        private static string TwicCredentialNumber(string fascn)
        {
            // The digit at index 15 selects a fixed offset that is added to the first character of
            // the 6-digit credential (indices 8 to 13).
            int id = Int32.Parse(fascn.Substring(15, 1)); // TWIC ID Number
            char[] cred = fascn.Substring(8, 6).ToCharArray();
            int c0 = cred[0];
            switch (id)
            {
                case 2: cred[0] = (char)(2 + c0); break;   //   +2 for 1-9
                case 3: cred[0] = (char)(4 + c0); break;   //   +4 for 2-9
                case 4: cred[0] = (char)(6 + c0); break;   //   +6 for 3-9
                case 1: break;                             //   no change
                default: cred[0] = (char)(8 + c0); break;   //   +8 for 4-9
            }
            return new string(cred);
        }

        private static void ValidateFascnFormat(string fascn)
        {
            if (fascn.Length != 32)
                throw new Exception(String.Format("FASC-N {0} is not 32 characters long", fascn));
            // Together with the length check, this means exactly 32 ASCII digits.
            if (!Regex.IsMatch(fascn, @"^\d+$"))
                throw new Exception(String.Format("FASC-N {0} is incompatible", fascn));
        }

        private static void ValidateGuidFormat(string guid)
        {
            if (!Regex.IsMatch(guid, @"[a-fA-F0-9]{32}"))
                throw new Exception(String.Format("GUID {0} is not valid", guid));
        }

        public static byte[] Fascn48BitTsa(string fascn)
        {
            return Fascn48Bit(fascn, true);
        }

        public static byte[] Fascn48BitGsa(string fascn)
        {
            return Fascn48Bit(fascn, false);
        }

        private static byte[] Fascn48Bit(string fascn, bool twic)
        {
            ValidateFascnFormat(fascn);
            var cardData = new BitArray(48);
            using (var r = new MemoryStream())
            {
                var zero = BitConverter.GetBytes((ulong)0x00);
                // 25 zero bytes come before the 6 data bytes, giving 31 bytes in total.
                r.Write(zero, 0, 8);
                r.Write(zero, 0, 8);
                r.Write(zero, 0, 8);
                r.Write(zero, 0, 1);

                // The fields are 14, 14 and 20 bits, read from FASC-N digits 0-3, 4-7 and 8-13.
                // They fill all 48 bits with no parity.
                CopyUIntToBitArray(UInt32.Parse(fascn.Substring(0, 4)), 14, cardData, 0);
                CopyUIntToBitArray(UInt32.Parse(fascn.Substring(4, 4)), 14, cardData, 14);
                CopyUIntToBitArray(twic ? UInt32.Parse(TwicCredentialNumber(fascn)) : UInt32.Parse(fascn.Substring(8, 6)), 20, cardData, 28);
                if (log.IsDebugEnabled) log.Debug(ShowBits(cardData));

                var bytes = SerializeBits(cardData);
                r.Write(bytes, 0, bytes.Length);
                return r.ToArray();
            }

        }

        // Format has right-most bit in rightmost position, leftmost bit left most
        public static byte[] Fascn64Bit(string fascn, bool lsb)
        {
            ValidateFascnFormat(fascn);

            using (var r = new MemoryStream())
            {
                var zero = BitConverter.GetBytes((ulong)0x00);
                r.Write(zero, 0, 8);
                r.Write(zero, 0, 8);
                // 23 zero bytes come before 8 BCD bytes from FASC-N digits 0-15, giving 31 bytes
                // in total.
                r.Write(zero, 0, 7);
                var buf = ToBcdBytes(fascn.Substring(0, 4), lsb);
                r.Write(buf, 0, 2);
                buf = ToBcdBytes(fascn.Substring(4, 4), lsb);
                r.Write(buf, 0, 2);
                buf = ToBcdBytes(fascn.Substring(8, 6), lsb);
                r.Write(buf, 0, 3);
                buf = ToBcdBytes(fascn.Substring(14, 1) + fascn.Substring(15, 1), lsb);
                r.Write(buf, 0, 1);

                return r.ToArray();
            }
        }

        public static byte[] Fascn75BitTsa(string fascn, string expirationDate)
        {
            return Fascn75Bit(fascn, expirationDate, true);
        }

        public static byte[] Fascn75BitGsa(string fascn, string expirationDate)
        {
            return Fascn75Bit(fascn, expirationDate, false);
        }

        private static byte[] Fascn75Bit(string fascn, string expirationDate, bool twic)
        {

            ValidateFascnFormat(fascn);
            // The array is 80 bits wide. The data runs from bit 5 to bit 79 (75 bits), and bits
            // 0-4 stay zero.
            BitArray b = new BitArray(80);

            using (var r = new MemoryStream())
            {
                var zero = BitConverter.GetBytes((ulong)0x00);
                r.Write(zero, 0, 8);
                r.Write(zero, 0, 8);
                r.Write(zero, 0, 5);

                CopyUIntToBitArray(UInt32.Parse(fascn.Substring(0, 4)), 14, b, 6);
                CopyUIntToBitArray(UInt32.Parse(fascn.Substring(4, 4)), 14, b, 20);
                CopyUIntToBitArray(twic ? UInt32.Parse(TwicCredentialNumber(fascn)) : UInt32.Parse(fascn.Substring(8, 6)), 20, b, 34);
                CopyUIntToBitArray(UInt32.Parse(expirationDate), 25, b, 54);
    
                // Even parity covers bits 6-42 and goes in bit 5. Odd parity covers bits 43-78 and
                // goes in bit 79.
                SetParity(Parity.Even, b, 6, 37, 5);
                SetParity(Parity.Odd, b, 43, 36, 79);
                if (log.IsDebugEnabled) log.Debug(ShowBits(b));

                var bytes = SerializeBits(b);
                r.Write(bytes, 0, bytes.Length);
                return r.ToArray();
            }
        }

        public static byte[] Guid128Bit(string formattedGuid)
        {
            var formatted = formattedGuid.Replace("-", "");
            ValidateGuidFormat(formatted);

            var guid = new byte[formatted.Length/2];
            for (int i = 0; i < guid.Length; i++)
                guid[i] = Convert.ToByte(formatted.Substring(i*2, 2), 16);

            using (var r = new MemoryStream())
            {
                var zero = BitConverter.GetBytes((ulong)0x00);
                r.Write(zero, 0, 8);
                // 15 zero bytes come before the 16 GUID bytes, giving 31 bytes in total.
                r.Write(zero, 0, 7);
                r.Write(guid, 0, 16);
                return r.ToArray();
            }
        }

        private static byte[] Fascn200Bit(string fascn)
        {
            ValidateFascnFormat(fascn);

            using (var r = new MemoryStream())
            {
                var zero = BitConverter.GetBytes((ulong)0x00);
                var barcode = new FascnParser().ConvertToBytes(fascn);
                // 6 zero bytes come before the 25-byte encoded FASC-N, giving 31 bytes in total.
                r.Write(zero, 0, 6);
                r.Write(barcode, 0, 25);

                return r.ToArray();
            }
        }

        //
        //   Builds an array of bytes (in Wiegand bitstream format) 
        //   from a facility code and a card ID
        //
        private static byte[] CardIdToWiegand(string cardId, string bitFormat, string parityMask)
        {
            // The format reads as up to three leading P's, then S runs for site bits, C runs for
            // card bits, and an optional trailing P. The positions come from the first S and the
            // first C.
            Match formatMatch = Regex.Match(bitFormat, @"^(?<pe>P)?(?<p2>P)?(?<p3>P)?(?<site>S+)(?<card>C+)(?<po>P)?$");
            var site = formatMatch.Groups["site"].Value.ToCharArray();
            var card = formatMatch.Groups["card"].Value.ToCharArray();
            int pe = parityMask.IndexOf('e');
            int e = pe >= 0 ? pe : 0;
            int po = parityMask.IndexOf('o');
            int o = po >= 0 ? po : parityMask.Length - 1;
            int iSite = bitFormat.IndexOf('S');
            int iCard = bitFormat.IndexOf('C');
            Match maskMatch = Regex.Match(parityMask, @"^[^EO]*(?<even>E+)?[^EO]*(?<odd>O+)?[^EO]*(?<even>E+)?[^EO]*$");
            var maskEven = maskMatch.Groups["even"].Value.ToCharArray();
            var maskOdd = maskMatch.Groups["odd"].Value.ToCharArray();
            int pEven = parityMask.IndexOf('E');
            int pOdd = parityMask.IndexOf('O');
            // The card ID is an optional [W<bits>] prefix, then an optional facility number
            // followed by one non-digit, then the card number.
            Match cardIdMatch = Regex.Match(cardId, @"^\s*(\[[wW](?<bits>\d+)\]\s*)?((?<fc>\d+)\D)?(?<cn>\d+)\s*$");
            // The group names are swapped here: from this point on, fc holds the card number and
            // cn holds the facility code.
            string fc = cardIdMatch.Groups["cn"].Value.Trim();
            string cn = cardIdMatch.Groups["fc"].Value.Trim();

            // Each field gets as many decimal digits as 2^bits has. For example, a 16-bit field
            // gets 5 digits, because 65536 has five.
            int nc = (card.Length != 0) ? (int)System.Math.Pow(2.0, (double)card.Length).ToString().Length : 0;
            int ns = (site.Length != 0) ? (int)System.Math.Pow(2.0, (double)site.Length).ToString().Length : 0;

            // Without a facility part, one digit string is split. Its leading zeros are removed,
            // it is padded to ns+nc digits, and the high digits become the facility code.
            if (cn.Length == 0)
            {
                var length = nc + ns;
                fc = fc.TrimStart(new[] {'0'}).PadLeft(length, '0');
                cn = fc.Substring(0, length - nc);
                fc = fc.Substring(length - nc);
            }

            fc = fc.PadLeft(nc, '0');
            cn = cn.PadLeft(ns, '0');

            // This counts the zero bytes placed ahead of the message. For example, 26 bits round
            // up to 32, and (248-32)/8 gives 27 bytes.
            int pad = (SIO_BUFBITS - RoundUp(bitFormat.Length, CHAR_BITS)) / CHAR_BITS;
            var iBits = new BitArray(bitFormat.Length);
            CopyUIntToBitArray(uint.Parse(cn), site.Length, iBits, iSite);
            CopyUIntToBitArray(uint.Parse(fc), card.Length, iBits, iCard);
            SetParity(Parity.Even, iBits, pEven, maskEven.Length, e);
            SetParity(Parity.Odd, iBits, pOdd, maskOdd.Length, o);
            BitArray unpaddedBits = CopyBits(iBits, RoundUp(bitFormat.Length, CHAR_BITS));
            log.Debug("Card ID as Wiegand message: " + ShowBits(unpaddedBits));
            byte[] unpaddedBytes = SerializeBits(unpaddedBits); /* convert from BitArray to byte array */
            var iBytes = new byte[pad];

            using (var r = new MemoryStream())
            {
                r.Write(iBytes, 0, pad);
                r.Write(unpaddedBytes, 0, unpaddedBytes.Length);
                return r.ToArray();
            }
        }
    }
}
