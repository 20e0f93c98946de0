namespace TorriBex.Wiegand
{
    /// <summary>
    /// Order of the bits of a field value.
    /// </summary>
    public enum BitOrder
    {
        MSBFirst,
        LSBFirst,
    }

    /// <summary>
    /// Order of the digits of a decimal encoded field.
    /// </summary>
    public enum DigitOrder
    {
        MostSignificantFirst,
        LeastSignificantFirst,
    }

    /// <summary>
    /// A bit position that a parity section covers.
    /// </summary>
    public interface IWiegandRunBit
    {
        int Index { get; }
    }
}

namespace TorriBex.Biometric.Wiegand
{
    using TorriBex.Wiegand;

    /// <summary>
    /// A parity bit is even parity over its run; reverse parity is odd parity.
    /// </summary>
    public static class BitType
    {
        public const ParityBitType ReverseParity = ParityBitType.Odd;
    }
}
