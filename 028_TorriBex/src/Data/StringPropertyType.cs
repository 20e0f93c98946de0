using System;

namespace TorriBex.Data
{
    /// <summary>
    /// Represents <see cref="DevicePropertyType"/> that has a <see cref="String"/> value.
    /// </summary>
    public class StringPropertyType : DevicePropertyType
    {
        /// <summary>
        /// Initializes a new instance of <see cref="StringPropertyType"/>.
        /// </summary>
        /// <param name="min">The minimum number of characters that can be in the string.</param>
        /// <param name="max">The maximum number of characters that can be in the string.</param>
        public StringPropertyType(int min, int max)
            : base(typeof(string))
        {
            this.MinLength = min;
            this.MaxLength = max;
        }

        /// <summary>
        /// Initializes a new instance of <see cref="StringPropertyType"/>.
        /// </summary>
        public StringPropertyType()
            : this(StringPropertyType.MinLengthValue, StringPropertyType.MaxLengthValue)
        {
        }

        /// <summary>
        /// Gets the minimum number of characters that can be in the string.
        /// </summary>
        /// <value>Minimum number of characters</value>
        /// <returns>Minimum number of characters</returns>
        public static int MinLengthValue
        {
            get
            {
                return 0;
            }
        }

        /// <summary>
        /// Gets the maximum number of characters that can be in the string.
        /// </summary>
        /// <value>Maximum number of characters</value>
        /// <returns>Maximum number of characters</returns>
        public static int MaxLengthValue
        {
            get
            {
                // The default upper bound for a string property when "String(...)" does not give
                // one.
                return 4000;
            }
        }

        /// <summary>
        /// Gets a minimum number of characters that can be in the string.
        /// </summary>
        /// <value>Minimum length</value>
        /// <returns>Minimum length</returns>
        public int MinLength
        {
            get;
            protected set;
        }

        /// <summary>
        /// Gets a maximum number of characters that can be in the string.
        /// </summary>
        /// <value>Maximum length</value>
        /// <returns>Maximum length</returns>
        public int MaxLength
        {
            get;
            protected set;
        }

        /// <summary>
        /// Converts the string representation of a <see cref="StringPropertyType"/> to its <see cref="StringPropertyType"/> format.
        /// </summary>
        /// <param name="typeString">The string representation.</param>
        /// <returns>The <see cref="StringPropertyType"/> object.</returns>
        public static new StringPropertyType Parse(string typeString)
        {
            if (typeString == null)
            {
                throw new ArgumentNullException("typeString");
            }

            if (typeString.StartsWith("String(", StringComparison.OrdinalIgnoreCase))
            {
                var result = new StringPropertyType();

                int indLeft = typeString.IndexOf('(');
                int indRight = typeString.IndexOf(')');
                if (indRight < 0)
                {
                    throw new FormatException();
                }

                // Text between the first '(' and first ')'; for example "String(2,64)" gives
                // "2,64".
                string minMaxStr = typeString.Substring(indLeft + 1, indRight - indLeft - 1);

                string[] elem = minMaxStr.Split(',');

                // A single number is the maximum: "String(64)" means 0 to 64. "String()" splits
                // into one empty element, so int.Parse throws a FormatException.
                if (elem.Length == 1)
                {
                    result.MinLength = StringPropertyType.MinLengthValue;
                    // int.Parse also throws OverflowException for numbers outside the int range,
                    // which is not turned into a FormatException.
                    result.MaxLength = int.Parse(elem[0]);
                }

                else if (elem.Length == 2)
                {
                    result.MinLength = int.Parse(elem[0]);
                    result.MaxLength = int.Parse(elem[1]);
                }

                else if (elem.Length > 2)
                {
                    throw new FormatException();
                }

                // Negative lengths are not rejected; only a minimum larger than the maximum is.
                if (result.MinLength > result.MaxLength)
                {
                    throw new FormatException();
                }

                return result;
            }

            throw new FormatException();
        }

        /// <summary>
        /// Returns a string that represents the current object.
        /// <para>Ex: String(0,64)</para>
        /// </summary>
        /// <returns>A human-readable string that represents the current object.</returns>
        public override string ToString()
        {
            return "String(" + this.MinLength.ToString() + "," + this.MaxLength.ToString() + ")";
        }

        /// <summary>
        /// Converts the string representation of a <see cref="StringPropertyType"/>.
        /// </summary>
        /// <param name="value">The string representation.</param>
        /// <param name="output">The value of the <see cref="StringPropertyType"/>.</param>
        /// <returns>A value that indicates whether the conversion succeeded.</returns>
        public bool TryConvert(string value, out string output)
        {
            output = null;
            // An empty string converts to null and succeeds even when MinLength is above zero, so
            // the minimum applies only to non-empty values.
            if (!String.IsNullOrEmpty(value))
            {
                string candidate = value;

                if ((candidate.Length > this.MaxLength) || (candidate.Length < this.MinLength))
                {
                    return false;
                }

                output = candidate;
            }

            return true;
        }

        /// <summary>
        /// Converts the string representation of a <see cref="StringPropertyType"/>.
        /// </summary>
        /// <param name="value">The string representation.</param>
        /// <returns>The value of the <see cref="StringPropertyType"/>.</returns>
        /// <exception cref="ArgumentException"><paramref name="value"/> is not in a valid format.</exception>
        public override object Convert(string value)
        {
            string output;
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
            string result;
            return TryConvert(value, out result);
        }

        /// <summary>
        /// True
        /// </summary>
        /// <param name="original">The object to encode to a string.</param>
        /// <returns><c>True</c></returns>
        public override bool IsEncodable(object original)
        {
            // Every object is accepted because Encode falls back to ToString.
            return true;
        }

        /// <summary>
        /// Converts a <see cref="Object"/> to its human readable string representation using <see cref="object.ToString()"/>.
        /// </summary>
        /// <param name="original">The <see cref="Object"/> to convert.</param>
        /// <returns>A human-readable string.</returns>
        public override string Encode(object original)
        {
            if (original == null)
            {
                return string.Empty;
            }

            return original.ToString();
        }
    }

}
