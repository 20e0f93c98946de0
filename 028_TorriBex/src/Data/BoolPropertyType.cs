using System;
using System.Globalization;
using System.Linq;
using System.Text.RegularExpressions;

namespace TorriBex.Data
{
    /// <summary>
    /// Represents <see cref="DevicePropertyType"/> of <c>Boolean</c> value.
    /// </summary>
    public class BoolPropertyType : DevicePropertyType
    {
        /// <summary> Specifies how boolean values are represented </summary>
        public enum BooleanEncoding
        {
            /// <summary> Booleans are encoded as "Y"/"N" </summary>
            Short,

            /// <summary> Booleans are encoded as "TRUE"/"FALSE" </summary>
            Long,

            /// <summary> Booleans are encoded as "1"/"0" </summary>
            Numeric
        }

        /// <summary>
        /// Used by the parameterless constructor and by Parse when no format is given, so "Bool"
        /// means TRUE/FALSE output.
        /// </summary>
        private const BooleanEncoding DefaultEncoding = BooleanEncoding.Long;
        private static Regex ParseRegex;
        private BooleanEncoding booleanEncoding;

        /// <summary>
        /// Gets how the <see cref="bool"/> value will be encoded to a string.
        /// </summary>
        /// <value>A value of type <see cref="BooleanEncoding"/>.</value>
        public BooleanEncoding PreferedEncoding
        {
            get
            {
                return this.booleanEncoding;
            }
        }

        /// <summary>
        /// Initializes a new instance of <see cref="BoolPropertyType"/>.
        /// </summary>
        /// <param name="preferedEncoding">The preferred boolean encoding.</param>
        public BoolPropertyType(BooleanEncoding preferedEncoding)
            : base(typeof(bool?))
        {
            this.booleanEncoding = preferedEncoding;
        }

        /// <summary>
        /// Initializes a new instance of <see cref="BoolPropertyType"/>.
        /// </summary>
        public BoolPropertyType()
            : this(DefaultEncoding)
        {
        }

        /// <summary>
        /// Converts the string representation of an <see cref="BoolPropertyType"/> to its <see cref="BoolPropertyType"/> format.
        /// </summary>
        /// <param name="typeString">The string representation.</param>
        /// <returns>The <see cref="BoolPropertyType"/> object.</returns>
        public static new BoolPropertyType Parse(string typeString)
        {
            if (typeString == null)
            {
                throw new ArgumentNullException("typeString");
            }

            // Built lazily on first use; there is no lock, so two threads may each build one, and
            // whichever is assigned last is kept.
            if (ParseRegex == null)
            {
                ParseRegex = new Regex(
                                @"^\s*bool(?:\s*\(\s*(?<Format>(?:\x23|numeric|short|long))?\s*\))?\s*$",
                                RegexOptions.Compiled
                                | RegexOptions.CultureInvariant
                                | RegexOptions.IgnoreCase);
            }

            var match = ParseRegex.Match(typeString);
            if (!match.Success)
            {
                throw new FormatException();
            }

            // Group 1 is the named Format group, since .NET numbers named groups after the unnamed
            // ones; it has no capture when the parentheses are absent or empty.
            if (match.Groups[1].Captures.Count <= 0)
            {
                return new BoolPropertyType();
            }

            string format = match.Groups[1].Captures[0].Value;

            // Lower-cased because the regex ignores case, so "SHORT" and "short" must pick the
            // same case.
            switch (format.ToLower(CultureInfo.InvariantCulture))
            {
                case "#":
                case "numeric":
                    return new BoolPropertyType(BooleanEncoding.Numeric);
                case "short":
                    return new BoolPropertyType(BooleanEncoding.Short);
                case "long":
                    return new BoolPropertyType(BooleanEncoding.Long);
            }

            throw new FormatException();
        }

        /// <summary>
        /// Returns a string that represents the current object.
        /// <para>
        /// Ex:
        /// <code>Bool(#)</code>
        /// </para>
        /// </summary>
        /// <returns>A human-readable string that represents the current object.</returns>
        public override string ToString()
        {
            // Long encoding is written as plain "Bool", which Parse reads back as Long through the
            // default.
            if (this.PreferedEncoding == BooleanEncoding.Long)
            {
                return "Bool";
            }
            if (this.PreferedEncoding == BooleanEncoding.Numeric)
            {
                return "Bool(#)";
            }
            if (this.PreferedEncoding == BooleanEncoding.Short)
            {
                return "Bool(short)";
            }
            return "Bool";
        }

        /// <summary>
        /// Converts the string representation of a <see cref="BoolPropertyType"/>.
        /// </summary>
        /// <param name="value">The string representation.</param>
        /// <param name="output">The value of the <see cref="BoolPropertyType"/>.</param>
        /// <returns>A value that indicates whether the conversion succeeded.</returns>
        public bool TryConvert(string value, out bool? output)
        {
            output = null;
            // Null or empty converts to a null value and still reports success.
            if (!String.IsNullOrEmpty(value))
            {
                try
                {
                    // Boolean.Parse handles "true" and "false" in any case, with surrounding
                    // whitespace.
                    output = Boolean.Parse(value);
                }
                catch
                {
                    // Fallback for the short and numeric forms; "Y", "y", "1" and "N", "n", "0"
                    // are accepted no matter which encoding this instance prefers.
                    var yes = new string[] { "1", "y" };
                    var no = new string[] { "0", "n" };

                    // Compares using the current culture, not the invariant culture that Parse
                    // uses for its format name.
                    if (yes.Contains(value, StringComparer.CurrentCultureIgnoreCase))
                    {
                        output = true;
                    }
                    else if (no.Contains(value, StringComparer.CurrentCultureIgnoreCase))
                    {
                        output = false;
                    }
                    else
                    {
                        return false;
                    }
                }
            }
            return true;
        }

        /// <summary>
        /// Converts a <see cref="bool"/> or <see cref="Nullable&lt;Boolean&gt;"/>
        /// to its human readable string representation.
        /// </summary>
        /// <param name="original">The <see cref="bool"/> or <see cref="Nullable&lt;Boolean&gt;"/> to convert.</param>
        /// <returns>A human-readable string.</returns>
        public override string Encode(object original)
        {
            if (original is bool)
            {
                // The unboxed bool is cast to bool? so the call goes to Encode(bool?) and not back
                // to this object overload.
                return Encode((bool?)(bool)original);
            }
            if (original is bool?)
            {
                return Encode((bool?)original);
            }
            // Null and non-boolean objects both encode to an empty string here rather than
            // throwing, unlike the other property types.
            return string.Empty;
        }

        /// <summary>
        /// Determines whether this type can encode the specified object.
        /// <para>
        /// True if <paramref name="original"/> is <c>null</c>, a <see cref="bool"/>,
        /// or a <see cref="Nullable&lt;Boolean&gt;"/>.
        /// </para>
        /// </summary>
        /// <param name="original">The object to encode to a string.</param>
        /// <returns>True if <paramref name="original"/> is <c>null</c>, a <see cref="bool"/>,
        /// or a <see cref="Nullable&lt;Boolean&gt;"/>; otherwise False.</returns>
        public override bool IsEncodable(object original)
        {
            return ((original == null)
                || (original is bool)
                || (original is bool?));
        }

        /// <summary>
        /// Converts a <see cref="Nullable&lt;Boolean&gt;"/>
        /// to its human readable string representation.
        /// </summary>
        /// <param name="original">The <see cref="Nullable&lt;Boolean&gt;"/> to convert.</param>
        /// <returns>A human-readable string.</returns>
        public string Encode(bool? original)
        {
            if (original.HasValue)
            {
                if (PreferedEncoding == BooleanEncoding.Numeric)
                {
                    return (!original.Value) ? "0" : "1";
                }
                if (PreferedEncoding == BooleanEncoding.Short)
                {
                    return (!original.Value) ? "N" : "Y";
                }
                else
                {
                    // Boolean.ToString gives "True"/"False", which TryConvert accepts again
                    // through Boolean.Parse.
                    return original.Value.ToString();
                }
            }
            else
            {
                // An empty string stands for null, and TryConvert reads it back as null.
                return (string.Empty);
            }
        }

        /// <summary>
        /// Converts the string representation of a <see cref="BoolPropertyType"/>.
        /// </summary>
        /// <param name="value">The string representation.</param>
        /// <returns>The value of the <see cref="BoolPropertyType"/>.</returns>
        /// <exception cref="ArgumentException"><paramref name="value"/> is not in a valid format.</exception>
        public override object Convert(string value)
        {
            bool? output;
            if (!TryConvert(value, out output))
            {
                throw new ArgumentException("value");
            }

            return output;
        }

        /// <summary>
        /// Determines whether this type can convert the specified string.
        /// </summary>
        /// <param name="value">The string to test.</param>
        /// <returns>True if <paramref name="value"/> can be converted to a value of this type;
        /// otherwise False.</returns>
        public override bool IsConvertable(string value)
        {
            bool? result;
            return TryConvert(value, out result);
        }
    }
}
