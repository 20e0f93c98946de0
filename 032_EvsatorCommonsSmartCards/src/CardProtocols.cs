/*
 * Protocols for connecting to a card. Because they are flags, Tx equals T0 | T1 (1 | 2 = 3).
 */
namespace Evsator.Commons.SmartCards
{
    using System;

    [Flags]
    public enum CardProtocols : uint
    {
        Default = 0x80000000,
        Optimal = 0,
        Raw = 0x10000,
        T0 = 1,
        T1 = 2,
        Tx = 3,
        /// <summary>
        /// Shares the value 0 with Optimal.
        /// </summary>
        Undefined = 0
    }
}
