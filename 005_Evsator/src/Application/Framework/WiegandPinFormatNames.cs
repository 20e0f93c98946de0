/*
 * Maps WiegandPINFormat values to display names through the Names dictionary, and maps names back
 * by a case-insensitive search of its values. NameParse throws FormatException for an unknown
 * name, the overload with a default returns that default, and TryNameParse reports failure.
 */
using System;
using System.Collections.Generic;
using Evsator.Application.Framework.Source;

namespace Evsator.Application.Framework
{
    public class WiegandPinFormatNames
    {
        /// <summary>
        /// The field is public and assignable, so lookups use whatever dictionary it holds at the
        /// time of each call.
        /// </summary>
        public static Dictionary<WiegandPINFormat, string> Names = new Dictionary<WiegandPINFormat, string>()
        {
            {WiegandPINFormat.DoradoFormat, "Dorado (8-bit)" },
            {WiegandPINFormat.TornerioStandard, "Standard (4-bit)" }
        };

        public static WiegandPINFormat NameParse(string parseName)
        {
            foreach (var format in Names)
            {
                if (string.Equals(format.Value, parseName, StringComparison.OrdinalIgnoreCase))
                {
                    return format.Key;
                }
            }
            throw new FormatException("Unknown name " + parseName);
        }
        public static WiegandPINFormat NameParse(string parseName, WiegandPINFormat parseDefaultValue)
        {
            WiegandPINFormat result;
            return TryNameParse(parseName, out result) ? result : parseDefaultValue;
        }
        public static string ToName(WiegandPINFormat value)
        {
            return Names.ContainsKey(value) ? Names[value] : string.Empty;
        }
        /// <summary>
        /// Returns the first entry whose name matches, so "standard (4-BIT)" gives
        /// TornerioStandard. On failure parseValue is default(WiegandPINFormat).
        /// </summary>
        public static bool TryNameParse(string parseName, out WiegandPINFormat parseValue)
        {
            foreach (var format in Names)
            {
                if (string.Equals(format.Value, parseName, StringComparison.OrdinalIgnoreCase))
                {
                    parseValue = format.Key;
                    return true;
                }
            }
            parseValue = default(WiegandPINFormat);
            return false;
        }
    }
}
