using System;
using System.Collections;
using System.Globalization;

namespace lantavel.selnozo.access.TransObjects.HealthCheck
{
    internal static class Util
    {
        private static readonly DateTime _UnixEpoch = new DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc);

        /// <summary>
        /// Negative values (dates of birth before 1970) are allowed.
        /// </summary>
        internal static DateTime DateTimeFromUnixSeconds(long seconds)
        {
            return _UnixEpoch.AddSeconds(seconds);
        }

        /// <summary>
        /// Reads an ISO 8601 date ("yyyy-MM-dd"); the reduced forms "yyyy-MM" and "yyyy" give the
        /// first day of the month or year, and any time part is ignored.
        /// </summary>
        internal static DateTime DateTimeFromDateOnlyString(string date)
        {
            string[] parts = date.Trim().Split('T')[0].Split('-');
            int year = int.Parse(parts[0], CultureInfo.InvariantCulture);
            int month = parts.Length > 1 && parts[1].Length > 0 ? int.Parse(parts[1], CultureInfo.InvariantCulture) : 1;
            int day = parts.Length > 2 && parts[2].Length > 0 ? int.Parse(parts[2], CultureInfo.InvariantCulture) : 1;
            return new DateTime(year, month, day, 0, 0, 0, DateTimeKind.Utc);
        }

        internal static IEnumerable GetEnumValues(Enum sample)
        {
            return Enum.GetValues(sample.GetType());
        }

        internal static bool HasFlag(int flags, int question)
        {
            return ((flags & question) == question);
        }
    }
}
