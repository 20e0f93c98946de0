/*
 * A PC/SC reader that only passes its reader name on to the base class.
 */
namespace TorriBex.SmartCard.Reader.InId
{
    public class InIdReader : PCSC.PCSCReader
    {
        public InIdReader(string readerName) : base(readerName) { }
    }
}
