using System;
using System.Globalization;

namespace TorriBex.Data
{
    /// <summary>
    /// Represents the <see cref="DevicePropertyType"/> that has a <see cref="DateTime"/> value
    /// that ranges between two dates.
    /// </summary>
    public class DateTimePropertyType : DevicePropertyType
    {
        /// <summary>
        /// A fixed en-US culture so that date text parses the same way on any machine; for example
        /// "10/26/2009" means October 26.
        /// </summary>
        private static CultureInfo Culture = new CultureInfo("en-US");

        /// <summary>
        /// NoCurrentDateDefault makes a time-only string fall on 0001-01-01 instead of today.
        /// </summary>
        private static DateTimeStyles DateTimeStyle = DateTimeStyles.AllowWhiteSpaces
            | DateTimeStyles.NoCurrentDateDefault;

        private static DateTime minValue = DateTime.MinValue;
        private static DateTime maxValue = DateTime.MaxValue;

        /// <summary>
        /// Initializes a new instance of <see cref="DateTimePropertyType"/>.
        /// </summary>
        public DateTimePropertyType()
            : this(DateTimePropertyType.MinValue, DateTimePropertyType.MaxValue)
        {
        }

        /// <summary>
        /// Initializes a new instance of <see cref="DateTimePropertyType"/>.
        /// </summary>
        /// <param name="min">The minimum date</param>
        /// <param name="max">The maximum date</param>
        public DateTimePropertyType(DateTime min, DateTime max)
            : base(typeof(DateTime?))
        {
            this.Min = min;
            this.Max = max;
        }

        /// <summary>
        /// Gets the minimum possible date.
        /// </summary>
        public static DateTime MinValue
        {
            get
            {
                return minValue;
            }
        }

        /// <summary>
        /// Gets the maximum possible date.
        /// </summary>
        public static DateTime MaxValue
        {
            get
            {
                return maxValue;
            }
        }

        /// <summary>
        /// Gets the minimum possible date.
        /// </summary>
        public DateTime Min
        {
            get;
            protected set;
        }

        /// <summary>
        /// Gets the maximum possible date.
        /// </summary>
        public DateTime Max
        {
            get;
            protected set;
        }

        /// <summary>
        /// Converts the string representation of an <see cref="DateTimePropertyType"/> to its <see cref="Object"/> format.
        /// </summary>
        /// <param name="typeString">The string representation.</param>
        /// <returns>The <see cref="DateTimePropertyType"/> object.</returns>
        public static new DateTimePropertyType Parse(string typeString)
        {
            if (typeString == null)
            {
                throw new ArgumentNullException("typeString");
            }

            // The "DateTime(" prefix is checked ignoring case, but the bounds must be exactly two
            // comma-separated dates.
            if (!typeString.StartsWith("DateTime(", StringComparison.OrdinalIgnoreCase))
            {
                throw new FormatException();
            }

            var result = new DateTimePropertyType();

            int indLeft = typeString.IndexOf('(');
            // Uses the first ')' found, so any text after it is ignored.
            int indRight = typeString.IndexOf(')');

            if (indRight < 0)
            {
                throw new FormatException();
            }

            string minMaxStr = typeString.Substring(indLeft + 1, indRight - indLeft - 1);

            string[] elem = minMaxStr.Split(',');

            if (elem.Length != 2)
            {
                throw new FormatException();
            }

            // Converts min date
            DateTime? value;
            bool success = TryParseDateTime(elem[0], DateTimePropertyType.MinValue, DateTimePropertyType.MaxValue, out value);
            // An empty bound parses as success with no value, so it is rejected here; both bounds
            // are required.
            if (!success || !value.HasValue)
            {
                throw new FormatException();
            }
            result.Min = value.Value;

            // Converts max date
            success = TryParseDateTime(elem[1], DateTimePropertyType.MinValue, DateTimePropertyType.MaxValue, out value);
            if (!success || !value.HasValue)
            {
                throw new FormatException();
            }
            result.Max = value.Value;

            // Equal bounds are allowed and limit the value to that single instant.
            if (result.Min > result.Max)
            {
                throw new FormatException();
            }

            return result;
        }

        private static bool TryParseDateTime(
            string dateStringValue,
            DateTime dateTimeMin,
            DateTime dateTimeMax,
            out DateTime? dateValue)
        {
            dateValue = null;

            // Null or empty counts as a valid null date, so a property can be cleared.
            if (string.IsNullOrEmpty(dateStringValue))
            {
                return true;
            }

            try
            {
                dateValue = DateTime.Parse(dateStringValue, Culture, DateTimeStyle);
            }
            catch
            {
                return false;
            }

            if (dateValue.HasValue)
            {
                // The bounds are inclusive.
                if ((dateValue.Value > dateTimeMax) || (dateValue.Value < dateTimeMin))
                {
                    return false;
                }
            }

            return true;
        }

        /// <summary>
        /// Returns a string that represents the current object.
        /// <para>
        /// Ex:
        /// <code>DateTime(2009-10-26T21:32:52,2015-09-14T14:24:45)</code>
        /// </para>
        /// </summary>
        /// <returns>A human-readable string that represents the current object.</returns>
        public override string ToString()
        {
            // The "s" sortable format is culture-independent and parses back through the en-US
            // rules, so a type written here reads back in Parse.
            return "DateTime(" + this.Min.ToString("s") + "," + this.Max.ToString("s") + ")";
        }

        /// <summary>
        /// Converts the string representation of a <see cref="DateTimePropertyType"/>.
        /// </summary>
        /// <param name="value">The string representation.</param>
        /// <param name="output">The value of the <see cref="DateTimePropertyType"/>.</param>
        /// <returns>A value that indicates whether the conversion succeeded.</returns>
        public bool TryConvert(string value, out DateTime? output)
        {
            output = null;
            // Checks against this instance's range, unlike Parse, which checks its bounds against
            // the full DateTime range.
            return TryParseDateTime(value, this.Min, this.Max, out output);
        }

        /// <summary>
        /// Converts the string representation of an <see cref="DateTimePropertyType"/>.
        /// </summary>
        /// <param name="value">The string representation.</param>
        /// <returns>The value of the <see cref="DateTimePropertyType"/>.</returns>
        /// <exception cref="ArgumentException"><paramref name="value"/> is not in a valid format.</exception>
        public override object Convert(string value)
        {
            DateTime? output;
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
            DateTime? result;
            return TryConvert(value, out result);
        }

        /// <summary>
        /// Determines whether this type can encode the specified object.
        /// <para>
        /// True if <paramref name="original"/> is <c>null</c>, a <see cref="DateTime"/>,
        /// or a <see cref="Nullable&lt;DateTime&gt;"/>.
        /// </para>
        /// </summary>
        /// <param name="original">The object to encode to a string.</param>
        /// <returns>True if <paramref name="original"/> is <c>null</c>, a <see cref="DateTime"/>,
        /// or a <see cref="Nullable&lt;DateTime&gt;"/>; otherwise False.</returns>
        public override bool IsEncodable(object original)
        {
            return (original == null)
                || (original is DateTime)
                || (original is DateTime?);
        }

        /// <summary>
        /// Converts a <see cref="DateTime"/> or a <see cref="Nullable&lt;DateTime&gt;"/> to its human readable string representation.
        /// </summary>
        /// <param name="original">The <see cref="DateTime"/> to convert.</param>
        /// <returns>
        /// A human-readable string in a culture independant format.
        /// </returns>
        /// <exception cref="NotSupportedException">The specified object is not encodable.</exception>
        public override string Encode(object original)
        {
            if (original == null)
            {
                return string.Empty;
            }

            // A boxed DateTime? with a value is boxed as a plain DateTime, so this branch covers
            // both cases.
            if (original is DateTime)
            {
                var date = (DateTime)original;
                return date.ToString("s");
            }

            if (original is DateTime?)
            {
                var date = (DateTime?)original;
                if (date.HasValue)
                {
                    return date.Value.ToString("s");
                }
            }

            // Any other type throws, unlike BoolPropertyType, which returns an empty string.
            throw new NotSupportedException();
        }
    }
}
