using System;
using System.Linq.Expressions;

namespace TorriBex.Data
{
    /// <summary>
    /// Device Property Type representing device IP address
    /// </summary>
    public class IPPropertyType : DevicePropertyType
    {
        /// <summary>
        /// Constructor
        /// </summary>
        public IPPropertyType()
            : base(typeof(System.Net.IPAddress))
        {
        }

        /// <summary>
        /// Parse the input string and return a Device Property Type instance representing IP.
        /// </summary>
        /// <param name="typeString">the input string representing the device property type: "IPAddress"</param>
        /// <returns>an instance of IP Device Property Type</returns>
        /// <exception cref="ArgumentNullException">exception thrown when the input is null</exception>
        /// <exception cref="FormatException">exception thrown when the input string can't be parsed to a valid device property tyep</exception>
        public static IPPropertyType Parse(string typeString)
        {
            if (typeString == null)
                throw new ArgumentNullException("typeString");

            // The match is case-sensitive, so "ipaddress" throws FormatException.
            if (typeString == "IPAddress" || typeString == "IPAddress()")
            {
                return new IPPropertyType();
            }

            throw new FormatException();
        }

        /// <summary>
        /// String representation for this device property type
        /// </summary>
        /// <returns>String representation for this device property type</returns>
        public override string ToString()
        {
            return "IPAddress";
        }

        /// <summary>
        /// Convert the string input value to an instance of System.Net.IPAddress and output.
        /// </summary>
        /// <param name="value">the value to be converted</param>
        /// <param name="output">the instance of System.Net.IPAddress</param>
        /// <returns>true iff the input value conforms to IP Address format</returns>
        public bool TryConvert(string value, out System.Net.IPAddress output)
        {
            output = null;
            // Null or empty is valid and gives a null address.
            if (!String.IsNullOrEmpty(value))
            {
                System.Net.IPAddress addr;
                try
                {
                    // IPAddress.Parse accepts both IPv4 and IPv6 text; a parse failure gives
                    // false.
                    addr = System.Net.IPAddress.Parse(value);
                }
                catch
                {
                    return false;
                }
                output = addr;
            }

            return true;
        }

        /// <summary>
        /// Converts the value to System.Net.IPAddress as dictated by the property type.
        /// </summary>
        /// <param name="value">the value to convert</param>
        /// <returns>an instance of System.Net.IPAddress</returns>
        public override object Convert(string value)
        {
            System.Net.IPAddress result;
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
            System.Net.IPAddress output;
            return TryConvert(value, out output);
        }

        /// <summary>
        /// Determines whether the input value is of type System.Net.IPAddress or null
        /// </summary>
        /// <param name="original">the input original</param>
        /// <returns>true iff the input value conform to IP Address type</returns>
        public override bool IsEncodable(object original)
        {
            return (original == null || original is System.Net.IPAddress);
        }

        /// <summary>
        /// Encode the input value to a printable string
        /// </summary>
        /// <param name="original">the input original: an instance of System.Net.IPAddress</param>
        /// <returns>printable IP Address</returns>
        public string Encode(System.Net.IPAddress original)
        {
            // A null here throws NullReferenceException; the object overload checks for null
            // before calling.
            return original.ToString();
        }

        /// <summary>
        /// Encode the input object value to a printable string
        /// </summary>
        /// <param name="original">the input original: an instance of System.Net.IPAddress</param>
        /// <returns>printable IP Address</returns>
        public override string Encode(object original)
        {
            if (original == null)
            {
                return string.Empty;
            }
            else if (original is System.Net.IPAddress)
            {
                return Encode((System.Net.IPAddress)original);
            }
            else
            {
                throw new NotSupportedException();
            }
        }
    }
}
