using System;
using System.Collections.Generic;
using System.Linq;

namespace TorriBex.Data
{
    /// <summary>
    /// Represents <see cref="DevicePropertyType"/> of a list of access times throughout the (work)week.
    /// </summary>
    public class AccessScheduleType : DevicePropertyType
    {
        /// <summary>
        /// Written back by ToString and matched by Parse, so changing it changes every stored type
        /// string that names this type.
        /// </summary>
        private const string TypeName = "AccessSchedule";

        #region Public members

        /// <summary>
        /// Initializes a new instance of <see cref="AccessScheduleType"/>.
        /// </summary>
        public AccessScheduleType() : base(typeof(List<AccessTime>))
        {
        }

        /// <summary>
        /// Converts the string representation of an <see cref="AccessScheduleType"/> to its <see cref="AccessScheduleType"/> format.
        /// </summary>
        /// <param name="typeString">The string representation.</param>
        /// <returns>The <see cref="AccessScheduleType"/> object.</returns>
        public static new AccessScheduleType Parse(string typeString)
        {
            if (typeString == null)
            {
                throw new ArgumentNullException("typeString");
            }

            // Only the exact forms "AccessSchedule" and "AccessSchedule()" are accepted; the match
            // is case-sensitive and allows no surrounding whitespace.
            if ((typeString == AccessScheduleType.TypeName) || (typeString == TypeName + "()"))
            {
                return new AccessScheduleType();
            }

            throw new FormatException();
        }

        /// <summary>
        /// Converts the string representation of an <see cref="AccessScheduleType"/>.
        /// </summary>
        /// <param name="value">The string representation.</param>
        /// <param name="output">The value of the <see cref="AccessScheduleType"/>.</param>
        /// <returns>A value that indicates whether the conversion succeeded.</returns>
        public bool TryConvert(string value, out List<AccessTime> output)
        {
            output = null;
            // A null or empty value converts to an empty list rather than null, so a cleared
            // schedule still gives a usable collection.
            if (!String.IsNullOrEmpty(value))
            {
                // Any exception thrown by the parser is reported as a failed conversion, so
                // callers see only false and never the parser's exception.
                try
                {
                    var parser = new AccessScheduleParser();
                    IEnumerable<AccessTime> times;
                    if (!parser.TryParse(value, out times))
                    {
                        output = null;
                        return false;
                    }
                    // The sequence is copied into a list here so later enumeration does not run
                    // the parser's sequence again.
                    output = times.ToList();
                }
                catch
                {
                    output = null;
                    return false;
                }
            }
            else
            {
                output = new List<AccessTime>();
            }

            return true;
        }

        /// <summary>
        /// Returns a string that represents the current object.
        /// <para>Ex: "AccessSchedule"</para>
        /// </summary>
        /// <returns>A human-readable string that represents the current object.</returns>
        public override string ToString()
        {
            return AccessScheduleType.TypeName;
        }

        /// <summary>
        /// Determines whether this type can convert the specified string.
        /// </summary>
        /// <param name="value">The string to test.</param>
        /// <returns>true if <paramref name="value"/> can be converted to a value of this type; otherwise false.</returns>
        public override bool IsConvertable(string value)
        {
            List<AccessTime> result;
            return TryConvert(value, out result);
        }

        /// <summary>
        /// Converts the string representation of an <see cref="AccessScheduleType"/>.
        /// </summary>
        /// <param name="value">The string representation.</param>
        /// <returns>The value of the <see cref="AccessScheduleType"/>.</returns>
        /// <exception cref="ArgumentException"><paramref name="value"/> is not in a valid format.</exception>
        public override object Convert(string value)
        {
            List<AccessTime> output;
            if (!TryConvert(value, out output))
            {
                // The exception names the parameter as its message; the parse detail is not
                // carried through.
                throw new ArgumentException("value");
            }
            return output;
        }

        /// <summary>
        /// Determines whether this type can encode the specified object.
        /// <para>
        /// True if <paramref name="original"/> is <c>null</c> or an <see cref="IEnumerable&lt;AccessTime&gt;"/>.
        /// </para>
        /// </summary>
        /// <param name="original">The object to encode to a string.</param>
        /// <returns>true if <paramref name="original"/> is <c>null</c> or an <see cref="IEnumerable&lt;AccessTime&gt;"/>; otherwise false.</returns>
        public override bool IsEncodable(object original)
        {
            // Null is encodable and encodes to an empty string, which TryConvert reads back as an
            // empty list.
            return ((original == null) || (original is IEnumerable<AccessTime>));
        }

        /// <summary>
        /// Returns an encoded access schedule representation of <paramref name="original"/>;
        /// empty string if <paramref name="original"/> is null.
        /// </summary>
        /// <param name="original">The original value.</param>
        /// <returns>An encoded access schedule representation of <paramref name="original"/>; empty string if <paramref name="original"/> is null.</returns>
        /// <exception cref="NotSupportedException">The specified object is not encodable.</exception>
        public override string Encode(object original)
        {
            if (original == null)
            {
                return string.Empty;
            }

            // Any IEnumerable of AccessTime is accepted, not only the List that Convert produces.
            if (original is IEnumerable<AccessTime>)
            {
                var writer = new AccessScheduleWriter();
                return writer.Write(original as IEnumerable<AccessTime>);
            }

            throw new NotSupportedException();
        }

        #endregion Public members
    }
}
