using System;
using System.Globalization;

namespace TorriBex.Data
{
    /// <summary>
    /// Represents a single block of scheduled time for the HID reader
    /// in question to grant access. Scheduled times may overlap
    /// even within the same day. Overlapping times may be in
    /// the same authentication mode (e.g. worktime with a start
    /// time of 1200 and a duration of 12 hours and another
    /// worktime starting at 1600 and lasting two hours).
    /// </summary>
    public class AccessTime
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="AccessTime"/> class.
        /// </summary>
        public AccessTime()
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="AccessTime"/> class
        /// with a specified day of the week, start time, duration, and
        /// mode value.
        /// </summary>
        /// <param name="day">The day of the week where this schedule time is valid.</param>
        /// <param name="start">
        /// The start time for which this schedule is valid.
        /// Measured from midnight on the day specified.
        /// </param>
        /// <param name="duration">
        /// The duration for which this schedule is valid.
        /// </param>
        /// <param name="mode">
        /// The authentication mode being selected for this valid
        /// period in time.  Values are dependent on the hardware
        /// in use.
        /// </param>
        public AccessTime(DayOfWeek day, TimeSpan start, TimeSpan duration, int mode)
        {
            DayOfWeek = day;
            StartTime = start;
            Duration = duration;
            Mode = mode;
        }

        /// <summary>
        /// Gets the authentication mode being selected.
        /// </summary>
        /// <remarks>Values are dependent on the hardware version.</remarks>
        /// <value>An integer value representing the authentication mode.</value>
        public int Mode { get; private set; }

        /// <summary>
        /// Gets the duration that the valid period should last.
        /// </summary>
        public TimeSpan Duration { get; private set; }

        /// <summary>
        /// Gets the start time for which this schedule is valid.
        /// Measured from midnight on the day specified.
        /// </summary>
        public TimeSpan StartTime { get; private set; }

        /// <summary>
        /// Gets the day of the week where this schedule time is valid.
        /// </summary>
        /// <value>A value of type <see cref="System.DayOfWeek"/>.</value>
        public DayOfWeek DayOfWeek { get; private set; }

        /// <summary>
        /// Used for both encoding and equality, so any change to this format also changes Equals,
        /// GetHashCode and the stored schedule text.
        /// </summary>
        internal string ToFormatString()
        {
            var culture = CultureInfo.InvariantCulture;
            // Day is written as its number and times in whole minutes; for example Monday at 08:30
            // for 2 hours in mode 3 gives "1:510:120:3". The "###0" format rounds, so seconds are
            // dropped.
            return string.Format(culture, "{0:D}:{1:###0}:{2:###0}:{3:###0}", DayOfWeek, StartTime.TotalMinutes, Duration.TotalMinutes, Mode);
        }

        /// <summary>
        /// Determines whether the specified <see cref="Object"/>, is equal to this instance.
        /// </summary>
        /// <param name="obj">The object to compare with this instance.</param>
        /// <returns>true if the specified <see cref="Object"/> is equal to this instance; otherwise, false.</returns>
        public override bool Equals(object obj)
        {
            if ((obj == null) || (!(obj is AccessTime)))
            {
                return false;
            }

            // Two times are equal when their formatted strings match, so values that differ only
            // below a minute round to the same text and compare as equal.
            return (ToFormatString()
                .Equals(((AccessTime)obj)
                .ToFormatString(),
                StringComparison.OrdinalIgnoreCase));
        }

        /// <summary>
        /// Serves as a hash function for a particular type.
        /// </summary>
        /// <returns>A hash code for the current <see cref="Object"/>.</returns>
        public override int GetHashCode()
        {
            // Hashes the same string that Equals compares, which keeps the hash consistent with
            // equality.
            return ToFormatString().GetHashCode();
        }

        /// <summary>
        /// Returns a string that represents the current object.
        /// <para>
        /// Ex:
        /// <code>Mode [65] at [Wednesday 22:10:12] for [00:14:22]</code>
        /// </para>
        /// </summary>
        /// <returns>A human-readable string that represents the current object.</returns>
        public override string ToString()
        {
            return string.Format("Mode [{0}] at [{1} {2}] for [{3}]", Mode, DayOfWeek, StartTime, Duration);
        }
    }
}
