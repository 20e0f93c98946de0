using System;
using System.Linq.Expressions;

namespace TorriBex.Data
{
    /// <summary>
    /// Device Property Type representing device host name
    /// </summary>
    public class HostPropertyType : StringPropertyType
    {
        /// <summary>
        /// Constructor
        /// </summary>
        public HostPropertyType()
        {
        }

        /// <summary>
        /// Parse the input string and return a Device Property Type instance of type Host.
        /// </summary>
        /// <param name="typeString">the input string representing the device property type: "Host"</param>
        /// <returns>an instance of Host Device Property Type</returns>
        /// <exception cref="ArgumentNullException">exception thrown when the input is null</exception>
        /// <exception cref="FormatException">exception thrown when the input string can't be parsed to a valid device property tyep</exception>
        public static HostPropertyType Parse(string typeString)
        {
            if (typeString == null)
                throw new ArgumentNullException("typeString");

            // Unlike the other types, this match is case-sensitive, so "host" throws
            // FormatException.
            if (typeString == "Host" || typeString == "Host()")
            {
                return new HostPropertyType();
            }

            throw new FormatException();
        }

        /// <summary>
        /// String representation for this device property type
        /// </summary>
        /// <returns>String representation for this device property type</returns>
        public override string ToString()
        {
            return "Host";
        }
    }
}
