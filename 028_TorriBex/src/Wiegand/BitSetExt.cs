using System;
using System.Collections.Generic;
using System.Linq;

namespace TorriBex.Wiegand
{
    public static class BitSetExt
    {
        /// <summary>
        /// Builds a new set with the bits in reverse order; the source is enumerated twice, once to
        /// count and once to copy.
        /// </summary>
        public static BitSet Reverse(this IEnumerable<Bit> original)
        {
            int count = original.Count();
            BitSet result = new BitSet(count);
            int dest = count - 1;
            foreach (var bit in original)
            {
                result.Set(dest, bit);
                dest--;
            }

            return result;
        }
    }
}
