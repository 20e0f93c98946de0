using System.Collections.Generic;
using System.Text;

namespace TorriBex.Data
{
    /// <summary> Represents an <see cref="AccessScheduleType"/> writer. </summary>
    public class AccessScheduleWriter
    {
        /// <summary>
        /// Converts a collection <see cref="AccessTime"/> to human readable string.
        /// </summary>
        /// <param name="items">The collection to convert.</param>
        /// <returns>A human-readable string.</returns>
        public string Write(IEnumerable<AccessTime> items)
        {
            // Items are joined with commas in enumeration order with no separator at the ends; an
            // empty sequence gives an empty string.
            var writer = new StringBuilder();
            bool first = true;

            foreach (var time in items)
            {
                if (!first)
                {
                    writer.Append(",");
                }
                else
                {
                    first = false;
                }
                // Each item uses the invariant "day:start:duration:mode" form, so the output does
                // not depend on the current culture.
                writer.Append(time.ToFormatString());
            }

            return writer.ToString();
        }
    }
}
