using System;
using System.Collections.Generic;
using System.Linq;
using System.Globalization;

namespace TorriBex.Data
{
    /* A TorriBex access schedule is a formatted list of rules and mode indicators. It uses commas to separate rules from each other.
     * A rule uses the format Dow:START:DURATION:M where Dow is the day of week, START and DURATION are two colon-separated integers
     * denoting the start time of the rule from the beginning of the day and the duration in minutes of the rule, respectively.
     * M is the zero-based mode that will be in effect for the duration (where the exact definition of the mode depends
     * on the device software version).
     * For example, "monday:0:1140:0,tuesday:0:1140:0,wednesday:0:1140:0,thursday:0:1140:0,friday:0:1140:0" is an access schedule
     * that declares that mode 0 (usually allows access via any access method) is in effect for 1140 minutes (i.e. 19 hours) beginning from midnigth
     * on every day of the workweek.
     */
    public class AccessScheduleParser {
        /// <summary>
        /// Tries to parse a string containing an access schedule in the format specified by TorriBex
        /// to a collection of <see cref="AccessTime"/> objects which can be queried to determine
        /// the mode in effect at a specific date/time.
        /// </summary>
        /// <param name="value">The string to parse</param>
        /// <param name="list">A collection of access times for the access schedule described by the <paramref name="value"/> string</param>
        /// <returns>True if the parse succeeds, false otherwise</returns>
        public bool TryParse(string value, out IEnumerable<AccessTime> list) {
            if(value == null)
                throw new ArgumentNullException("value");
            return _TryParse(value, out list);
        }

        /// <summary>
        /// Parses a string containing an access schedule in the format specified by TorriBex to
        /// a collection of <see cref="AccessTime"/> objects which can be queried to determine
        /// the mode in effect at a specific date/time.
        /// </summary>
        /// <param name="value">The string to parse</param>
        /// <returns>A collection of access times for the access schedule described by the <paramref name="value"/> string</returns>
        public IEnumerable<AccessTime> Parse(string value) {
            if(value == null)
                throw new ArgumentNullException("value");
            IEnumerable<AccessTime> list;
            if(!_TryParse(value, out list))
                throw new ArgumentException("value");
            return list;
        }

        /// <summary>
        /// Gets the mode that is in effect for a given access schedule at a given time.
        /// </summary>
        /// <param name="currentTime">The current time</param>
        /// <param name="accessSchedule">The access schedule to examine</param>
        /// <returns>The mode that is currently in effect for the given schedule, or null if no mode is active at the specified time.</returns>
        public int? GetCurrentMode(DateTime currentTime, IEnumerable<AccessTime> accessSchedule) {
            if(accessSchedule == null)
                throw new ArgumentNullException("accessSchedule");
            foreach(AccessTime time in accessSchedule) {
                if(currentTime.DayOfWeek != time.DayOfWeek)
                    continue;
                if(currentTime.TimeOfDay < time.StartTime || currentTime.TimeOfDay > time.StartTime + time.Duration)
                    continue;
                return time.Mode;
            }
            return null;
        }

        private bool _TryParse(string value, out IEnumerable<AccessTime> list) {
            List<AccessTime> result = new List<AccessTime>();
            if(!String.IsNullOrEmpty(value.Trim())) {
                string[] rules = value.Split(new char[] { ',' });
                if(rules != null && rules.Length > 0) {
                    // each rule has its own entry in this string[] now, so let's parse each one into the output array
                    foreach(string s in rules) {
                        DayOfWeek dow;
                        TimeSpan startTime, duration;
                        int mode;
                        string[] fields = s.Split(new char[] { ':' });
                        if(fields.Length != 4)
                            return BadValue(out list);
                        if(!TryParseDayOfWeek(fields[0], out dow))
                            return BadValue(out list);
                        if(!TryParseTimeSpan(fields[1], out startTime))
                            return BadValue(out list);
                        if(!TryParseTimeSpan(fields[2], out duration))
                            return BadValue(out list);
                        if(!TryParseInt(fields[3], out mode))
                            return BadValue(out list);
                        result.Add(new AccessTime(dow, startTime, duration, mode));
                    }
                }
            }
            list = result;
            return true;
        }

        /// <summary>
        /// Helper method that reports that something was wrong with the input.
        /// </summary>
        /// <param name="list">Receives an empty collection of access times.</param>
        /// <returns>Always false.</returns>
        private static bool BadValue(out IEnumerable<AccessTime> list) {
            list = new AccessTime[] { };
            return false;
        }

        /// <summary>
        /// Helper method to parse a string into a <see cref="DayOfWeek"/> enumeration value.
        /// </summary>
        /// <param name="p">The string to parse</param>
        /// <param name="result">The parsed value (if the method succeeds), </param>
        /// <returns>True if the parse is successful, otherwise false.</returns>
        private bool TryParseDayOfWeek(string p, out DayOfWeek result) {
            try {
                result = (DayOfWeek) Enum.Parse(typeof(DayOfWeek), p, true);
                return true;
            } catch {
                result = DayOfWeek.Sunday; // arbitrary
                return false;
            }
        }

        /// <summary>
        /// Helper method to parse a string into an <code>int</code>.
        /// </summary>
        /// <param name="p">The string to parse</param>
        /// <param name="result">The parsed value (if the method succeeds), </param>
        /// <returns>True if the parse is successful, otherwise false.</returns>
        private bool TryParseInt(string p, out int result) {
            try {
                result = int.Parse(p, CultureInfo.InvariantCulture);
                return true;
            } catch {
                result = 0;
                return false;
            }
        }

        /// <summary>
        /// Helper method to parse a string into a TimeSpan based on the number of minutes since midnight.
        /// </summary>
        /// <param name="p">The string to parse</param>
        /// <param name="result">The parsed value (if the method succeeds), </param>
        /// <returns>True if the parse is successful, otherwise false.</returns>
        private bool TryParseTimeSpan(string p, out TimeSpan result) {
            try {
                int minutes = int.Parse(p, CultureInfo.InvariantCulture);
                result = TimeSpan.FromMinutes(minutes);
                return true;
            } catch {
                result = TimeSpan.MinValue;
                return false;
            }
        }
    }
}
