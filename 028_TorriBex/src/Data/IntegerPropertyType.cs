using System;
using System.Linq;
using System.Linq.Expressions;

namespace TorriBex.Data
{
    /// <summary>
    /// Device Property Type representing Integer with min and max range. Integer is as defined by C#.
    /// 
    /// By default, IntegerPropertyType represents Int32? (Nullable Int32). Specific integer type can be obtained through
    /// use of ItemInfo<T>.
    /// </summary>
    public class IntegerPropertyType : DevicePropertyType
    {
        /// <summary>
        /// Constructor with min and max range set to Int32.MinValue and Int32.MaxValue
        /// </summary>
        public IntegerPropertyType()
            : this(MinValue, MaxValue)
        {
        }

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="min">min value</param>
        /// <param name="max">max value</param>
        public IntegerPropertyType(int min, int max)
            : base(typeof(int?))
        {
            Min = min;
            Max = max;
        }

        /// <summary>
        /// Min value for a 4-byte integer
        /// </summary>
        public static int MinValue
        {
            get { return Int32.MinValue; }
        }

        /// <summary>
        /// Max value for a 4-byte integer
        /// </summary>
        public static int MaxValue
        {
            get { return Int32.MaxValue; }
        }

        /// <summary>
        /// Min allowed integer value, inclusive
        /// </summary>
        public int Min { get; protected set; }

        /// <summary>
        /// Max allowed integer value, inclusive
        /// </summary>
        public int Max { get; protected set; }

        /// <summary>
        /// Parse the input string and return a Device Property Type instance of type Integer.
        /// </summary>
        /// <param name="typeString">the input string representing the device property type: "Integer(min, max)"</param>
        /// <returns>an instance of Integer Device Property Type</returns>
        /// <exception cref="ArgumentNullException">exception thrown when the input is null</exception>
        /// <exception cref="FormatException">exception thrown when the input string can't be parsed to a valid device property tyep</exception>
        public static IntegerPropertyType Parse(string typeString)
        {
            if (typeString == null)
                throw new ArgumentNullException("typeString");

            if (typeString.StartsWith("Integer(", StringComparison.InvariantCultureIgnoreCase))
            {
                // Starting from the full Int32 range; both bounds are overwritten below from the
                // type string.
                IntegerPropertyType pType = new IntegerPropertyType();

                int start = typeString.IndexOf('(');
                int end = typeString.IndexOf(')');
                if (end < 0)
                    throw new FormatException();

                // "Integer(0,100)" gives content "0,100", and so Min 0 and Max 100.
                string content = typeString.Substring(start + 1, end - start - 1);
                string[] toks = content.Split(',');

                // Only more than two tokens is rejected here; a single token such as "Integer(5)"
                // fails at toks[1] with IndexOutOfRangeException instead of FormatException.
                if (toks.Length > 2)
                    throw new FormatException();

                // int.Parse uses the current culture and allows surrounding whitespace, so
                // "Integer(0, 100)" parses.
                pType.Min = int.Parse(toks[0]);
                pType.Max = int.Parse(toks[1]);

                // Equal bounds are allowed, which limits the type to a single value.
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
            // The output reads like "Integer(0,100)" and parses back to the same range.
            return "Integer(" + Min.ToString() + "," + Max.ToString() + ")";
        }

        /// <summary>
        /// Convert the input string to Int32? and output
        /// </summary>
        /// <param name="value">the value to be converted</param>
        /// <param name="output">the converted input value</param>
        /// <returns>false iff the value can't be parsed into an 4-byte integer or is not within the Min and Max range specified by the type</returns>
        public bool TryConvert(string value, out int? output)
        {
            output = null;
            // Null or empty means no value and succeeds with a null output.
            if (!string.IsNullOrEmpty(value))
            {
                int result;
                try
                {
                    result = int.Parse(value);

                    // Both bounds are inclusive: with the range 0 to 100, "100" passes and "101"
                    // fails.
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
        /// Converts the value to Int32? as dictated by the property type.
        /// </summary>
        /// <param name="value">the value to convert</param>
        /// <returns>an instance of nullable Int32 (Int32?)</returns>
        public override object Convert(string value)
        {
            int? result;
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
            int? output;
            return TryConvert(value, out output);
        }

        /// <summary>
        ///  Determine whether the input object conforms to the integer type
        /// i.e. original is of type Int32 / Int32? 
        /// </summary>
        /// <param name="original"></param>
        /// <returns>true iff the original input is of correct type</returns>
        public override bool IsEncodable(object original)
        {
            // Unlike the other types, null is not encodable here, though Encode accepts it and
            // returns an empty string.
            return original is Int32 || original is Int32?;
        }

        /// <summary>
        /// If the input is of type Int32 / Int32? return the printable text representing the value.
        /// Otherwise return empty string.
        /// </summary>
        /// <param name="original">the input original</param>
        /// <returns>integer as printable string</returns>
        public override string Encode(object original)
        {
            if (original is Int32)
            {
                return ((Int32)original).ToString();
            }
            else if (original is Int32?)
            {
                Int32? value = (Int32?)original;
                if (value != null)
                    return value.Value.ToString();
            }

            return string.Empty;
        }
    }
}
