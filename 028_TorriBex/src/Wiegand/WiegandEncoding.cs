/*
 * How a field section's value is encoded; Decimal also uses DigitOrder.
 */
namespace TorriBex.Wiegand {
    public enum WiegandEncoding : int {
        Binary = 0x01,
        Decimal = 0x02
    }
}
