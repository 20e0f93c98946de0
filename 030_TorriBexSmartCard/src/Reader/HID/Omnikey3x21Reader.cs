/*
 * Drives the display and keypad of a PIN-pad contact reader through native scardspen.dll calls, on
 * top of the contact-reader base class. Open shows a fixed two-line banner. GetPIN powers on a
 * present card if needed, shows a prompt, reads keys one at a time through GetKey and echoes one
 * asterisk per digit; a finally block then restores the banner and the power state. WriteMessage
 * and GetKey use the card-handle native call when a card is connected, and otherwise the no-card
 * variant, which takes the resource-manager context and the ASCII reader name.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using TorriBex.SmartCard.Properties;
using TorriBex.SmartCard.Reader.PCSC;

namespace TorriBex.SmartCard.Reader.HID
{
    /// <summary>
    /// OMNIKEY 3x21 SmartCard Reader
    /// </summary>
    public class Omnikey3x21Reader : OmnikeyContactReader
    {
        [DllImport("scardspen.dll")]
        private static extern int SCardSPEVerifyPin(IntPtr handle, byte[] sendBuffer, int sendBufferLength, byte[] responseBuffer, ref int responseBufferLength);
        [DllImport("scardspen.dll")]
        private static extern int SCardGetKeyWithoutCard(IntPtr context, byte[] readerName, short timeout, byte displayMode, byte x, byte y, ref byte key);
        [DllImport("scardspen.dll")]
        private static extern int SCardGetKey(IntPtr handle, short timeout, byte displayMode, byte x, byte y, ref byte key);
        [DllImport("scardspen.dll")]
        private static extern int SCardWriteDisplayNoCard(IntPtr context, byte[] readerName, byte x, byte y, byte[] message, int messageLength);
        [DllImport("scardspen.dll")]
        private static extern int SCardWriteDisplay(IntPtr handle, short rfu, byte x, byte y, byte[] message, int messageLength);

        /// <summary>
        /// Two rows of exactly 16 characters split by a newline, the same layout WriteMessage pads
        /// every message to.
        /// </summary>
        public const string StandardMessage = "      HID       \n  OMNIKEY 3821  ";

        /// <summary>
        /// OMNIKEY 3x21 SmartCard Reader constructor
        /// </summary>
        public Omnikey3x21Reader()
        {
        }

        /// <summary>
        /// OMNIKEY 3x21 SmartCard Reader constructor
        /// </summary>
        public Omnikey3x21Reader(string readerName)
            : base(readerName)
        {
        }

        public override void Open()
        {
            base.Open();

            // The empty catch swallows any display failure, so Open still succeeds once the base
            // connection is open.
            try
            {
                WriteMessage(StandardMessage, 0, 0);
            }
            catch { }
        }

        public void VerifyPIN(byte timeout)
        {
            // The block built below is the ISO 7816-4 VERIFY header (CLA 00, INS 20, P1 00, P2 80)
            // with Lc 8 and eight 0xFF data bytes. It is followed by a parameter block whose last
            // byte is fixed at 0x3C.
            List<byte> command = new List<byte>();

            command.Add(0x52); command.Add(0x0F);  //Command type
            command.Add(0x01); command.Add(0x06);  //Command ID

            //Verify Secure PIN Command
            command.AddRange(new byte[] { 0x00, 0x20, 0x00, 0x80, 0x08, 0xFF, 0xFF, 0xFF, 0xFF, 0xFF, 0xFF, 0xFF, 0xFF });

            //Verify Secure PIN Command Parameters
            command.AddRange(new byte[] { 0x80, 0x01, /*timeout*/ 0x3C });

            byte[] response = new byte[0x1000];
            int responseLength = 0x1000;

            // The native int status is reinterpreted through uint, so codes in the 0x80100000
            // range, which are negative as int, map onto ScardError values. Only this status is
            // checked; the response buffer is never read.
            var result = (Omnikey3x21Reader.ScardError)(uint)SCardSPEVerifyPin(CardHandle, command.ToArray(), command.Count, response, ref  responseLength);

            if (result != ScardError.SCARD_S_SUCCESS)
            {
                throw new PCSCException("SCardSPEVerifyPin error.", result);
            }
        }

        public string GetPIN(string message, int timeout)
        {
            bool enterPressed = false;

            string pin = String.Empty;

            ScardError result = default(ScardError);

            bool reconnect = false;

            // With a card inserted but not connected, powering it on makes WriteMessage and GetKey
            // use the card-handle calls. The reconnect flag tells the finally block to power the
            // card off again.
            if (CardPresent() && CardHandle == IntPtr.Zero)
            {
                PowerOnCard();

                reconnect = true;
            }

            try
            {
                result = WriteMessage(message, 0, 0);

                if (result != ScardError.SCARD_S_SUCCESS)
                {
                    throw new PCSCException(Resource.SCardTransmitException, result);
                }

                while (!enterPressed)
                {
                    byte key;

                    // The seconds argument becomes milliseconds here, e.g. 30 becomes 30000.
                    result = GetKey(timeout * 1000, out key);

                    if (result != ScardError.SCARD_S_SUCCESS)
                    {
                        throw new PCSCException(Resource.SCardTransmitException, result);
                    }

                    // A digit is appended, 13 ends entry, 8 removes the last digit if there is
                    // one, 27 aborts with an exception, and 0 raises TimeoutException. Any other
                    // code changes nothing but still triggers a redraw.
                    if (key >= '0' && key <= '9')
                    {
                        pin += (char)key;
                    }
                    else if (key == 13)
                    {
                        enterPressed = true;
                    }
                    else if (key == 8)
                    {
                        if (pin.Length > 0)
                            pin = pin.Substring(0, pin.Length - 1);
                    }
                    else if (key == 27)
                    {
                        throw new Exception();
                    }
                    else if (key == 0)
                    {
                        throw new TimeoutException();
                    }

                    // The echo shows only the length, e.g. "123" is drawn as "***"; the status of
                    // this write is not checked.
                    string stars = string.Empty;

                    for (int i = 0; i < pin.Length; i++)
                        stars += '*';

                    result = WriteMessage(stars, 0, 0);
                }
            }
            finally
            {
                // Runs after Enter, Escape, a timeout or a native error alike, so the banner
                // always returns and a card powered on above is powered off.
                result = WriteMessage(StandardMessage, 0, 0);

                if (reconnect)
                {
                    PowerOffCard();
                }
            }

            return pin;
        }

        private ScardError WriteMessage(string message, int x, int y)
        {
            ScardError result = ScardError.SCARD_S_SUCCESS;

            string row0 = string.Empty;
            string row1 = string.Empty;

            // Split always yields at least one element. Only the first two rows are used and any
            // further rows are dropped.
            string[] rows = message.Split(new char[] { '\n' });

            if (rows.Length > 0)
            {
                row0 = rows[0];
            }

            if (rows.Length > 1)
            {
                row1 = rows[1];
            }

            // Each row is left-aligned and padded to 16 characters but not cut short. For example,
            // "PIN?" becomes "PIN?" plus 12 spaces, a newline and 16 spaces, 33 characters in all.
            string newMessage = string.Format("{0,-16}", row0) + '\n' + string.Format("{0,-16}", row1);

            if (CardHandle != IntPtr.Zero)
            {
                // ASCII encoding yields one byte per character, so newMessage.Length matches the
                // number of bytes passed.
                result = (ScardError)(uint)SCardWriteDisplay(CardHandle, 0, (byte)x, (byte)y, Encoding.ASCII.GetBytes(newMessage), newMessage.Length);
            }
            else
            {
                var name = Encoding.ASCII.GetBytes(Name);

                result = (ScardError)(uint)SCardWriteDisplayNoCard(ResourceManagerHandle, name, (byte)x, (byte)y, Encoding.ASCII.GetBytes(newMessage), newMessage.Length);
            }

            return result;
        }

        private ScardError GetKey(int timeout, out byte key)
        {
            var result = ScardError.SCARD_S_SUCCESS;

            // Preset to 0, the value GetPIN treats as a timeout.
            key = 0;

            if (CardHandle != IntPtr.Zero)
            {
                // Display mode 0x2 and position 0, 0 are passed, and the millisecond timeout is
                // narrowed to short.
                result = (ScardError)(uint)SCardGetKey(CardHandle, (short)timeout, 0x2, 0, 0, ref key);
            }
            else
            {
                var name = Encoding.ASCII.GetBytes(Name);

                result = (ScardError)(uint)SCardGetKeyWithoutCard(ResourceManagerHandle, name, (short)timeout, 0x2, 0, 0, ref key);
            }

            return result;
        }
    }
}
