/*
 * Reader interface kinds stored as single bytes, each one a distinct bit.
 */
namespace Evsator.Commons.SmartCards.Interop
{
    internal enum SCardReaderTypes : byte
    {
        SCARD_READER_TYPE_SERIAL = 0x01,
        SCARD_READER_TYPE_PARALELL = 0x02,
        SCARD_READER_TYPE_KEYBOARD = 0x04,
        SCARD_READER_TYPE_SCSI = 0x08,
        SCARD_READER_TYPE_IDE = 0x10,
        SCARD_READER_TYPE_USB = 0x20,
        SCARD_READER_TYPE_PCMCIA = 0x40,
        /// <summary>
        /// 0xF0 covers the IDE, USB and PCMCIA bits plus 0x80, and the enum is not marked [Flags].
        /// </summary>
        SCARD_READER_TYPE_VENDOR = 0xF0,
    }
}
