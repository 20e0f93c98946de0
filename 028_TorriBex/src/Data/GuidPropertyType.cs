using System;
using System.Linq.Expressions;

namespace TorriBex.Data
{
    /// <summary>
    /// Device Property Type representing GUID.
    /// </summary>
    public class GuidPropertyType : DevicePropertyType
    {
        /// <summary>
        /// Constructor
        /// </summary>
        public GuidPropertyType()
            : base(typeof(Guid?))
        {
        }

        /// <summary>
        /// Parse the input string and return a Device Property Type instance representing GUID.
        /// </summary>
        /// <param name="typeString">the input string representing the device property type: "GUID"</param>
        /// <returns>an instance of GUID Device Property Type</returns>
        /// <exception cref="ArgumentNullException">exception thrown when the input is null</exception>
        /// <exception cref="FormatException">exception thrown when the input string can't be parsed to a valid device property tyep</exception>
        public static GuidPropertyType Parse(string typeString)
        {
            if (typeString == null)
                throw new ArgumentNullException("typeString");

            // Both "GUID" and "GUID()" are accepted with any letter case.
            if (String.Equals(typeString, "GUID", StringComparison.InvariantCultureIgnoreCase)
                || String.Equals(typeString, "GUID()", StringComparison.InvariantCultureIgnoreCase))
            {
                return new GuidPropertyType();
            }

            throw new FormatException();
        }

        /// <summary>
        /// String representation for this device property type
        /// </summary>
        /// <returns>String representation for this device property type</returns>
        public override string ToString()
        {
            return "GUID";
        }

        /// <summary>
        /// Convert the string input value to Guid? and output.
        /// </summary>
        /// <param name="value">the value to be converted</param>
        /// <param name="output">the converted input value</param>
        /// <returns>true iff the conversion succeeds</returns>
        public bool TryConvert(string value, out Guid? output)
        {
            output = null;
            // An empty or null string is valid and gives a null Guid?.
            if (!String.IsNullOrEmpty(value))
            {
                try
                {
                    // The Guid constructor accepts the standard Guid text forms; any format error
                    // returns false.
                    output = new Guid(value);
                }
                catch
                {
                    return false;
                }
            }

            return true;
        }

        /// <summary>
        /// Converts the value to Guid? as dictated by the property type.
        /// </summary>
        /// <param name="value">the value to convert</param>
        /// <returns>an instance of nullable Guid (Guid?)</returns>
        public override object Convert(string value)
        {
            Guid? result;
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
            Guid? output;
            return TryConvert(value, out output);
        }

        /// <summary>
        /// Determine whether the input object conforms to the GUID type
        /// i.e. original is null or of type Guid / Guid? 
        /// </summary>
        /// <param name="original">the input to be encoded</param>
        /// <returns>true iff the original input is null or of correct type</returns>
        public override bool IsEncodable(object original)
        {
            // A boxed Guid? that has a value boxes as Guid, so the Guid check covers it; a null
            // Guid? boxes to null.
            return original == null || original is Guid || original is Guid?;
        }

        /// <summary>
        /// If the input is of type Guid / Guid? return the printable text representing the value.
        /// If the input is null return empty string.
        /// Otherwise, throws NotSupportedException.
        /// </summary>
        /// <param name="original">the input original</param>
        /// <returns>GUID as printable string</returns>
        public override string Encode(object original)
        {
            if (original == null)
            {
                return string.Empty;
            }

            // A boxed nullable with a value arrives here as a plain Guid, so the Guid? branch
            // below is seldom reached.
            if (original is Guid)
            {
                return original.ToString();
            }
            else if (original is Guid?)
            {
                Guid? value = (Guid?)original;
                if (!value.HasValue)
                    return string.Empty;

                // The default "D" format gives 32 hex digits with hyphens, which TryConvert reads
                // back.
                return value.Value.ToString();
            }
            else
            {
                throw new NotSupportedException();
            }
        }
    }
}
