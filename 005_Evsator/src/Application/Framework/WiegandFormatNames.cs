/*
 * Maps Wiegand format numbers to display names; each number is the name's position in the
 * read-only Names list, so inserting or reordering names changes every later number. Lookups
 * ignore case. The throwing NameParse rejects unknown names with FormatException, while
 * TryNameParse and the overload with a default do not.
 */
using System;
using System.Collections.Generic;

namespace Evsator.Application.Framework
{
    public static class WiegandFormatNames
    {
        #region NAME LOOKUP
        public static readonly IList<string> Names = new List<string>() { "48-bit GSA", "48-bit TSA", "64-bit BCD LSB", "64-bit BCD MSB", "75-bit GSA", "75-bit TSA", "200-bit", "128-bit UUID", "56-bit", "128-bit BCD MSB", "64-bit PIV-I (16-bit clock-seq) + 48-bit node", "56-bit PIV-I (8-bit clock-seq) + 48-bit node" }.AsReadOnly();
        public static int NameParse(string parseName)
        {
            for (int ix = 0; ix < Names.Count; ix++)
            {
                if (string.Equals(Names[ix], parseName, StringComparison.OrdinalIgnoreCase))
                {
                    return ix;
                }
            }
            throw new FormatException("Unknown name " + parseName);
        }
        public static int NameParse(string parseName, int parseDefaultValue)
        {
            int parseValue;
            return TryNameParse(parseName, out parseValue) ? parseValue : parseDefaultValue;
        }
        /// <summary>
        /// Numbers outside the list, such as 12 or -1, give an empty string.
        /// </summary>
        public static string ToName(int value)
        {
            return (value >= 0 && value < Names.Count) ? Names[value] : string.Empty;
        }
        /// <summary>
        /// Stops at the first match, so "48-BIT TSA" yields 1; an unknown name yields -1 and false.
        /// </summary>
        public static bool TryNameParse(string parseName, out int parseValue)
        {
            parseValue = -1;
            for (int ix = 0; ix < Names.Count && parseValue < 0; ix++)
                if (string.Equals(Names[ix], parseName, StringComparison.OrdinalIgnoreCase))
                    parseValue = ix;
            return (parseValue >= 0 && parseValue < Names.Count);
        }
        #endregion
    }
}
