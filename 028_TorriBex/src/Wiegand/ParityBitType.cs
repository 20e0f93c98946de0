/*
 * Chooses odd or even parity for sections whose type is Parity.
 */
namespace TorriBex.Wiegand {
    public enum ParityBitType : int {
        Odd = 0x00,
        Even = 0x01
    }
}
