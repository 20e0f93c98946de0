/*
 * A PC/SC reader that detects a card by trying to power it on.
 */
namespace TorriBex.SmartCard.Reader.PCSC
{
    public class PCSCReaderContactless : PCSCReader
    {
        public PCSCReaderContactless()
            : base()
        {
        }

        public PCSCReaderContactless(string readerName) : base(readerName) { }

        /// <summary>
        /// Returns true if PowerOnCard returns, and false if it throws any exception; the exception
        /// itself is dropped.
        /// </summary>
        public override bool CardPresent()
        {
            try
            {
                base.PowerOnCard();
                return true;
            }
            catch { }
            return false;
        }
    }
}
