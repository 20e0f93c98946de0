/*
 * Names a section's role; its explicit integer values skip numbers.
 */
namespace TorriBex.Wiegand {
    public enum SectionType : int {
        Field = 0x01,
        Parity = 0x04,
        Checksum = 0x05,
        Constant = 0x07
    }
}
