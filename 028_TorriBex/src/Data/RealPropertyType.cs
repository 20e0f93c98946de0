using System;
using System.Globalization;
using System.Linq;
using System.Linq.Expressions;

namespace TorriBex.Data
{
    /// <summary>
    /// Device Property Type representing Real number / decimals with a range. Real Number is as defined by C#
    /// 
    /// By default, RealPropertyType represents decimal? (Nullable Decimal). Specific decimal type can be obtained through
    /// use of ItemInfo<T>.
    /// </summary>
    public class RealPropertyType : DevicePropertyType
    {
        /// <summary>
        /// Constructor with min and max range set to the range of Decimal
        /// </summary>
        public RealPropertyType()
            : this(MinValue, MaxValue)
        {
        }

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="min">min value</param>
        /// <param name="max">max value</param>
        public RealPropertyType(decimal min, decimal max)
            : base(typeof(decimal?))
        {
            Min = min;
            Max = max;
        }

        /// <summary>
        /// Min value of Decimal
        /// </summary>
        public static decimal MinValue
        {
            // All three 32-bit words set to -1 give the largest 96-bit magnitude, so this equals
            // decimal.MinValue.
            get { return new decimal(-1, -1, -1, true, 0); }
        }

        /// <summary>
        /// Max value of Decimal
        /// </summary>
        public static decimal MaxValue
        {
            // The same magnitude without the sign bit gives decimal.MaxValue.
            get { return new decimal(-1, -1, -1, false, 0); }
        }

        /// <summary>
        /// Min allowed realnumber value, inclusive
        /// </summary>
        public decimal Min { get; protected set; }

        /// <summary>
        /// Max allowed realnumber value, inclusive
        /// </summary>
        public decimal Max { get; protected set; }

        /// <summary>
        /// Parse the input string and return a Device Property Type instance of type Real.
        /// </summary>
        /// <param name="typeString">the input string representing the device property type: "Real(min, max)"</param>
        /// <returns>an instance of Real Device Property Type</returns>
        /// <exception cref="ArgumentNullException">exception thrown when the input is null</exception>
        /// <exception cref="FormatException">exception thrown when the input string can't be parsed to a valid device property tyep</exception>
        public static RealPropertyType Parse(string typeString)
        {
            if (typeString == null)
                throw new ArgumentNullException("typeString");

            if (typeString.StartsWith("Real(", StringComparison.InvariantCultureIgnoreCase))
            {
                // The full decimal range is set first; both bounds are then replaced from the type
                // string.
                RealPropertyType pType = new RealPropertyType();

                int start = typeString.IndexOf('(');
                int end = typeString.IndexOf(')');
                if (end < 0)
                    throw new FormatException();

                // "Real(0.5,10)" gives content "0.5,10", and so Min 0.5 and Max 10.
                string content = typeString.Substring(start + 1, end - start - 1);
                string[] toks = content.Split(',');

                // A single token such as "Real(5)" gets past this check and fails at toks[1] with
                // IndexOutOfRangeException.
                if (toks.Length > 2)
                    throw new FormatException();

                // The bounds use the invariant culture, so the decimal separator is always '.' and
                // never the ',' that separates them.
                pType.Min = decimal.Parse(toks[0], CultureInfo.InvariantCulture);
                pType.Max = decimal.Parse(toks[1], CultureInfo.InvariantCulture);

                if (pType.Min > pType.Max)
                    throw new FormatException();

                return pType;
            }

            throw new FormatException();
        }

        /// <summary>
        /// String representation for this device property type
        /// </summary>
        /// <returns>String representation for this device property type</returns>
        public override string ToString()
        {
            // Min and Max print in the invariant culture, the form Parse reads.
            return "Real(" + Min.ToString(CultureInfo.InvariantCulture) + "," + Max.ToString(CultureInfo.InvariantCulture) + ")";
        }

        /// <summary>
        /// Convert the string to Decimal? and output.
        /// </summary>
        /// <param name="value">the value to be converted</param>
        /// <param name="output">the converted input value</param>
        /// <returns>false iff the value can't be parsed into a decimal or is not within the Min and Max range specified by the type</returns>
        public virtual bool TryConvert(string value, out decimal? output)
        {
            output = null;
            if (!string.IsNullOrEmpty(value))
            {
                decimal result;
                try
                {
                    // Values beyond the decimal range throw OverflowException, which the catch
                    // below turns into false.
                    result = decimal.Parse(value);

                    // Both bounds are inclusive.
                    if (result > Max || result < Min)
                    {
                        return false;
                    }
                }
                catch
                {
                    return false;
                }
                output = result;
            }

            return true;
        }

        /// <summary>
        /// Converts the value to Decimal? as dictated by the property type.
        /// </summary>
        /// <param name="value">the value to convert</param>
        /// <returns>an instance of nullable Decimal (decimal?) on successful conversion</returns>
        public override object Convert(string value)
        {
            decimal? result;
            if (!TryConvert(value, out result))
            {
                throw new ArgumentException("value");
            }

            return result;
        }

        /// <summary>
        /// Determines whether the input value can be converted as dictated by the property type.
        /// </summary>
        /// <param name="value">the value to be tested</param>
        /// <returns>true iff the value can be converted</returns>
        public override bool IsConvertable(string value)
        {
            decimal? output;
            return TryConvert(value, out output);
        }

        /// <summary>
        /// Determines whether the input value is of type Decimal? or Decimal or null
        /// </summary>
        /// <param name="original">the input original</param>
        /// <returns>true iff the input value conforms to Decimal type</returns>
        public override bool IsEncodable(object original)
        {
            return original == null || original is decimal? || original is decimal;
        }

        /// <summary>
        /// Encode the input value to a printable string
        /// </summary>
        /// <param name="original">the input original: instance of Decimal</param>
        /// <returns>printable decimal number</returns>
        public override string Encode(object original)
        {
            if (original == null)
            {
                return string.Empty;
            }
            else if (original is decimal)
            {
                // A boxed decimal? with a value arrives here as a plain decimal.
                return original.ToString();
            }
            else if (original is decimal?)
            {
                decimal? value = (decimal?)original;
                if (!value.HasValue)
                    return string.Empty;

                return value.Value.ToString();
            }
            else
            {
                throw new NotSupportedException();
            }
        }
    }
}
