using System;
using TorriBex.Data;

namespace TorriBex.Data
{
    /// <summary>
    /// Represents <see cref="DevicePropertyType"/> in a email type.
    /// </summary>
    public class EmailPropertyType : StringPropertyType
    {
        /// <summary>
        /// Initializes a new instance of <see cref="EmailPropertyType"/>.
        /// </summary>
        public EmailPropertyType()
        {
        }

        /// <summary>
        /// Converts the string representation of a <see cref="EmailPropertyType"/> to its <see cref="EmailPropertyType"/> format.
        /// </summary>
        /// <param name="typeString">The string representation.</param>
        /// <returns>The <see cref="EmailPropertyType"/> object.</returns>
        public static new EmailPropertyType Parse(string typeString)
        {
            if (typeString == null)
            {
                throw new ArgumentNullException("typeString");
            }

            // Matching is exact and case-sensitive. No length bounds can be given, so the default
            // 0 to 4000 applies, and the address format is not checked here.
            if ((typeString == "Email") || (typeString == "Email()"))
            {
                return new EmailPropertyType();
            }
            else
            {
                throw new FormatException();
            }
        }

        /// <summary>
        /// Returns a string that represents the current object.
        /// <para>Ex: Email</para>
        /// </summary>
        /// <returns>A human-readable string that represents the current object.</returns>
        public override string ToString()
        {
            // Written as "Email" so it reads back through Parse, not as the inherited
            // "String(min,max)".
            return "Email";
        }
    }

}
