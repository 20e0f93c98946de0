using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Globalization;
using System.Linq;
using System.Linq.Expressions;
using System.Text;

namespace TorriBex.Data
{
    /// <summary>
    /// Device Property Type representing list holding decimal values
    /// The property type is also derived from Real Device property type with min and max from list input enforced.
    /// </summary>
    public class ListPropertyType : RealPropertyType
    {
        // store valid values in a private readonly array.
        private readonly decimal[] values;

        /// <summary>
        /// Constructor with decimal list
        /// </summary>
        /// <param name="listItems"></param>
        public ListPropertyType(IEnumerable<decimal> listItems):base(listItems.Min(), listItems.Max())
        {
            // build a list of values.
            values = listItems.ToArray();
        }

        /// <summary>
        /// List of values holding in this device property type
        /// </summary>
        public ReadOnlyCollection<decimal> Values
        {
            // Each call builds a new read-only copy of the allowed values.
            get { return values.ToList().AsReadOnly(); }
        }

        /// <summary>
        /// Parse the input string and return a Device Property Type instance of list type.
        /// </summary>
        /// <param name="typeString">the input string representing the device property type: "List(n,n,n,....,n)"</param>
        /// <returns>an instance of List Device Property Type</returns>
        /// <exception cref="ArgumentNullException">exception thrown when the input is null</exception>
        /// <exception cref="FormatException">exception thrown when the input string can't be parsed to a valid device property tyep</exception>
        public static ListPropertyType Parse(string typeString)
        {
            if (typeString == null)
                throw new ArgumentNullException("typeString");

            // The prefix is matched case-insensitively, so "List(" and "list(" both work.
            if (typeString.StartsWith("list(", StringComparison.InvariantCultureIgnoreCase))
            {
                // some temp variables to store the decimal list
                List<decimal> values = new List<decimal>();

                int start = typeString.IndexOf('(');
                int end = typeString.IndexOf(')');
                
                if (end < 0)
                    throw new FormatException();

                // "List(1, 2.5, 4)" gives the allowed values 1, 2.5 and 4, with Min 1 and Max 4
                // passed to the base range.
                string content = typeString.Substring(start + 1, end - start - 1);
                string[] toks = content.Split(',');

                foreach (string tok in toks)
                {
                    // build the temp list of valid values
                    values.Add(decimal.Parse(tok.Trim(), CultureInfo.InvariantCulture));
                }

                // An empty list such as "List()" never gets here, because decimal.Parse fails on
                // the empty token; an empty sequence would make Min() throw in the constructor.
                ListPropertyType pType = new ListPropertyType(values);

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
            StringBuilder typeString = new StringBuilder("List(");
            bool first = true;

            foreach (decimal tok in Values)
            {
                if (first)
                {
                    first = false;
                }
                else
                {
                    typeString.Append(",");
                }

                typeString.Append(tok.ToString(CultureInfo.InvariantCulture));
            }

            typeString.Append(")");

            return typeString.ToString();
        }

        /// <summary>
        /// Convert the string to Decimal? and output.
        /// </summary>
        /// <param name="value">the value to be converted</param>
        /// <param name="output">the converted input value</param>
        /// <returns>
        /// false iff the value does not contain a valid decimal or is not in the list of valid values as dicatated by the property type
        /// true otherwise
        /// </returns>
        public override bool TryConvert(string value, out decimal? output)
        {
            // The base check applies the range first, so values outside the list's own min and max
            // are rejected before the membership test.
            bool result = base.TryConvert(value, out output);
            if (!result)
            {
                // conversion to decimal fails, return false
                return false;
            }

            // check that if the value is obtained, it is a valid list-type value.
            if (output != null && !Values.Contains(output.Value))
            {
                // A value inside the range but not listed, such as 3 for the list 1, 2.5, 4, is
                // rejected.
                return false;
            }

            return true;
        }
    }
}
